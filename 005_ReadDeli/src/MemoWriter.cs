/*
 * Writes a memo file of 64-byte blocks after a 512-byte header. WriteHeader must come first. Each
 * WriteField appends one text entry and returns its first block number, and CloseFile then patches
 * the header and closes the file.
 */
using System.IO;
namespace ReadDeli
{
    class MemoWriter : FileStream
    {
        const int HEADERSIZE = 512, BLOCKSIZE = 64;
        const int BLOCKTEXT = 1;
        readonly byte[] ZEROS = new byte[HEADERSIZE];
        public void WriteIntBigEndian(int i)
        {
            WriteByte((byte)((i >> 24) & 0xFF));
            WriteByte((byte)((i >> 16) & 0xFF));
            WriteByte((byte)((i >> 8) & 0xFF));
            WriteByte((byte)(i & 0xFF));
        }
        public MemoWriter(string fileName) : base(fileName, FileMode.Create)
        { }
        public void WriteHeader()
        {
            WriteIntBigEndian(0);
            WriteIntBigEndian(BLOCKSIZE);
            Write(ZEROS, 0, HEADERSIZE - 8);
        }
        public int WriteField(byte[] value, int len)
        {
            int idx = (int)Position / BLOCKSIZE;
            WriteIntBigEndian(BLOCKTEXT);
            WriteIntBigEndian(len);
            Write(value, 0, len);
            len += 8;
            // Each entry is an 8-byte type and length prefix, the text, and zeros up to a whole
            // block. For example, 100 bytes of text take 108 bytes, padded by 20 to 128, which is
            // two blocks.
            int fill = len % BLOCKSIZE;
            if (fill != 0)
            {
                fill = BLOCKSIZE - fill;
                Write(ZEROS, 0, fill);
            }
            return idx;
        }
        /// <summary>
        /// Puts the next free block number into the first header word, which WriteHeader left at
        /// zero, and closes the file.
        /// </summary>
        public void CloseFile()
        {
            int idx = (int)Position / BLOCKSIZE;
            Position = 0;
            WriteIntBigEndian(idx);
            Close();
        }
    }
}
