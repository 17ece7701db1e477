/*
 * Turns nullable doubles, TimeSpans and strings into display text, adding unit labels and metric
 * prefixes. Precision2Format builds .NET numeric format strings from decimal-place counts. The
 * Number overloads catch null, NaN and infinities first, then call double.ToString with such a
 * format. Scale appends a unit: with a plain label, a real number always gets a prefix from the
 * shared static Prefixes table. The UnitID overloads look the unit up in the static Units table
 * and use a prefix only when its Allow_Scale is set. The per-unit methods such as Volt or Ohm only
 * pass a fixed UnitID on to Scale.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using CALTERIX;


namespace CALTERIX {
    public class FormatUtils {
        /// <summary>
        /// Built once when the class is first used and shared by every caller; the Scale overloads
        /// that take a UnitID read labels, Allow_Scale and default decimals from it.
        /// </summary>
        public static UnitHash Units = new UnitHash();
        /// <summary>
        /// Shared prefix table that the string-unit Scale overloads search to choose the prefix to
        /// show.
        /// </summary>
        public static PrefixHash Prefixes = new PrefixHash();
        /// <summary>
        /// Placeholder returned by String for null or empty text, and by the Number and Scale
        /// overloads that take no null text of their own. Because it is a public static field,
        /// changing it changes all later output.
        /// </summary>
        public static string Null_String = "---";

        /// <summary>
        /// Builds a custom numeric format with min_decimal_places required digits and (max − min)
        /// optional digits after a grouped integer part. For example, min 1 and max 3 give
        /// "#,#.0##", so 1234.5 prints as "1,234.5" and 1234.5678 as "1,234.568". Zero gets "N0"
        /// instead.
        /// </summary>
        public static string Precision2Format(int min_decimal_places, int max_decimal_places, double number) {
            if (min_decimal_places < 0) throw new Exception("min_decimal_places must be 0 or greater");
            if (max_decimal_places < min_decimal_places) throw new Exception("min_decimal_places must be less than max_decimal_places");
            if (number == 0) return "N0"; // One is not allowed to have a precision value (#,#......) if the number is zero.
            return "#,#." + StringUtils.Multiply("0", min_decimal_places) + StringUtils.Multiply("#", max_decimal_places - min_decimal_places);
        }

        /// <summary>
        /// A negative decimal_places means no fixed precision: a nonzero value gets only optional
        /// decimals, so 2.5 prints as "2.5", and zero gets "N0". Otherwise the standard "N" format
        /// is used, so 2 gives "N2". In that case zero also prints with two places, because the
        /// zero check applies only to the negative case.
        /// </summary>
        public static string Precision2Format(int decimal_places, double number) {
            if (decimal_places < 0) {
                if (number != 0) return "#,#.###################";
                return "N0";// One is not allowed to have a precision value (#,#......) if the number is zero.
            }
            return "N" + decimal_places;
        }

        /// <summary>
        /// Unlike the overloads above, this ignores the value and always keeps at least one integer
        /// digit. A decimal_places of 2 gives "#,###,###,##0.00", and 0 or less gives no decimal
        /// part. Format2Precision reads the count back from a format like this.
        /// </summary>
        public static string Precision2Format(int decimal_places) {
            string Return;
            Return = "#,###,###,##0"; //No decimal places
            if (decimal_places > 0) Return += "." + StringUtils.Multiply("0", decimal_places);
            return Return;
        }

        /// <summary>
        /// Counts the zeros right after the first "." in a custom format, which are the required
        /// decimals. "#,##0.00" gives 2 and "#,#.0##" gives 1, since optional "#" digits are not
        /// counted. A format with no ".0", such as "N2", gives 0.
        /// </summary>
        public static int Format2Precision(string format) {
            Match m = Regex.Match(format, @"\.(0+)");
            if (m.Success) return m.Result("$1").Length;
            return 0;
        }


        /// <summary>
        /// Null and empty both map to Null_String, so callers show a placeholder in place of blank
        /// text.
        /// </summary>
        public static string String(string a_string) {
            if (string.IsNullOrEmpty(a_string)) return Null_String;
            return a_string;
        }

        /// <summary>
        /// A null value gives "Undef" here. A non-null value goes on with precision -1, so it
        /// prints with as many decimals as it needs, and NaN prints as "NotANumber".
        /// </summary>
        public static string Number(double? number) {
            if (!number.HasValue) return "Undef";
            return Number(number, -1, "NotANumber");
        }
        public static string Number(double? number, int precision) {
            return Number(number, precision, Null_String);
        }

        public static string Number(double? number, int min_decimal_places, int max_decimal_places) {
            return Number(number, min_decimal_places, max_decimal_places, Null_String);
        }

        /// <summary>
        /// Null and NaN share null_or_nan_text, and infinities get "∞" or "-∞" before any format is
        /// applied. Every other value uses Precision2Format(precision, value), so 1234.567 with
        /// precision 1 gives "1,234.6".
        /// </summary>
        public static string Number(double? number, int precision, string null_or_nan_text) {
            if (!number.HasValue) return null_or_nan_text;
            double check_value = (double)number;
            if (double.IsNaN(check_value)) return null_or_nan_text;
            if (double.IsPositiveInfinity(check_value)) return "∞"; // 8734
            if (double.IsNegativeInfinity(check_value)) return "-∞";
            return number.Value.ToString(Precision2Format(precision, number.Value));
        }

        /// <summary>
        /// Runs the same checks as the single-precision overload, but formats with between min and
        /// max decimals. For real values, Precision2Format throws when min is negative or max is
        /// below min.
        /// </summary>
        public static string Number(double? number, int min_decimal_places, int max_decimal_places, string null_or_nan_text) {
            if (!number.HasValue) return null_or_nan_text;
            double check_value = (double)number;
            if (double.IsNaN(check_value)) return null_or_nan_text;
            if (double.IsPositiveInfinity(check_value)) return "∞"; // 8734
            if (double.IsNegativeInfinity(check_value)) return "-∞";
            return number.Value.ToString(Precision2Format(min_decimal_places, max_decimal_places, number.Value));
        }

        /// <summary>
        /// The suffix is added only when the result differs from null_or_nan_text, so a missing
        /// value shows without its unit. For example, Number(5, 0, "---", " V") gives "5 V", while
        /// null gives "---". The test compares the output strings, not the input value.
        /// </summary>
        public static string Number(double? number, int precision, string null_or_nan_text, string append_if_not_null_or_nan_text) {
            string Return = Number(number, precision, null_or_nan_text);
            if (Return != null_or_nan_text) Return += append_if_not_null_or_nan_text;
            return Return;
        }
        public static string Scientific(double number) {
            return Scientific(number, -1);
        }

        /// <summary>
        /// Format a number in scientific format.<para/>
        /// decimal_places = -1 uses 10 decimal places and trims the trailing zeroes of the mantissa.
        /// </summary>
        public static string Scientific(double number, int decimal_places) {
            bool use_minimum_width_mode = decimal_places == -1;
            if (!use_minimum_width_mode && decimal_places < 1) throw new Exception("decimal_places must be >= 1 or -1");
            if (use_minimum_width_mode) decimal_places = 10;
            return Scientific(number, decimal_places, use_minimum_width_mode);
        }

        /// <summary>
        /// Format in scientific format. Leading zeroes of the exponent are removed.<para/>
        /// trim_mode = true also removes the trailing zeroes of the mantissa, keeping at least one decimal.
        /// </summary><param name="number"></param><param name="decimal_places"></param><param name="trim_mode"></param><returns></returns>
        public static string Scientific(double number, int decimal_places, bool trim_mode) {
            if (decimal_places < 1) throw new Exception("decimal_places must be >= 1");
            // The "E" format pads the exponent to three digits, so 1234.5 with 3 places gives
            // "1.235E+003", and the regex drops the exponent's leading zeros to give "1.235E+3".
            // An all-zero exponent, as for 5 ("5.000E+000"), is left as a bare "E+", which the
            // next line turns back into "E+0".
            string Return = Regex.Replace(number.ToString("E" + decimal_places), @"(E[+\-])0+", @"$1");
            Return = Regex.Replace(Return, @"E\+$", @"E+0");
            // Trimming runs after the exponent cleanup, so "0+E" only meets mantissa zeros:
            // "1.2500000000E+3" becomes "1.25E+3". An all-zero mantissa such as "1.0000000000E+3"
            // first becomes "1.E+3" and then gets one zero back, giving "1.0E+3".
            if (trim_mode) {
                Return = Regex.Replace(Return, @"0+E", @"E");
                Return = Regex.Replace(Return, @"\.E", @".0E");
            }
            return Return;
        }

        /// <summary>
        /// Format a TimeSpan object.
        /// </summary>
        /// <param name="decimal_places">-1 allowed</param>
        /// <param name="timespan"></param>
        /// <returns></returns>
        public static string Timespan(TimeSpan timespan, int decimal_places) {
            // Adjust the timespan so that it will read "2" seconds instead of "1.99999X" seconds when rounded to the number of integer secs.
            TIStringBuilder sb = new TIStringBuilder();
            // When the fraction of a second rounds to a whole second, the milliseconds are topped
            // up to the next second, so the carry shows in the seconds field. For example, 999 ms
            // with 2 decimal places rounds to 1.00, so 00:00:01.999 is shown as 00:00:02.00.
            if (timespan.Milliseconds > 0 && TIUtils.Round(timespan.Milliseconds / 1000.0, decimal_places) == 1)
                timespan += new TimeSpan(0, 0, 0, 1) - new TimeSpan(0, 0, 0, 0, timespan.Milliseconds);
            // Days are written first, followed by "+", because Hours only covers the hours within
            // one day. For example, 1 day 2 h 3 min 4.25 s with 2 decimals gives "1+02:03:04.25".
            if (timespan.Days > 0) sb.Append("{}+", timespan.Days);
            //Warning: .NET uses .Minutes for formatting the time and .TotalMinutes for timespan of multiple days.
            sb.Append("{:00}:{:00}:{:00}", timespan.Hours, timespan.Minutes, timespan.Seconds);
            // The fraction is formatted on its own as text like "0.25", and its leading "0" is
            // removed to leave ".25". A decimal_places of 0 or -1 skips this part, so only whole
            // seconds are shown.
            if (decimal_places > 0) {
                double milliseconds = timespan.Milliseconds / 1000.0;
                string ms = milliseconds.ToString("n" + decimal_places);
                sb.Append(ms.Remove(0, 1));
            }
            return sb.ToString();
        }

        /// <summary>
        /// Null, NaN and both infinities give false; only these values are kept away from the
        /// prefix search and format strings.
        /// </summary>
        public static bool Is_Real_Number(double? number) {
            if (number == null) return false;            //Null
            if (double.IsNaN(number.Value)) return false;
            if (double.IsInfinity(number.Value)) return false;
            return true;
        }

        /// <summary>
        /// The format is picked from the original value. Prefixes.Find then divides by the first
        /// prefix that leaves a magnitude of at least 1, so 0.0047 with 3 places uses "N3" and
        /// Milli, giving "4.700 mV". Any other input prints the Number placeholder or infinity sign
        /// followed by the unit, such as "--- V" for null.
        /// </summary>
        public static string Scale(double? number, int decimal_places, string base_unit) {
            if (Is_Real_Number(number)) {
                string format = Precision2Format(decimal_places, (double)number);
                PrefixHash.FindResult f = Prefixes.Find(number.Value);
                return StringUtils.Format("{:" + format + "} {}{}", f.Converted, f.Prefix.Prefix_Short_Unicode, base_unit);
            } else return Number(number, decimal_places) + " " + base_unit;
        }

        /// <summary>
        /// Units with Allow_Scale false keep their plain value and label, so 21.5 Celcius with 1
        /// place gives "21.5 °C". The Units lookup relies on every UnitID having an entry, which
        /// the UnitHash constructor provides.
        /// </summary>
        public static string Scale(double? number, int decimal_places, FormatUtils.UnitID unit) {
            if (Units[unit].Allow_Scale)
                return Scale(number, decimal_places, Units[unit].Short_Label);
            return Number(number, decimal_places) + " " + Units[unit].Short_Label;
        }
        /// <summary>
        /// Follows the same flow as the single-precision Scale, with Precision2Format(min, max) as
        /// the format. It therefore throws for a real number when min is negative or max is below
        /// min.
        /// </summary>
        public static string Scale(double? number, int min_decimal_places, int max_decimal_places, string base_unit) {
            if (Is_Real_Number(number)) {
                string format = Precision2Format(min_decimal_places, max_decimal_places, (double)number);
                PrefixHash.FindResult f = Prefixes.Find(number.Value);
                return StringUtils.Format("{:" + format + "} {}{}", f.Converted, f.Prefix.Prefix_Short_Unicode, base_unit);
            } else return Number(number, min_decimal_places, max_decimal_places) + " " + base_unit;
        }

        public static string Scale(double? number, int min_decimal_places, int max_decimal_places, FormatUtils.UnitID unit) {
            if (Units[unit].Allow_Scale)
                return Scale(number, min_decimal_places, max_decimal_places, Units[unit].Short_Label);
            return Number(number, min_decimal_places, max_decimal_places) + " " + Units[unit].Short_Label;
        }

        /// <summary>
        /// Uses the unit's Default_Decimal_Places, for example 2 for Amp and -1 for Gain, which
        /// prints as many decimals as the value needs.
        /// </summary>
        public static string Scale(double? number, UnitID unit){
            return Scale(number, Units[unit].Default_Decimal_Places, unit);
        }

        /// <summary>
        /// Each unit wrapper below only fixes the UnitID. The unit table decides whether a prefix
        /// is applied and, in the one-argument form, how many decimals are shown.
        /// </summary>
        public static string Volt(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Volt); }
        public static string Volt(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Volt); }
        public static string Volt(double? number) { return Scale(number, UnitID.Volt); }
        public static string Amp(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Amp); }
        public static string Amp(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Amp); }
        public static string Amp(double? number) { return Scale(number, UnitID.Amp); }
        public static string Celcius(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Celcius); }
        public static string Celcius(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Celcius); }
        public static string Celcius(double? number) { return Scale(number, UnitID.Celcius); }
        public static string Celcius_Per_Volt(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.CelciusPerVolt); }
        public static string Celcius_Per_Volt(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.CelciusPerVolt); }
        public static string Celcius_Per_Volt(double? number) { return Scale(number, UnitID.CelciusPerVolt); }

        public static string Farad(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Farad); }
        public static string Farad(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Farad); }
        public static string Farad(double? number) { return Scale(number, UnitID.Farad); }
        public static string Henry(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Henry); }
        public static string Henry(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Henry); }
        public static string Henry(double? number) { return Scale(number, UnitID.Henry); }
        public static string Hertz(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Hertz); }
        public static string Hertz(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Hertz); }
        public static string Hertz(double? number) { return Scale(number, UnitID.Hertz); }
        public static string Ohm(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Ohm); }
        public static string Ohm(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Ohm); }
        public static string Ohm(double? number) { return Scale(number, UnitID.Ohm); }
        public static string Watt(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Watt); }
        public static string Watt(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Watt); }
        public static string Watt(double? number) { return Scale(number, UnitID.Watt); }

        public static string Millimeter_Squared(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.MillimeterSquared); }
        public static string Millimeter_Squared(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.MillimeterSquared); }
        public static string Millimeter_Squared(double? number) { return Scale(number, UnitID.MillimeterSquared); }
        public static string Millimeter(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Millimeter); }
        public static string Millimeter(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Millimeter); }
        public static string Millimeter(double? number) { return Scale(number, UnitID.Millimeter); }
        public static string Percent(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Percent); }
        public static string Percent(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Percent); }
        public static string Percent(double? number) { return Scale(number, UnitID.Percent); }

        public static string Charge(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Charge); }
        public static string Charge(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Charge); }
        public static string Charge(double? number) { return Scale(number, UnitID.Charge); }
        public static string Thermal_Resistance(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.ThermalResistance); }
        public static string Thermal_Resistance(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.ThermalResistance); }
        public static string Thermal_Resistance(double? number) { return Scale(number, UnitID.ThermalResistance); }
        public static string Siemens(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Siemens); }
        public static string Siemens(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Siemens); }
        public static string Siemens(double? number) { return Scale(number, UnitID.Siemens); }
        public static string RPM(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.RPM); }
        public static string RPM(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.RPM); }
        public static string RPM(double? number) { return Scale(number, UnitID.RPM); }
        public static string Volt_Per_Celcius(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.VoltPerCelcius); }
        public static string Volt_Per_Celcius(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.VoltPerCelcius); }
        public static string Volt_Per_Celcius(double? number) { return Scale(number, UnitID.VoltPerCelcius); }

        public static string Gain(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Gain); }
        public static string Gain(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Gain); }
        public static string Gain(double? number) { return Scale(number, UnitID.Gain); }
        public static string Seconds(double? number, int decimal_places) { return Scale(number, decimal_places, UnitID.Seconds); }
        public static string Seconds(double? number, int min_decimal_places, int max_decimal_places) { return Scale(number, min_decimal_places, max_decimal_places, UnitID.Seconds); }
        public static string Seconds(double? number) { return Scale(number, UnitID.Seconds); }

        public enum UnitID { Volt, Amp, Hertz, Farad, Henry, Celcius, Ohm, Watt, Percent, Charge, ThermalResistance, Siemens, RPM, CelciusPerVolt, VoltPerCelcius, Seconds, Gain, Millimeter, MillimeterSquared, None }
        /// <summary>
        /// Maps each UnitID to its display settings; it is filled once in the constructor and read
        /// by the Scale overloads.
        /// </summary>
        public class UnitHash : TIDictionary<UnitID, Unit> {
            private Unit Add(UnitID id, bool allow_scale, int default_decimal_places, string short_label, string long_label) {
                Unit Return = new Unit();
                Return.ID = id;
                Return.Allow_Scale = allow_scale;
                Return.Default_Decimal_Places = default_decimal_places;
                Return.Short_Label = short_label;
                Return.Long_Label = long_label;
                this[id] = Return;
                return Return;
            }
            /// <summary>
            /// Searches the stored units in turn and returns the first whose Short_Label matches
            /// exactly (case-sensitive), or null when none does.
            /// </summary>
            public Unit Find_Short_Label(string short_label) {
                foreach (Unit Unit in Values)
                    if (short_label == Unit.Short_Label) return Unit;
                return null;
            }
            /// <summary>
            /// Registers one entry for every UnitID value. Units with Allow_Scale false print their
            /// label as is, and the others take metric prefixes, so 0.002 Volt becomes "2.000 mV".
            /// Gain's Default_Decimal_Places of -1 means unlimited optional decimals.
            /// </summary>
            public UnitHash() {
                Add(UnitID.RPM, false, 0, "RPM", "Revolutions Per Minute");
                Add(UnitID.None, false, 3, "", "");
                Add(UnitID.Millimeter, false, 3, "mm", "Millimeter");
                Add(UnitID.Percent, false, 3, "%", "Percent");
                Add(UnitID.ThermalResistance, false, 3, "°C/W", "Thermal Resistance");

                Add(UnitID.Celcius, false, 1, "°C", "Degrees Celcius");
                Add(UnitID.CelciusPerVolt, false, 1, "°C/V", "Degrees Celcius per Volt");
                Add(UnitID.Gain, false, -1, "V/V", "Gain");

                Add(UnitID.Amp, true, 2, "A", "Amp");
                Add(UnitID.Farad, true, 3, "F", "Farad");
                Add(UnitID.Henry, true, 3, "H", "Henry");
                Add(UnitID.Hertz, true, 3, "Hz", "Hertz");
                Add(UnitID.Ohm, true, 3, "Ω", "Ohm");
                Add(UnitID.Volt, true, 3, "V", "Volt");
                Add(UnitID.Watt, true, 3, "W", "Watt");

                Add(UnitID.MillimeterSquared, true, 3, "mm²", "Millimeter Squared");
                Add(UnitID.Charge, true, 3, "C", "Charge");

                Add(UnitID.Siemens, true, 3, "S", "Siemens");
                Add(UnitID.VoltPerCelcius, true, 3, "V/˚C", "Volts per Degree Celcius");

                Add(UnitID.Seconds, true, 3, "s", "Seconds");
            }
        }

        public enum PrefixID { Pico, Nano, Micro, Milli, None, Kilo, Mega, Giga, Tera }
        /// <summary>
        /// Holds metric prefixes both by PrefixID and in Sorted, from Tera down to Pico;
        /// Find(double) depends on that descending order.
        /// </summary>
        public class PrefixHash : TIDictionary<PrefixID, Prefix> {
            /// <summary>
            /// Kept apart because Find returns it for zero, where no division can pick a prefix.
            /// </summary>
            public Prefix None;
            /// <summary>
            /// Appends to Sorted in call order, so any prefix added later must be smaller than all
            /// existing ones, or Find will choose the wrong prefix.
            /// </summary>
            public Prefix Add(PrefixID id, double multiplier, string prefix_short_unicode, string prefix_short_ascii, string prefix_long) {
                Prefix Return = new Prefix();
                Return.ID = id;
                Return.Multiplier = multiplier;
                Return.Prefix_Short_Unicode = prefix_short_unicode;
                Return.Prefix_Short_ASCII = prefix_short_ascii;
                Return.Prefix_Long = prefix_long;
                this[id] = Return;
                Sorted.Add(Return);
                return Return;
            }
            public TIList<Prefix> Sorted = new TIList<Prefix>();
            public PrefixHash() { //Prefixes are added from largest to smallest multiplier, so that Sorted stays ordered.
                Add(PrefixID.Tera, 1000000000000.0, "T", "T", "Tera");
                Add(PrefixID.Giga, 1000000000.0, "G", "G", "Giga");
                Add(PrefixID.Mega, 1000000.0, "M", "M", "Mega");
                Add(PrefixID.Kilo, 1000.0, "k", "k", "Kilo");
                None = Add(PrefixID.None, 1.0, "", "", "");
                Add(PrefixID.Milli, 0.001, "m", "m", "Milli");
                Add(PrefixID.Micro, 0.000001, "μ", "u", "Micro");
                Add(PrefixID.Nano, 0.000000001, "n", "n", "Nano");
                Add(PrefixID.Pico, 0.000000000001, "p", "p", "Pico");
            }
            public class FindResult {
                public double Converted;
                public Prefix Prefix;
            }
            /// <summary>
            /// Returns the first prefix in Sorted for which value / multiplier has a magnitude of
            /// at least 1, together with that quotient. For example, -2500 skips Tera, Giga and
            /// Mega and stops at Kilo with -2.5. Values smaller than one pico end on the last
            /// prefix, so 1e-13 gives Pico with 0.1. Zero gets None and 0.
            /// </summary>
            public FindResult Find(double value) {
                double Converted = 0;
                Prefix prefix = null;
                if (value == 0) prefix = None;
                else {
                    foreach (Prefix prefix1 in Sorted) {
                        prefix = prefix1;
                        Converted = value / prefix1.Multiplier;
                        if ((Converted > 0) && (Converted >= 1)) { break; }
                        if ((Converted < 0) && (Converted <= -1)) { break; }
                    }
                }
                FindResult Return = new FindResult();
                Return.Prefix = prefix;
                Return.Converted = Converted;
                return Return;
            }
            /// <summary>
            /// Accepts either spelling, so "u" and "μ" both return Micro; returns null when nothing
            /// matches.
            /// </summary>
            public Prefix Find(string prefix_abbreviation) {
                foreach (Prefix prefix in Values) {
                    if (prefix.Prefix_Short_ASCII == prefix_abbreviation || prefix.Prefix_Short_Unicode == prefix_abbreviation)
                        return prefix;
                }
                return null;
            }
        }


        public class Unit {
            public UnitID ID;
            public bool Allow_Scale;
            public int Default_Decimal_Places;
            public string Short_Label;
            public string Long_Label;
        }

        public class Prefix {
            public PrefixID ID;
            public double Multiplier;
            public string Prefix_Short_Unicode;
            public string Prefix_Short_ASCII;
            public string Prefix_Long;
        }
    }
}
