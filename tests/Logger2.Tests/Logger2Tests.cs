using System;
using System.IO;
using System.Linq;
using Free;
using Xunit;
using static Free.Logger2;

// One class: Logger2 is static, so its tests must not run in parallel.
public class Logger2Tests
{
    static readonly string Home = AppDomain.CurrentDomain.BaseDirectory, Dir = Path.Combine(Home, "logs");
    static readonly string NL = Environment.NewLine;

    static Logger2Tests()
    {
        // Before Logger2 starts: no log of an earlier run may stand beside the program.
        foreach (string f in Directory.GetFiles(Home, "*.log")) File.Delete(f);
        if (Directory.Exists(Dir)) Directory.Delete(Dir, true);
        Directory.CreateDirectory(Dir);
    }

    static string Fresh() => Path.Combine(Dir, Guid.NewGuid().ToString("N") + "-.log");

    static string Read(string path)
    {
        using (var r = new StreamReader(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            return r.ReadToEnd();
    }

    // The split-off file: "<name>-.log" moved to "<name>-<time>.log".
    static string SplitOff(string path) =>
        Directory.GetFiles(Dir, Path.GetFileNameWithoutExtension(path) + "?*.log").Single();

    [Fact]
    public void LogsEachTypeThroughEachFilter_BesideTheProgram()
    {
        foreach (var (filter, expected) in new[] { (LogFilter.ALL, "EWI"), (LogFilter.ERROR_WARNING, "EW"), (LogFilter.ERROR_ONLY, "E"), (LogFilter.NONE, "") })
        {
            string path = Fresh();
            Configure(path, LogType.INFORMATION, filter, LogMode.SPLIT, LogSizeBy.MBYTES);
            Log("e", LogType.ERROR);
            Log("w", LogType.WARNING);
            Log("i");
            string text = Read(path);
            Assert.Equal(expected, (text.Contains("ERROR --> e") ? "E" : "") + (text.Contains("WARNING --> w") ? "W" : "") + (text.Contains("INFORMATION --> i") ? "I" : ""));
        }
        Assert.NotEmpty(Directory.GetFiles(Home, "*-.log"));
    }

    [Fact]
    public void SplitsPastTheSizeLimit_NeverBelowTheMinimum()
    {
        string path = Fresh();
        Configure(path, LogType.INFORMATION, LogFilter.ALL, LogMode.SPLIT, LogSizeBy.BYTES);
        MaxSize = 100; // raised to MINIMUM, 1024 bytes
        Log(new string('a', 600));
        Log(new string('b', 600));
        Log("c");
        Assert.False(File.Exists(path));
        Assert.EndsWith(new string('b', 600) + NL, Read(SplitOff(path)));
        Assert.Contains(Directory.GetFiles(Home, "*-.log"), f => Read(f).EndsWith("INFORMATION --> c" + NL));
        path = Fresh();
        Configure(path, LogType.INFORMATION, LogFilter.ALL, LogMode.SPLIT, LogSizeBy.MBYTES);
        MaxSize = 3000; // 3 GB, past int's range in bytes
        Log("d");
        Log("e");
        Assert.Contains("INFORMATION --> d" + NL, Read(path));
        Assert.EndsWith("INFORMATION --> e" + NL, Read(path));
    }

    [Fact]
    public void CircularDropsTheFirstBlockPastTheLimit()
    {
        string path = Fresh();
        Configure(path, LogType.INFORMATION, LogFilter.ALL, LogMode.CIRCULAR, LogSizeBy.BYTES);
        MaxSize = 1024;
        Log(new string('a', 1100));
        Log("z");
        // 512 bytes gone: the 28-character time and type prefix and 484 'a's.
        Assert.Equal(new string('a', 616) + NL, Read(path).Substring(0, 616 + NL.Length));
        Assert.EndsWith("INFORMATION --> z" + NL, Read(path));
        Assert.Single(Directory.GetFiles(Dir, Path.GetFileNameWithoutExtension(path) + "*"));
    }

    [Fact]
    public void DayLimitSplitsOnlyAnOldFile()
    {
        string path = Fresh();
        Configure(path, LogType.INFORMATION, LogFilter.ALL, LogMode.SPLIT, LogSizeBy.DAYS);
        MaxSize = 1024; // days
        Log("first");
        Log("second");
        Assert.True(File.Exists(path));
        // Mono takes a file's creation time as the older of its change and write times.
        File.SetCreationTime(path, new DateTime(2000, 1, 1));
        File.SetLastWriteTime(path, new DateTime(2000, 1, 1));
        Log("third");
        Assert.EndsWith("INFORMATION --> second" + NL, Read(SplitOff(path)));
    }
}
