using System;
using System.Collections.Generic;
using System.Linq;

namespace CALTERIXExample
{
    /// <summary>
    /// Runs one CALTERIX job, chosen by the first command-line word; the other words are the job's
    /// input. Each job group registers itself in Jobs from its own file (a partial of this class).
    /// </summary>
    static partial class Program
    {
        class Job
        {
            public string Usage;
            public Action<string[]> Run;
        }

        static readonly SortedDictionary<string, Job> Jobs = new SortedDictionary<string, Job>();

        static void Add_Job(string name, string usage, Action<string[]> run)
        {
            Jobs[name] = new Job { Usage = usage, Run = run };
        }

        // Each group's file implements its registration method; an unimplemented one is skipped.
        static partial void Register_Utility_Jobs();
        static partial void Register_Memory_Jobs();
        static partial void Register_SAA_Jobs();

        static int Main(string[] args)
        {
            Register_Utility_Jobs();
            Register_Memory_Jobs();
            Register_SAA_Jobs();

            Job job;
            if (args.Length == 0 || !Jobs.TryGetValue(args[0], out job))
            {
                Console.WriteLine("usage: CALTERIXExample.exe <job> [input...]; jobs:");
                foreach (var kv in Jobs)
                    Console.WriteLine("  {0,-8} {1}", kv.Key, kv.Value.Usage);
                return 2;
            }
            try
            {
                job.Run(args.Skip(1).ToArray());
                return 0;
            }
            catch (Exception e)
            {
                Console.WriteLine("error: " + e);
                return 1;
            }
        }

        static string Arg(string[] args, int i, string fallback)
        {
            return args.Length > i ? args[i] : fallback;
        }
    }
}
