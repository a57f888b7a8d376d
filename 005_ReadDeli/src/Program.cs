/*
 * Converts a delimited text file into a DBF table and puts text too long for a character field
 * into a .fpt memo file. Start makes two passes over the input. The first counts records and
 * measures each column's longest value, then CalcFields turns those lengths into field types and
 * offsets and the header is written. After a rewind, the second pass fills writeBuf one record at
 * a time and writes each record. FileReader reads Sep and Quot and sets LastChar.
 */
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
namespace ReadDeli {
    public class Program : Declarations {
        protected HeaderInfo headerInfo = new HeaderInfo();
        protected FieldInfo[] fields = new FieldInfo[MAXFIELDCNT];
        public byte[] writeBuf = new byte[65536];
        public byte[] memoBuf = new byte[65536];
        public string FileName, DBFname = "ReadDeli";
        public bool ContainsHeader;                             // 初行項目名
        public byte Sep, Quot;                                  // 區隔符號, 框號
        public byte LastChar;
        public int FieldCount;                                  // 欄位數
        /// <summary>
        /// Padding is added to every measured length, and FixedLeng is the minimum width of a
        /// character field.
        /// </summary>
        public int Padding = 1, FixedLeng = 1;
        /// <summary>
        /// resultEncoding stays null unless a /u option is given. In that case the input is
        /// transcoded and the header takes that code page.
        /// </summary>
        Encoding initEncoding = Encoding.Default, resultEncoding = null;

