/*
 * Formats TimeSpan values as readable text or compact clock strings, and derives month boundaries
 * and timestamp strings from DateTime values. Timespan_To_Text collects day, hour, minute and
 * second phrases through StringUtils.Pluralize and joins them. Timespan_To_Text2 rewrites
 * TimeSpan.ToString output with regular expressions.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Text.RegularExpressions;
using System.Linq;

namespace Com.Elbetec
{
    public class DateTimeUtils
    {
        public enum TimespanToTextMode
        {
            CommaPlusAnd,
            CommaOnly
        }

        /// <summary>
        /// Only whole components above zero are listed, and milliseconds are dropped. Seconds are
        /// added when nothing else was, so a span under one second still yields a seconds phrase.
        /// With three entries in CommaPlusAnd mode, last is 2 and second_to_last is 0, so the text
        /// is "first, second and third"; with two entries it is "first and second".
        /// </summary>
        public static string Timespan_To_Text(TimeSpan Timespan, TimespanToTextMode Mode)
        {
            string Text = "";

            var arr = new BetterArrayList();
            if (Timespan.Days > 0)
                arr.Add(StringUtils.Pluralize(Timespan.Days, "day", true));
            if (Timespan.Hours > 0)
                arr.Add(StringUtils.Pluralize(Timespan.Hours, "hour", true));
            if (Timespan.Minutes > 0)
                arr.Add(StringUtils.Pluralize(Timespan.Minutes, "minute", true));
            if (arr.Count == 0 || Timespan.Seconds > 0)
                arr.Add(StringUtils.Pluralize(Timespan.Seconds, "second", true));
            if (Mode == TimespanToTextMode.CommaOnly)
                Text = arr.Join(", ");
            else
            {
                if (arr.Count == 1)
                    Text = arr[0].ToString();
                else
                {
                    int last = arr.Count - 1;
                    int second_to_last = last - 2;
                    for (int i = 0; i <= second_to_last; i++)
                        Text += arr[i].ToString() + ", ";
                    Text += arr[last - 1].ToString() + " and " + arr[last].ToString();
                }
            }

            return Text;
        }

        public static string Timespan_To_Text(TimeSpan Timespan)
        {
            return Timespan_To_Text(Timespan, TimespanToTextMode.CommaPlusAnd);
        }

        [Flags]
        public enum TimeSpanFormat2
        {
            Compact = 0,
            KeepFractionalSeconds = 1,
            KeepZeroHours = 2
        }

        public static string Timespan_To_Text2(TimeSpan timespan, TimeSpanFormat2 opts)
        {
            // The day count is marked with "+" first, so the later patterns can tell it from the
            // fraction dot and anchor the hours right after it.
            string result = Regex.Replace(timespan.ToString(), "^(-?)(\\d+)\\.", "$1$2+"); // write 1.00:00:00 as 1+00:00:00
            if ((opts & TimeSpanFormat2.KeepFractionalSeconds) == 0)
                result = Regex.Replace(result, "\\.\\d+$", "");
            if ((opts & TimeSpanFormat2.KeepZeroHours) == 0)
                result = Regex.Replace(result, "^(-?\\d+\\+)?00:", "$1"); // write 1+00:00:56 as 1+:00:56
            return result;
        }

        public static string Timespan_To_Text2(TimeSpan timespan)
        {
            // Keeps zero hours but drops fractional seconds.
            return Timespan_To_Text2(timespan, TimeSpanFormat2.KeepZeroHours); // backward compatibility default
        }

        public static DateTime Last_Day_Of_Month(DateTime Date_Time)
        {
            // The time of day is reset to midnight.
            return new DateTime(Date_Time.Year, Date_Time.Month, DateTime.DaysInMonth(Date_Time.Year, Date_Time.Month));
        }

        public static DateTime First_Day_Of_Month(DateTime Date_Time)
        {
            return new DateTime(Date_Time.Year, Date_Time.Month, 1);
        }

        public static string Timestamp_For_File(DateTime Date_Time)
        {
            // The result has no colons, so it can go into a Windows file name, and it sorts in
            // time order as text.
            return Date_Time.ToString("yyyy.MM.dd-HH.mm.ss.fff");
        }

        public static string Timestamp_For_File()
        {
            return Timestamp_For_File(DateTime.Now);
        }

        public static string Timestamp_For_Log()
        {
            return Timestamp_For_Log(DateTime.Now);
        }

        public static string Timestamp_For_Log(DateTime date_time)
        {
            return date_time.ToString("yyyy-MM-dd HH:mm:ss.fff");
        }
    }

}
