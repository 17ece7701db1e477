/*
 * A static logger appends timestamped lines to a "-.log" file in the application's base directory,
 * dropping messages below the chosen severity. The static constructor reuses the one existing
 * "*-.log" file or picks a new timestamped name, then opens the single shared writer. Each Log
 * call takes the lock, applies the filter, and writes through the Stream property. Stream first
 * checks the size or age limit and, when exceeded, either renames the file and starts a new one
 * (SPLIT) or drops its first 512 bytes (CIRCULAR) before reopening the writer.
 */
namespace Free {
	using System;
	using System.IO;
	using System.Threading;
	using Trace = System.Diagnostics.Trace;
	using Debug = System.Diagnostics.Debug;
	using Process = System.Diagnostics.Process;

	#region ### Logger V2 ###
    public static class Logger2
    {
        public enum LogType
        {
            ERROR,
            INFORMATION,
            WARNING
        };

        public enum LogFilter
        {
            ERROR_ONLY,
            ERROR_WARNING,
            ALL,
            NONE
        };

        public enum LogMode
        {
            SPLIT,
            CIRCULAR
        }

        public enum LogSizeBy
        {
            /// <summary>
            /// Values are multipliers that turn MaxSize into bytes; DAYS is negative only to mark
            /// that MaxSize is an age in days instead.
            /// </summary>
            DAYS = -1,
            BYTES = 1,
            KBYTES = 1000,
            MBYTES = 1000000
        }
        /// <summary>
        /// Month, day, two-digit year, minutes, seconds and hundredths of a second, used to make
        /// rotated file names distinct.
        /// </summary>
        private const string dt_format = "MMddyymmssff";

        #region Variables
        /// <summary>
        /// max_size starts here, and FileOverLimit requires max_size &gt; 0, so no rotation happens
        /// until MaxSize is set.
        /// </summary>
        public const int INFINITE = -1;
        public const int MINIMUM = 1024;

        private static object locker;

        private static LogFilter filter;

        private static StreamWriter sw;  // Declare a file stream writer.
        private static LogMode mode;
        private static LogSizeBy sizeBy;
        private static int max_size;
        private static string path;
        #endregion

        static Logger2()
        {
            locker = new object();
            filter = LogFilter.ALL;

            sw = null;

            mode = LogMode.SPLIT;
            sizeBy = LogSizeBy.KBYTES;

            max_size = INFINITE;
            path = null;
            DirectoryInfo di = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            FileInfo[] fi = di.GetFiles("*-.log");
            // Zero or several matching files both lead to a fresh name, since the file to continue
            // cannot be chosen.
            if (fi.Length != 1)
            {
                CreateSplit();
            }
            else
            {
                path = fi[0].FullName;
            }
            // If opening fails, sw stays null and Flush silently writes nothing.
            CreateStream();
        }

        private static void CreateStream()
        {
            try
            {
                if (sw != null)
                {
                    sw.Close();
                }
                FileInfo fi = new FileInfo(path);
                // A new path gets a new file; an existing one is continued by appending.
                if (!fi.Exists)
                    sw = fi.CreateText();
                else
                    sw = fi.AppendText();
            }
            catch
            {

                sw = null;
            }
        }
        /// <summary>
        /// The type argument is not used; the writer is reopened on the new path.
        /// </summary>
        public static void Configure(string path, LogType type, LogFilter filter, LogMode mode, LogSizeBy sizeBy)
        {
            Logger2.path = path;
            CreateStream();
            Logger2.filter = filter;
            Mode = mode;
            SizeBy = sizeBy;
        }