        void SetBuffer(int length, byte val)
        {
            for (var i = 0; i < length; i++)
                writeBuf[i] = val;
        }
        /// <summary>
        /// Reads one line. With store set, its values become the field names and set FieldCount;
        /// otherwise the line is only skipped.
        /// </summary>
        void ReadFields(bool store)
        {
            int len;
            var ix = 0;
            while ((len = reader.ReadField(writeBuf, 0, Quot)) != FileReader.EOF)
            {
                if (store)
                    fields[ix++].Name = Encoding.Default.GetString(writeBuf, 0, len);  // 欄名
                // Any terminator other than the separator, that is LF or end of file, ends the
                // line.
                if (LastChar != Sep) break;
            }
            if (store) FieldCount = ix;
        }
        void ReadLens()
        {
            int len; var ix = 0;
            while ((len = reader.ReadField(writeBuf, 0, Quot)) != FileReader.EOF)
            {
                // A record is counted when its first field is read. An empty line therefore counts
                // too, which matches the blank record ReadValues writes for it.
                if (ix == 0) headerInfo.NumRecords++;
                fields[ix].Length = Math.Max(fields[ix].Length, len);
                ix++;
                if (LastChar != Sep)
                {
                    // FieldCount becomes the width of the widest line, even if that is wider than
                    // the header row.
                    FieldCount = Math.Max(FieldCount, ix);
                    ix = 0;
                }
            }
        }
        /// <summary>
        /// Keeps letters and digits only, prefixes an underscore when what is kept starts with a
        /// digit, and cuts to 10 characters.
        /// </summary>
        string FormatFieldName(string fname)
        {
            var fexp = Regex.Replace(fname.ToUpper(), @"[^A-Z0-9]", "");
            if (fexp != "" && Char.IsDigit(fexp[0]))
                fexp = "_" + fexp;
            if (fexp.Length > MAXFNAME)
                fexp = fexp.Substring(0, MAXFNAME);
            return fexp;
        }
        int FindField(string fname)
        {
            return Array.FindIndex(fields, f => f.Name == fname);
        }
        void FieldNamesUnique()
        {
            for (int i = 0; i < FieldCount; i++)
            {
                // Names that are blank, or that lose every character in FormatFieldName, become
                // F1, F2 and so on by position.
                if (String.IsNullOrWhiteSpace(fields[i].Name) || FormatFieldName(fields[i].Name) == "")
                    fields[i].Name = "F" + (i + 1); // 空白欄名
                else
                    fields[i].Name = FormatFieldName(fields[i].Name);    // 轉換欄名
                int nr = 2;
                // FindField returns the first field with this name, so a result below i means an
                // earlier field already has it. The next number (2, 3, and so on) is then
                // appended, cutting the name so it stays within 10 characters; a second NAME
                // becomes NAME2.
                while (FindField(fields[i].Name) < i)
                {
                    var suffix = "" + (nr++);
                    int len = Math.Min(fields[i].Name.Length, MAXFNAME - suffix.Length);
                    fields[i].Name = fields[i].Name.Substring(0, len) + suffix;
                }
            }
        }
        protected void CalcFields()
        {
            FieldNamesUnique();
            // Example with Padding 1: measured lengths 5 and 300 give a 6-byte C field at offset
            // 1. Since 301 exceeds 254, the second becomes a 4-byte M field at offset 7, so
            // LengthRecord is 11.
            var ld = 1;
            for (var i = 0; i < FieldCount; i++)
            {
                fields[i].Length += Padding; // 加寬
                if (fields[i].Length <= MAXCHARFIELDLEN)
                {
                    if (fields[i].Length < FixedLeng)
                        fields[i].Length = FixedLeng; // 超短字數
                    fields[i].Type = 'C';
                }
                else
                {
                    fields[i].Length = MEMOLEN;
                    fields[i].Type = 'M';
                    headerInfo.Flags = MEMOFLAG;
                }
                fields[i].Displacement = ld;    //  位移
                ld += fields[i].Length;
            }
            headerInfo.LengthRecord = ld;
        }
        /// <summary>
        /// Each descriptor is 32 bytes: the name zero-padded to 11 bytes, the type, a 4-byte
        /// little-endian offset, a length byte and 15 zeros. The zeros come from writeBuf, which
        /// WriteHeader clears first.
        /// </summary>
        void WriteField(FieldInfo field)
        {
            var bfname = Encoding.Default.GetBytes(field.Name);
            outStr.Write(bfname, 0, bfname.Length);
            outStr.Write(writeBuf, 0, (MAXFNAME + 1) - bfname.Length);
            outStr.Write((byte)field.Type);
            outStr.Write(field.Displacement);
            outStr.Write((byte)field.Length);
            outStr.Write(writeBuf, 0, 15);
        }
        protected void WriteHeader()
        {
            // The header length is the 32-byte header, one 32-byte descriptor per field and the
            // 264-byte trailing block. For three fields that is 32 + 96 + 264 = 392.
            headerInfo.PosFirstRecord = SIZEOFHEADER + FieldCount * SIZEOFFIELD + SIZEOFDBC;
            // The byte for code page 1252 is the default. A result encoding whose code page is
            // missing from CodePages throws here.
            headerInfo.CodePage = CodePages[1252];
            if (resultEncoding != null)
                headerInfo.CodePage = CodePages[(ushort)resultEncoding.CodePage];
            Array.Clear(writeBuf, 0, SIZEOFDBC);
            outStr.Write(FTFOXPRO);
            DateTime now = DateTime.Now;
            outStr.Write((byte)(now.Year % 100));   // 年
            outStr.Write((byte)now.Month);  // 月
            outStr.Write((byte)now.Day);    // 日
            outStr.Write(headerInfo.NumRecords);
            outStr.Write((ushort)headerInfo.PosFirstRecord);
            outStr.Write((ushort)headerInfo.LengthRecord);
            outStr.Write(writeBuf, 0, 16);
            outStr.Write(headerInfo.Flags);
            outStr.Write(headerInfo.CodePage);
            outStr.Write(writeBuf, 0, 2);
            for (var i = 0; i < FieldCount; i++)
                WriteField(fields[i]);
            // The trailing block is the terminator byte followed by zeros from the cleared
            // writeBuf.
            writeBuf[0] = HEADERTERMINATOR;
            outStr.Write(writeBuf, 0, SIZEOFDBC);
            if (memoWriter != null)
                memoWriter.WriteHeader();    // memo header
        }
        private void ParseArgs(string[] args)
        {
            // Too few arguments, or a separator or quote that is not a number, throws, and Main
            // then prints the usage text.
            FileName = args[0];     // 檔名
            ContainsHeader = (args[1] == "1"); //字段名(1/0)
            Sep = Byte.Parse(args[2]);  // 區隔符號
            Quot = Byte.Parse(args[3]); // 用雙引號(34)-Excel
            if (args.Length > 4)    // 有DBF名稱
                DBFname = args[4];
            // Options start at the sixth argument, so the DBF name must be given before them. They
            // are /p=n for padding, /f=n for minimum width, and /u=cp, /un=cp or /u8=cp to
            // re-encode default, UTF-16 or UTF-8 input into code page cp.
            for (int i = 5; i < args.Length; i++)
            { // 延伸長度
                Match m = Regex.Match(args[i], @"^/p=(\d+)$", RegexOptions.IgnoreCase);     // 匹配 padding 參數
                if (m.Success)
                    Padding = Int32.Parse(m.Groups[1].Value);
                m = Regex.Match(args[i], @"^/f=(\d+)$", RegexOptions.IgnoreCase);   // 匹配 fixedleng 參數
                if (m.Success)
                {
                    FixedLeng = Int32.Parse(m.Groups[1].Value);
                    // A width above 254 is set to 0, which turns the minimum off.
                    if (FixedLeng > MAXCHARFIELDLEN) FixedLeng = 0;
                }
                m = Regex.Match(args[i], @"^/(u(n|8)?)=(\d+)$", RegexOptions.IgnoreCase);
                if (m.Success)
                {  // 檔案編碼參數
                    resultEncoding = Encoding.GetEncoding(Int32.Parse(m.Groups[3].Value));
                    if (m.Groups[2].Value.ToUpper() == "N")
                        initEncoding = Encoding.Unicode;
                    if (m.Groups[2].Value.ToUpper() == "8")
                        initEncoding = Encoding.UTF8;
                }
            }
        }
        FileReader reader;
        BinaryWriter outStr;
        MemoWriter memoWriter;

