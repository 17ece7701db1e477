/*
 * Numeric helpers for logarithmic value ranges, decibel conversion and combining values in series
 * or in parallel. The two range builders take start and end bounds and differ in how the spacing
 * is chosen: either a fixed multiplier that snaps to each power of ten it crosses, or a fixed
 * count evenly spaced in log10.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace CALTERIX
{
    public static class MathUtils2
    {
        /// <summary>
        /// Multiplies up from start, snapping to each power of ten it would pass, and finishes with
        /// end itself. For start 1, end 50 and multiplier 2 the steps are 1, 2, 4, 8, then 16
        /// snapped to 10, then 20, 40; 80 reaches end, so 50 is added, giving 1, 2, 4, 8, 10, 20,
        /// 40, 50.
        /// </summary>
        public static double[] Log10_Distributed_Via_Step_Multiplier(double start, double end, double multiplier)
        {
            if (end == start)
                return new double[] { end };

            if (end < start)
                throw new ArgumentException("End must be >= start.  It may be that your Frequency is set to 0.");

            if (multiplier <= 1)
                throw new ArgumentException("multiplier must be greater than 1");

            List<double> dbls = new List<double>();
            double next = start;
            double log10decade = Next_Log10_Decade(start);
            while (true)
            {
                if (next >= end)
                {
                    dbls.Add(end);
                    break;
                }

                dbls.Add(next);
                next = next * multiplier;
                if (next > log10decade)
                {
                    next = log10decade;
                    log10decade *= 10;
                }
            }

            return dbls.ToArray();
        }

        public static double[] Log10_Distributed_Via_Size(double start, double end, int num_elements)
        {
            if (end == start)
                return new double[] { end };

            if (end < start)
                throw new ArgumentException("end must be >= start");

            if (num_elements < 2)
                throw new ArgumentException("num_elements must be 2 or greater");

            double[] answer = new double[num_elements];
            double log10start = Math.Log10(start);
            // Equal steps in log10 between start and end: start 1, end 1000 and four elements give
            // jump 1 and values 1, 10, 100, 1000, up to rounding.
            double jump  = (Math.Log10(end) - log10start)/(num_elements - 1);
            for (int i = 0; i < num_elements; i++)
                answer[i] = Math.Pow(10, log10start + jump * i);

            return answer;
        }

        public static double Next_Log10_Decade(double number)
        {
            double log10 = Math.Log10(number);
            double ceil = Math.Ceiling(log10);
            // An exact power of ten moves up one decade, so 50 gives 100 but 100 gives 1000, not
            // 100.
            if (log10 == ceil)
                ceil++;
            return Math.Pow(10, ceil);            
        }

        public static double Anti_Log10(double x)
        {
            return Math.Pow(10, x);
        }
        public static double To_Db(double x)
        {
            // Amplitude-ratio decibels: 10 gives 20 dB, and From_Db turns 20 back into 10.
            return 20.0 * Math.Log10(x);
        }
        public static double From_Db(double db)
        {
            return Anti_Log10(db / 20.0);
        }
        public static double Max(params double[] values)
        {
            if (values.Length == 0)
                return Double.NaN;
            // Starts at the lowest finite double; NaN inputs never compare greater and so are
            // skipped, and an empty array gives NaN.
            double max = Double.MinValue;
            foreach (var value in values)
                if (value > max)
                    max = value;

            return max;
        }
        public static double Parallel_Sum(params double[] values)
        {
            double sum = 0;

            // Sums reciprocals while skipping infinite values, so 100 and 100 give 50. With no
            // finite values the sum stays 0 and the result is positive infinity; a zero value
            // makes the sum infinite and the result 0.
            foreach (var value in values)
                if (double.IsInfinity(value) == false)
                    sum += 1/value;

            return 1/sum;
        }
        public static double Series_Sum(params double[] values)
        {
            double sum = 0;

            foreach (var value in values)
                sum += value;

            return sum;
        }
    }
}
