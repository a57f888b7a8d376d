/*
 * Reads the input bytes through a 64 KB buffer and splits them into fields for Program. OpenFile
 * must run first. When it gets a result encoding, it transcodes the whole input into a temporary
 * file and reads that file instead. ReadChar and FillBuffer share the count and start cursor, and
 * ReadCharCR turns CR LF into one LF. ReadField builds on these to read one field and reports the
 * byte that ended it through Program.LastChar.
 */
using System.IO;
using System.Text;
namespace ReadDeli
{
    class FileReader
    {
        public const int EOF = -1;
        const int BUFSIZE = 65536;
        const string TEMPFILE = "~ReadDeli.tmp";
        private byte[] buffer = new byte[BUFSIZE];
        /// <summary>
        /// count is the number of unread bytes left in buffer, and start is the index of the next
        /// one.
        /// </summary>
        int count, start;
        Program prog;
        FileStream fs;
        public FileReader(Program prog)
        {
            this.prog = prog;
        }
        public void OpenFile(string fileName, Encoding initEncoding, Encoding resultEncoding)
        {
            if (resultEncoding == null)
            {
                fs = new FileStream(fileName, FileMode.Open);
                return;
            }
            char[] chbuf = new char[BUFSIZE];
            byte[] bbuf = new byte[resultEncoding.GetMaxByteCount(BUFSIZE)];
            // The final true lets StreamReader use a byte order mark at the start of the file
            // instead of initEncoding.
            StreamReader sr = new StreamReader(fileName, initEncoding, true);
            // The temporary file is created in the current directory, and RemoveTemp deletes it.
            FileStream tempfs = new FileStream(TEMPFILE, FileMode.Create);
            int len;
            while ((len = sr.ReadBlock(chbuf, 0, BUFSIZE)) > 0)
            {
                int blen = resultEncoding.GetBytes(chbuf, 0, len, bbuf, 0);
                tempfs.Write(bbuf, 0, blen);
            }
            sr.Close();
            tempfs.Close();
            fs = new FileStream(TEMPFILE, FileMode.Open);
        }
        public int FillBuffer()
        {
            // At end of stream count stays at zero, so every later ReadChar also returns EOF.
            count = fs.Read(buffer, 0, buffer.Length);
            if (count == 0)
                return EOF;
            start = 0;
            return ReadChar();
        }
        public int ReadChar()
        {
            if (count-- <= 0)
                return FillBuffer();
            return buffer[start++];
        }
        public int ReadCharCR()
        {
            int c = ReadChar();
            // A lone CR is kept as a CR. The byte after it is pushed back by undoing one read, so
            // only the pair CR LF becomes a single LF.
            if (c == 0x0D)
            {
                c = ReadChar();
                if (c != 0x0A)
                {
                    if (c != EOF)
                    {
                        count++;
                        start--;
                    }
                    c = 0x0D;
                }
            }
            return c;
        }
        /// <summary>
        /// Only moves back within the current or the previous buffer: if the saved position is past
        /// the current start, a refill happened since then, so the stream steps back over the
        /// current buffer and one full buffer, and reloads the previous one. count + start is the
        /// number of bytes in the buffer.
        /// </summary>
        public void SetPosition(int newStart)
        {
            if (newStart > start)
            {
                fs.Position -= count + start + BUFSIZE;
                FillBuffer();
            }
            count += start - newStart;
            start = newStart;
        }
        public int ReadField(byte[] buffer, int index, byte lquot)
        {
            var ix = index;
            var ch = ReadCharCR();
            if (ch == EOF)
                return EOF;
            // A field counts as quoted only when it opens with the quote byte. A quote byte of 0
            // turns quoting off.
            if (lquot != 0 && lquot == ch)
            {
                // pos is the index of the opening quote. It is kept so a malformed quoted field
                // can be read again from there as plain text.
                int pos = start - 1;
                while (true)
                {
                    ch = ReadCharCR();
                    if (ch == lquot)
                    {
                        ch = ReadCharCR();
                        if (ch == prog.Sep || ch == 0x0A || ch == EOF)
                            break;
                        // A doubled quote falls through and stores one quote. A quote followed by
                        // anything other than a separator, LF, EOF or another quote means the
                        // field was not really quoted.
                        if (ch != lquot)
                        {
                            SetPosition(pos);
                            return ReadField(buffer, index, 0);
                        }
                    }
                    // A quote that is never closed before end of file also makes the field be read
                    // again without quoting.
                    if (ch == EOF)
                    {
                        SetPosition(pos);
                        return ReadField(buffer, index, 0);
                    }
                    buffer[ix++] = (byte)ch;
                }
            }
            else
            {
                while (ch != EOF && ch != 0x0A && ch != prog.Sep)
                {
                    buffer[ix++] = (byte)ch;
                    ch = ReadCharCR();
                }
            }
            prog.LastChar = (byte)ch;
            return ix - index;
        }
        public void Rewind()
        { 
            fs.Position = 0;
            count = 0;
        }
        public void RemoveTemp()
        {
            fs.Close();
            File.Delete(TEMPFILE);
        }
    }
}