        void Start()
        {
            OpenDataFile();     // 開啟資料檔
            if (ContainsHeader)  // 字段名=1
                ReadFields(true);     // 讀取欄位名稱
            ReadLens();     // 一次掃描算出欄位長度
            CalcFields();   // 計算欄位長度
            CreateDBF();    // 開啟DBF 待寫
            WriteHeader();  // DBF檔標頭
            // After the rewind the second pass meets the header line again, and ReadFields(false)
            // skips it.
            reader.Rewind();
            if (ContainsHeader)  // 字段名=1
                ReadFields(false);
            ReadValues();   // 二次掃描, 寫入DBF
        }
        void OpenDataFile()
        {
            reader = new FileReader(this);
            reader.OpenFile(FileName, initEncoding, resultEncoding);   // 開啟資料檔
        }
        protected void CreateDBF()
        {  // 新的DBF檔
            // Both output names come from DBFname with the extension replaced. An old memo file is
            // deleted even when no new one will be written.
            outStr = new BinaryWriter(new FileStream(Path.ChangeExtension(DBFname, ".dbf"), FileMode.Create)); // dbf檔
            string memoname = Path.ChangeExtension(DBFname, ".fpt"); // memo檔名
            File.Delete(memoname); // 刪除 memo檔
            if (headerInfo.Flags != 0)
                memoWriter = new MemoWriter(memoname);  // memo檔
        }
        void WriteMemoIndex(int position, int value)
        {
            // Stores the memo block number in the record's 4-byte slot, least significant byte
            // first.
            writeBuf[position] = (byte)(value & 0xFF);
            writeBuf[position + 1] = (byte)((value >> 8) & 0xFF);
            writeBuf[position + 2] = (byte)((value >> 16) & 0xFF);
            writeBuf[position + 3] = (byte)((value >> 24) & 0xFF);
        }
        protected void WriteMemoValue(int findex, int len)
        {   // 倒放memo資料及位置
            int idx = memoWriter.WriteField(memoBuf, len);  // 寫入memo檔, 取得index
            WriteMemoIndex(fields[findex].Displacement, idx);   // 記在writeBuf[].Displacement
        }
        void ReadValues()
        {  // 讀欄位
            ClearBuffer();
            int findex = 0;
            int len;        // 欄位長度
            // The loop ends only when a read hits end of file before any byte, so the last line is
            // still written when it has no trailing newline.
            while (true)
            {
                // Memo text goes through memoBuf into the memo file. Character text is read
                // straight into its slot in writeBuf, which the first pass sized for the longest
                // value.
                if (fields[findex].Type == 'M')
                {   // memo 
                    len = reader.ReadField(memoBuf, 0, Quot);     // 讀memo欄位
                    if (len == FileReader.EOF) break;
                    WriteMemoValue(findex, len);    // 寫入memo
                }
                else
                {
                    len = reader.ReadField(writeBuf, fields[findex].Displacement, Quot);     // 讀character欄位
                    if (len == FileReader.EOF) break;
                }
                findex++;
                // A line end or end of file completes the record, and a short line leaves its
                // remaining fields blank.
                if (LastChar != Sep)
                {  // 分行
                    WriteRecord();  // 寫入記錄
                    findex = 0;
                }
            }
            reader.RemoveTemp();    // 刪除暫存檔
            CloseDbf();   // DBF結束
            CloseMemo();  // Memo檔結束
        }
        protected void CloseMemo()
        {
            if (memoWriter != null)
                memoWriter.CloseFile(); // finish writing out the file
        }
        protected void CloseDbf()
        {
            outStr.Write(ENDOFDBF);
            outStr.Close(); // dbf檔結束
        }
        protected void ClearBuffer()
        {
            // Memo slots are zeroed rather than filled with spaces, so a record with no value for
            // a memo field stores block number 0.
            SetBuffer(headerInfo.LengthRecord, (byte)' ');  // 清除writeBuf為 空白
            for (var i = 0; i < FieldCount; i++)
                if (fields[i].Type == 'M')
                    Array.Clear(writeBuf, fields[i].Displacement, fields[i].Length); // memo欄位清為零
        }
        protected void WriteRecord()
        { // 寫一行
            outStr.Write(writeBuf, 0, headerInfo.LengthRecord); // 寫入記錄
            ClearBuffer(); //清除writeBuf為 空白
        }
        static void Main(string[] args)
        {
            Program prog = new Program();
            try
            {
                prog.ParseArgs(args);
            }
            catch (Exception)
            {
                Console.WriteLine(Properties.Settings.Default.SyntaxInfo);
                return;
            }
            prog.Start();
        }
    }
}