        public static int MaxSize
        {
            set
            {
                lock (locker)
                {
                    // Anything below 1024, INFINITE included, becomes 1024, so once set the limit
                    // is always active; with DAYS that means 1024 days.
                    if (value >= MINIMUM) max_size = value;
                    else max_size = MINIMUM;
                }
            }
            get { return max_size; }
        }
        public static LogMode Mode
        {
            set
            {
                lock (locker)
                {
                    mode = value;
                }
            }
            get { return mode; }
        }
        public static LogSizeBy SizeBy
        {
            set
            {
                lock (locker)
                {
                    sizeBy = value;
                }
            }
            get { return sizeBy; }
        }
        public static LogFilter Filter
        {
            set
            {
                lock (locker)
                    filter = value;
            }
            get { return filter; }
        }
        private static void CreateSplit()
        {
            string dt = DateTime.Now.ToString(dt_format);
            // Path is null only on the first call from the constructor, so there is nothing to
            // rename yet.
            if (path != null)
            {
                FileInfo fi = new FileInfo(path);
                if (fi.Exists)
                {
                    sw.Close();
                    Thread.Sleep(0);
                    // "X-.log" becomes "X-" + timestamp + ".log", which no longer ends in "-.log",
                    // so a later constructor search ignores archived files.
                    string new_file = Path.GetDirectoryName(fi.FullName)+@"\"+Path.GetFileNameWithoutExtension(fi.FullName)+dt+".log";
                    fi.MoveTo(new_file);
                }
            }
            
            // Only the name is chosen here; the caller opens the writer through CreateStream
            // afterwards.
            path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dt + "-.log");
        }
        private static void ShortenFile()
        {
            // The writer must be closed before the file is read and replaced; Stream reopens it in
            // append mode after this returns.
            sw.Close();

            // read file to memory
            byte[] old_contents = File.ReadAllBytes(path);

            // skip first block
            byte[] new_contents = new byte[old_contents.Length - 512];
            for (int i = 512; i < old_contents.Length; i++)
            {
                new_contents[i - 512] = old_contents[i];
            }
            File.Delete(path);
            File.WriteAllBytes(path, new_contents);
        }
        private static StreamWriter Stream
        {
            get
            {
                // Flush reads Stream twice per message, so this check runs before both the write
                // and the flush.
                if (FileOverLimit)
                {
                    switch (mode)
                    {
                        case LogMode.SPLIT: CreateSplit(); break;
                        case LogMode.CIRCULAR: ShortenFile(); break;
                    }
                    CreateStream();
                }
                return sw;
            }
        }
        private static bool FileOverLimit
        {
            get
            {
                FileInfo fi = new FileInfo(path);
                long actual_size = fi.Length;
                // Example: MaxSize 1024 with KBYTES gives 1,024,000 bytes; with DAYS, MaxSize is
                // the file's age limit in days.
                long size_to_test = (long)max_size * (int)sizeBy;
                // DAYS mode compares the file's creation time with now; size mode compares the
                // byte limit with the current length.
                return (max_size > 0) && (sizeBy == LogSizeBy.DAYS ? (DateTime.Now - fi.CreationTime).TotalDays > max_size : size_to_test < actual_size);
            }
        }
        public static void Log(string message)
        {
            Log(message, LogType.INFORMATION);
        }
        public static void Log(string message, LogType type)
        {
            lock (locker)
            {
                switch (filter)
                {
                    case LogFilter.NONE: return;
                    // ERROR_WARNING drops only INFORMATION; ERROR_ONLY keeps just ERROR; ALL falls
                    // through and logs everything.
                    case LogFilter.ERROR_WARNING: if (type == LogType.INFORMATION) return; break;
                    case LogFilter.ERROR_ONLY: if (type != LogType.ERROR) return; break;
                }
                Flush(message, type);
            }
        }
        private static void Flush(string message, LogType type)
        {
            if (sw != null)
            {
                DateTime now;
                now = DateTime.Now;
                // Produces lines such as "14:05:09:37 ERROR --> message", with hours, minutes,
                // seconds and hundredths.
                Stream.WriteLine(now.ToString("HH:mm:ss:ff") + " " + type.ToString() + " --> " + message);
                Stream.Flush();
            }
        }
    }
    #endregion

}
