/*
 * Runs ReadDeli under mono on a delimited text file and inspects the dBASE table and memo file it
 * writes. The arguments are the input file, the header argument, the separator and quote as
 * character codes (44 for a comma, 34 for a double quote), the output base name, and options.
 * Field and Record read descriptors and records straight from the bytes, using the little-endian
 * lengths in the header. The tests check layout, widths, field names, quoting, memo blocks and
 * re-encoding byte by byte.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

public class ReadDeliTests
{
    /// <summary>
    /// xUnit builds a new instance per test, so each test writes in.csv and reads out.dbf in its
    /// own directory.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

    string Run(string text, Encoding encoding, string args)
    {
        Directory.CreateDirectory(dir);
        File.WriteAllText(Path.Combine(dir, "in.csv"), text, encoding);
        var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReadDeli.exe");
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + args)
        { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = dir };
        using (var p = Process.Start(psi))
        {
            var output = p.StandardOutput.ReadToEnd();
            Assert.True(p.WaitForExit(60000));
            return output;
        }
    }

    byte[] Dbf() { return File.ReadAllBytes(Path.Combine(dir, "out.dbf")); }

    /// <summary>
    /// Descriptors are 32 bytes each from offset 32; the first 11 bytes hold the NUL-padded name,
    /// byte 11 the type and byte 16 the width.
    /// </summary>
    static string Field(byte[] dbf, int i) { return Encoding.ASCII.GetString(dbf, 32 + 32 * i, 11).TrimEnd('\0'); }

    static string Record(byte[] dbf, int i, Encoding encoding)
    {
        // Header length is at offset 8 and record length at 10; record i starts at first + i *
        // length, and its first byte is the deletion flag.
        int first = BitConverter.ToUInt16(dbf, 8), length = BitConverter.ToUInt16(dbf, 10);
        return encoding.GetString(dbf, first + i * length, length);
    }

    [Fact]
    public void DelimitedFileBecomesDbf()
    {
        Run("Name,Comment Field Long,name\r\n\"Smith, J\",\"said \"\"hi\"\"\",x\r\nLee,plain,y\r\n", new UTF8Encoding(false), "in.csv 1 44 34 out");
        var dbf = Dbf();
        Assert.Equal(0x30, dbf[0]);
        Assert.Equal(2, BitConverter.ToInt32(dbf, 4));
        // A 32-byte header, three 32-byte descriptors, then 264 bytes: the terminator byte and the
        // 263-byte backlink area of the 0x30 format.
        Assert.Equal(32 + 3 * 32 + 264, BitConverter.ToUInt16(dbf, 8));
        // The deletion flag plus each column's longest value plus one: "Smith, J" is 8, the quoted
        // comment unescapes to 9 and x is 1.
        Assert.Equal(1 + 9 + 10 + 2, BitConverter.ToUInt16(dbf, 10));
        Assert.Equal(0x03, dbf[29]);
        // Names are uppercased, stripped of spaces and cut to 10 characters, and a repeated name
        // gets a number, so the second "name" becomes NAME2.
        Assert.Equal(new[] { "NAME", "COMMENTFIE", "NAME2" }, Enumerable.Range(0, 3).Select(i => Field(dbf, i)));
        Assert.All(Enumerable.Range(0, 3), i => Assert.Equal((byte)'C', dbf[32 + 32 * i + 11]));
        Assert.Equal(" Smith, J said \"hi\" x ", Record(dbf, 0, Encoding.ASCII));
        Assert.Equal(" Lee      plain     y ", Record(dbf, 1, Encoding.ASCII));
        Assert.Equal(0x1A, dbf[dbf.Length - 1]);

        // Header names that are not ASCII become F1 and F2; a field with text after its closing
        // quote is kept verbatim with its quotes, so "Smith" J is 9 characters and its column is
        // 10 wide.
        Run("名稱,城市\r\n\"Smith\" J,Oslo\r\nLee,Rome\r\n", new UTF8Encoding(false), "in.csv 1 44 34 out");
        dbf = Dbf();
        Assert.Equal(2, BitConverter.ToInt32(dbf, 4));
        Assert.Equal(new[] { "F1", "F2" }, Enumerable.Range(0, 2).Select(i => Field(dbf, i)));
        Assert.Equal(new[] { " \"Smith\" J Oslo ", " Lee       Rome " }, new[] { Record(dbf, 0, Encoding.ASCII), Record(dbf, 1, Encoding.ASCII) });
    }

    [Fact]
    public void BadlyQuotedFieldAcrossTheBufferEnd()
    {
        // The opening quote is byte 65530, so the field runs on into the second 64 KiB buffer.
        var lines = Enumerable.Repeat(new string('x', 100), 642).Concat(new[] { new string('x', 41), "\"abcdefghij\" k", "last" });
        // The 3 bytes of "a" plus CRLF, 642 lines of 102 bytes and 43 bytes for the 41-x line add
        // up to the quote's position.
        Run("a\r\n" + string.Join("\r\n", lines) + "\r\n", Encoding.ASCII, "in.csv 1 44 34 out");
        var dbf = Dbf();
        // 642 + 3 records; the 100-character lines set a width of 101, so each record is 102
        // bytes, and record 643 is the quoted line.
        Assert.Equal(645, BitConverter.ToInt32(dbf, 4));
        Assert.Equal(" \"abcdefghij\" k" + new string(' ', 87), Record(dbf, 643, Encoding.ASCII));
        Assert.Equal(" last" + new string(' ', 97), Record(dbf, 644, Encoding.ASCII));
    }

    [Fact]
    public void LongValueGoesToMemoFile()
    {
        var text = new string('x', 300);
        // A 300-character value is stored in the memo file instead of a character field.
        Run("a,b\r\n1," + text + "\r\n", Encoding.ASCII, "in.csv 1 44 34 out");
        var dbf = Dbf();
        // Byte 28 flags a memo file; the second descriptor, at offset 64, has type M and width 4.
        Assert.Equal(2, dbf[28]);
        Assert.Equal((byte)'M', dbf[64 + 11]);
        Assert.Equal(4, dbf[64 + 16]);
        // The header is 32 + 2 * 32 + 264 = 360 bytes, and the record starts with the flag and a's
        // 2-byte column, so the memo field at 363 holds block number 8 as a little-endian integer.
        Assert.Equal(8, BitConverter.ToInt32(dbf, 360 + 3));
        var fpt = File.ReadAllBytes(Path.Combine(dir, "out.fpt"));
        // The memo header is big-endian: next free block 13, then block size 64; its 512 bytes
        // fill blocks 0 to 7, so the first memo goes in block 8 at offset 512.
        Assert.Equal(new byte[] { 0, 0, 0, 13, 0, 0, 0, 64 }, fpt.Take(8));
        // Block type 1 and length 300 (0x012C), big-endian, then the text from 520; 512 + 8 + 300
        // ends at 820, inside block 12, so the next free block is 13.
        Assert.Equal(new byte[] { 0, 0, 0, 1, 0, 0, 1, 44 }, fpt.Skip(512).Take(8));
        Assert.Equal(text, Encoding.ASCII.GetString(fpt, 520, 300));
        Assert.Equal(13 * 64, fpt.Length);
    }

    [Theory]
    [InlineData("/u8=1251", "utf-8")]
    [InlineData("/un=1251", "utf-16")]
    [InlineData("/u=1251", "")]
    public void TextIsReencoded(string option, string from)
    {
        // Each option names the input encoding and the target code page 1251; the empty name
        // writes the input with Encoding.Default for the plain /u option.
        Run("a\r\nЖук\r\n", from == "" ? Encoding.Default : Encoding.GetEncoding(from), "in.csv 1 44 34 out " + option);
        var dbf = Dbf();
        // The code-page mark the test expects for 1251.
        Assert.Equal(0xC9, dbf[29]);
        // The first record is the deletion flag, the three letters as one byte each, then one
        // space of padding, since the column is one wider than the value.
        Assert.Equal(new byte[] { 0x20, 0xC6, 0xF3, 0xEA, 0x20 }, dbf.Skip(BitConverter.ToUInt16(dbf, 8)).Take(5));
    }

    [Fact]
    public void PaddingAndFixedLengthSetWidths()
    {
        // /f=5 sets every width to 5; without it, /p=3 adds 3 to each longest value, giving 1 + 3
        // = 4 and 2 + 3 = 5.
        Run("a,b\r\n1,22\r\n", Encoding.ASCII, "in.csv 1 44 34 out /p=3 /f=5");
        var dbf = Dbf();
        Assert.Equal(5, dbf[32 + 16]);
        Assert.Equal(5, dbf[64 + 16]);
        Run("a,b\r\n1,22\r\n", Encoding.ASCII, "in.csv 1 44 34 out /p=3");
        Assert.Equal(new byte[] { 4, 5 }, new[] { Dbf()[32 + 16], Dbf()[64 + 16] });
    }

    [Fact]
    public void BadArgumentsPrintUsage()
    {
        // No arguments, or a separator that is not a number, prints the usage, and no table is
        // written under the default name.
        Assert.Contains("Usage: ReadDeli file header sep quot", Run("", Encoding.ASCII, ""));
        Assert.Contains("/u8=cp", Run("", Encoding.ASCII, "in.csv 1 comma 34"));
        Assert.False(File.Exists(Path.Combine(dir, "ReadDeli.dbf")));
    }
}
