using System;
using System.IO;
using Free;

// Logs the given messages through Logger2 with the given filter, mode and limit, then prints the
// log files written beside the program.
// Usage: Logger2Example <ALL|ERROR_WARNING|ERROR_ONLY|NONE> <SPLIT|CIRCULAR>
//                       <BYTES|KBYTES|MBYTES|DAYS> <max size|INFINITE> <TYPE:message>...
class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 4)
        {
            Console.WriteLine("usage: Logger2Example <filter> <mode> <sizeBy> <maxSize|INFINITE> <ERROR|WARNING|INFORMATION:message>...");
            return 1;
        }
        DateTime start = DateTime.Now.AddSeconds(-1);
        Logger2.Filter = (Logger2.LogFilter)Enum.Parse(typeof(Logger2.LogFilter), args[0], true);
        Logger2.Mode = (Logger2.LogMode)Enum.Parse(typeof(Logger2.LogMode), args[1], true);
        Logger2.SizeBy = (Logger2.LogSizeBy)Enum.Parse(typeof(Logger2.LogSizeBy), args[2], true);
        if (!args[3].Equals("INFINITE", StringComparison.OrdinalIgnoreCase))
            Logger2.MaxSize = int.Parse(args[3]);
        Console.WriteLine("filter {0}, mode {1}, limit {2} x {3}", Logger2.Filter, Logger2.Mode, Logger2.MaxSize, Logger2.SizeBy);

        for (int i = 4; i < args.Length; i++)
        {
            int colon = args[i].IndexOf(':');
            Logger2.LogType type = (Logger2.LogType)Enum.Parse(typeof(Logger2.LogType), args[i].Substring(0, colon), true);
            Logger2.Log(args[i].Substring(colon + 1), type);
        }

        string dir = AppDomain.CurrentDomain.BaseDirectory;
        Console.WriteLine("log files written in {0}:", dir);
        string[] files = Directory.GetFiles(dir, "*.log");
        Array.Sort(files);
        foreach (string file in files)
        {
            if (File.GetLastWriteTime(file) < start) continue;
            Console.WriteLine("== {0} ({1} bytes)", Path.GetFileName(file), new FileInfo(file).Length);
            using (var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                Console.Write(reader.ReadToEnd());
        }
        return 0;
    }
}
