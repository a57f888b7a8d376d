/*
 * Runs the HC card tool as a separate process under mono and checks the files it writes beside its
 * input. Write puts each model in its own temporary directory. Run starts the executable with
 * arguments and piped standard input and returns standard output. The tests find the output files
 * by replacing model.dat in the input path. They cover batch and interactive runs, models with one
 * mistake each, and the summary reader class called in process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Hec1HCAreaTool140Console;
using Xunit;

public class HecToolTests
{
    /// <summary>
    /// KK cards open each station; the log checks below name DV1 a diversion and RET a retrieval,
    /// and C1's HC card already carries 99.0.
    /// </summary>
    const string Model = "ID  TEST MODEL\nKKA1\nBA  1.5\nKKA2\nBA  2.0\nKKC1\nHC     2  99.0\n" +
        "KKDV1\nDT  D1\nKKR1\nRS  1\nKKA3\nBA  0.5\nKKC2\nHC     2\nKKRET\nDR  D1\nKKC3\nHC     2\nZZ\n";

    static string Write(string text)
    {
        // A GUID in "N" form is hex digits only, so model.dat appears in the path only as the file
        // name, and the Replace calls below change just that part.
        var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".run");
        Directory.CreateDirectory(dir);
        var path = Path.Combine(dir, "model.dat");
        File.WriteAllText(path, text);
        return path;
    }

    static string Run(string args, string input = "")
    {
        var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Hec1HCAreaTool140Console.exe");
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + args)
        { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
        using (var p = Process.Start(psi))
        {
            p.StandardInput.Write(input);
            // Closing standard input gives the tool end of input after the scripted answers;
            // reading all output before WaitForExit keeps the child from blocking on a full output
            // pipe.
            p.StandardInput.Close();
            var output = p.StandardOutput.ReadToEnd();
            // WaitForExit returns false after 60 seconds, which fails the test.
            Assert.True(p.WaitForExit(60000));
            return output;
        }
    }

    static void AssertResults(string model)
    {
        var hc = File.ReadAllLines(model.Replace("model.dat", "model-new.dat")).Where(l => l.StartsWith("HC")).ToArray();
        // The 3.5 matches A1's 1.5 plus A2's 2.0 and replaces the 99.0 on C1's card; each expected
        // line is 16 characters, with the area right-aligned.
        Assert.Equal(new[] { "HC     2     3.5", "HC     2       4", "HC     2       4" }, hc);
        // Reads model.dat itself: after the run each of its lines must be exactly 80 characters.
        Assert.All(File.ReadAllLines(model), l => Assert.Equal(80, l.Length));
        var log = File.ReadAllText(model.Replace("model.dat", "model-log.txt"));
        Assert.Contains("SUBBASIN:\tA3\n\t\tArea:\t0.5", log);
        Assert.Contains("DIVERSION:\tDV1\n\t\tTo:\tD1\n\t\tArea:\t3.5", log);
        Assert.Contains("RETRIEVEAL:\tDV1", log);
        Assert.EndsWith("[Normal end of HC Card Tool]", File.ReadAllText(model.Replace("model.dat", "model-ErrorLog.txt")).TrimEnd());
    }

    [Fact]
    public void BatchRunWritesCombineAreasAndLogs()
    {
        var model = Write(Model);
        Run("\"" + model + "\"");
        AssertResults(model);
    }

    [Fact]
    public void InteractiveRunFollowsTheAnswers()
    {
        var model = Write(Model);
        var output = Run("", "Y\n" + model + "\nY\nN\nY\n");
        Assert.Contains("Enter 'Y' to agree", output);
        AssertResults(model);

        // C2's card now reads HC 2; the expected line keeps that spacing and is still 16
        // characters wide, like the other two.
        model = Write(Model.Replace("HC     2\nKKRET", "HC 2\nKKRET"));
        Run("", "Y\n" + model + "\nN\nN\nN\n");
        var hc = File.ReadAllLines(model.Replace("model.dat", "model-new.dat")).Where(l => l.StartsWith("HC")).ToArray();
        Assert.Equal(new[] { "HC     2     3.5", "HC 2           4", "HC     2       4" }, hc);

        // Answering N to the first prompt ends the run before the path prompt.
        Assert.DoesNotContain("Enter the full path", Run("", "N\n"));
        // The empty line after the missing path gives the retry one more line of input.
        Assert.Contains("Input file specified not found. Try again.", Run("", "Y\n" + model + ".missing\n\n"));
    }

    [Theory]
    [InlineData("KKA2\nBA  2.0\n", "KKA1\nBA  2.0\n", "already exists somewhere before")]
    [InlineData("ZZ\n", "EC\n", "The ZZ card is missing")]
    [InlineData("ZZ\n", "", "The ZZ card is missing")]
    [InlineData("ID  TEST MODEL\n", "ID  TEST MODEL" + "                                                                              x\n", "exceeds the 81 characters")]
    [InlineData("BA  0.5\n", "BA\n", "The area of Basin A3 is missing")]
    [InlineData("DR  D1\n", "DR  D9\n", "There is no Diversion D9 upstream of Retrieval RET")]
    public void CheckedMistakesAreReportedAndNoAreaIsWritten(string from, string to, string message)
    {
        // Each case changes one piece of the valid model: a duplicate station name, ZZ replaced or
        // removed, an over-long ID line, a BA card with no value, or a DR naming a diversion that
        // does not exist.
        var model = Write(Model.Replace(from, to));
        Assert.Contains(message, Run("\"" + model + "\""));
        Assert.Contains(message, File.ReadAllText(model.Replace("model.dat", "model-ErrorLog.txt")));
        var newModel = model.Replace("model.dat", "model-new.dat");
        // "HC     2" is 8 characters, so this holds only when the new model is absent or no HC
        // card carries anything after the count.
        Assert.True(!File.Exists(newModel) || File.ReadAllLines(newModel).Where(l => l.StartsWith("HC")).All(l => l.Trim().Length <= 8));
    }

    [Fact]
    public void SummaryReaderReturnsNameAndValueColumns()
    {
        var path = Write("HYDROGRAPH AT,A1      ,       125.,   12.50,a,b,c,       1.50\n" +
                         "COMBINED AT,C1      ,       310.,   13.00,a,b,c,       3.50\n");
        // The test expects row i to hold the trimmed second, third, fourth and eighth
        // comma-separated fields of line i, skipping the label and the a,b,c fields.
        var table = new HecSummaryReader(path).GetTableData();
        Assert.Equal(new[] { "C1", "310.", "13.00", "3.50" }, new[] { table[1, 0], table[1, 1], table[1, 2], table[1, 3] });
        Assert.Equal("A1", table[0, 0]);
    }
}
