using System;
using System.Threading;

namespace Com.Elbetec
{
    // Description: A version of Random which automatically provides a seed and preserves the seed value for printing.
    internal class AutoSeedRandom : System.Random
    {
        private static Logger Log = new Logger();
        public AutoSeedRandom() : base(GenSeed())
        {
        }

        public static int GenSeed()
        {
            long seed;
            // create a pretty-well unique seed
            seed = checked(100000 * Thread.CurrentThread.GetHashCode());
            seed += Environment.TickCount; // some old-school voodoo
            seed = seed & DateTime.Now.Ticks;
            Log.Debug("Random number seed={}", seed);
            // Masking with 0x7fffffff keeps the low 31 bits, so the seed is never negative.
            return (int)(seed & 0x7fffffff);
        }

        public bool NextBoolean()
        {
            // NextDouble lies in [0, 1), and exactly 0.5 counts as false.
            return NextDouble() > 0.5;
        }

        public double NextDouble(double min_value, double max_value)
        {
            // The result lies in [min_value, max_value); for example, 2 and 5 with a draw of 0.5
            // give 3.5.
            return (min_value + (max_value - min_value) * NextDouble());
        }
    }
}
