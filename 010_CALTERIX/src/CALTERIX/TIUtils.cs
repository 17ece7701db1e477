using System;
using System.Collections.Generic;
using System.Globalization;

namespace CALTERIX
{
    /// <summary>
    /// General helpers for enums, numbers, versions, lists and cloning.
    /// </summary>
    public static class TIUtils
    {
        /// <summary>
        /// Parses an enum name or number; case_sensitive false ignores case. Throws on text that
        /// names no member.
        /// </summary>
        public static T Parse_Enum<T>(bool case_sensitive, string value)
        {
            return (T)Enum.Parse(typeof(T), value.Trim(), !case_sensitive);
        }

        /// <summary>
        /// The number of members of the enum.
        /// </summary>
        public static int Enum_Length<T>()
        {
            return Enum.GetValues(typeof(T)).Length;
        }

        /// <summary>
        /// Parses a decimal number or a hex number with a "0x" prefix; null when the text is no
        /// such number.
        /// </summary>
        public static UInt64? Parse_UInt64(string value)
        {
            if (value == null) return null;
            string text = value.Trim();
            UInt64 result;
            bool ok;
            if (text.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
                ok = UInt64.TryParse(text.Substring(2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out result);
            else
                ok = UInt64.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out result);
            if (ok) return result;
            return null;
        }

        /// <summary>
        /// Rounds to decimal_places digits after the point, halves away from zero; a negative
        /// count rounds to tens, hundreds and so on.
        /// </summary>
        public static double Round(double value, int decimal_places)
        {
            if (decimal_places >= 0)
                return Math.Round(value, Math.Min(decimal_places, 15), MidpointRounding.AwayFromZero);
            double scale = Math.Pow(10, -decimal_places);
            return Math.Round(value / scale, MidpointRounding.AwayFromZero) * scale;
        }

        /// <summary>
        /// Rounds to the given number of significant digits.
        /// </summary>
        public static double Round_Scientific(double value, int significant_digits)
        {
            if (double.IsNaN(value) || double.IsInfinity(value)) return value;
            return double.Parse(value.ToString("E" + (significant_digits - 1), CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The number of digits after the decimal point, as StringUtils.Num_Decimal_Places counts
        /// them.
        /// </summary>
        public static int Decimal_Places(double value)
        {
            return StringUtils.Num_Decimal_Places(value);
        }

        /// <summary>
        /// True for Nullable&lt;T&gt; types.
        /// </summary>
        public static bool Is_Nullable(Type type)
        {
            return type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>);
        }

        /// <summary>
        /// Shallow returns the item itself; Deep returns a copy made by ICloneable.Clone where the
        /// item has one (value types and strings are already copies).
        /// </summary>
        public static T Clone<T>(CloneMode mode, T item)
        {
            if (mode == CloneMode.Deep && item is ICloneable)
                return (T)((ICloneable)item).Clone();
            return item;
        }

        /// <summary>
        /// True when both lists are null, or hold equal items in the same order.
        /// </summary>
        public static bool Are_Lists_Equal<T>(IList<T> list1, IList<T> list2)
        {
            if (list1 == null || list2 == null) return list1 == null && list2 == null;
            if (list1.Count != list2.Count) return false;
            EqualityComparer<T> comparer = EqualityComparer<T>.Default;
            for (int i = 0; i < list1.Count; i++)
                if (!comparer.Equals(list1[i], list2[i])) return false;
            return true;
        }

        /// <summary>
        /// The version without its trailing zero parts, keeping at least major.minor:
        /// 1.2.0.0 gives "1.2", 1.2.3.0 gives "1.2.3".
        /// </summary>
        public static string Compact_Version(Version version)
        {
            if (version.Revision > 0) return version.ToString(4);
            if (version.Build > 0) return version.ToString(3);
            return version.ToString(2);
        }

        /// <summary>
        /// The compact version followed by the date in brackets, e.g. "1.2.3 [2024-05-01]".
        /// </summary>
        public static string Compact_Version_And_Timestamp(Version version, DateTime timestamp)
        {
            return Compact_Version(version) + " [" + timestamp.ToString("yyyy-MM-dd") + "]";
        }
    }
}
