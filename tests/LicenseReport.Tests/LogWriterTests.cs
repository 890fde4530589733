/*
 * Writes through a LogWriter into its own random temp folder and reads the file back to check the
 * line layout and rollover.
 */
using System.IO;
using System.Linq;
using Xunit;

public class LogWriterTests
{
    private static LogWriter NewLog(string name)
    {
        string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(folder);
        return new LogWriter(name) { FilePath = folder };
    }

    [Fact]
    public void EntriesLandWithCategoryColumnAndIndentedContinuation()
    {
        LogWriter log = NewLog("app.log");
        log.Info("first");
        log.Error("second\nnext line");

        string[] lines = File.ReadAllLines(Path.Combine(log.FilePath, "app.log"));
        Assert.Equal(3, lines.Length);
        Assert.Equal("Information  first", lines[0].Substring(24));
        Assert.Equal("Error        second", lines[1].Substring(24));
        // Continuation lines are indented to where the message starts. The 24-character prefix
        // plus a 13-column category field ("Information" plus 2 spaces, "Error" plus 8) gives 37.
        Assert.Equal(new string(' ', 37) + "next line", lines[2]);
    }

    [Fact]
    public void FilePastMaxFileSizeRollsOverToOneOld()
    {
        LogWriter log = NewLog("roll.log");
        // Expected trace at a limit of 50: "two" rolls the oversized first entry out, and "three"
        // still fits behind "two". Then "four" rolls those two into roll.log.old, replacing the
        // earlier one, so only one old file remains.
        log.MaxFileSize = 50;
        log.Warning("one entry that is longer than the limit");
        log.Warning("two");
        log.Debug("three");
        log.Debug("four");

        string file = Path.Combine(log.FilePath, "roll.log");
        Assert.EndsWith("four", File.ReadAllLines(file).Single());
        string[] old = File.ReadAllLines(file + ".old");
        Assert.EndsWith("two", old[0]);
        Assert.EndsWith("three", old[1]);
        Assert.Equal(2, Directory.GetFiles(log.FilePath).Length);
    }
}
