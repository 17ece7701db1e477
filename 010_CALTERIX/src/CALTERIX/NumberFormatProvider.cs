/*
 * Formats numbers as text for a composite format call, either by dividing by a fixed multiplier
 * and appending a fixed suffix, or by delegating scaling and unit labels to FormatUtils for a
 * chosen unit. Each constructor fills exactly one of the two configurations, and Format picks the
 * mode by whichever is non-null.
 */
using System;
using CALTERIX;

namespace CALTERIX
{
    public class NumberFormatProvider : IFormatProvider, ICustomFormatter
    {
        public class AutoConfig
        {
            public int Decimal_Places = 3;
            public FormatUtils.UnitID Unit_ID;
        }


        class ManualConfig
        {
            public double Multiplier;
            public int Decimal_Places;
            public string Suffix;
        }

        ManualConfig Manual;
        AutoConfig Auto;


        public NumberFormatProvider(double multiplier, int decimal_places, string suffix)
        {
            this.Manual = new ManualConfig();
            this.Manual.Multiplier = multiplier;
            this.Manual.Decimal_Places = decimal_places;
            this.Manual.Suffix = suffix;
        }

        public NumberFormatProvider(int decimal_places, FormatUtils.UnitID unit_id)
        {
            this.Auto = new AutoConfig();
            this.Auto.Decimal_Places = decimal_places;
            this.Auto.Unit_ID = unit_id;
        }

        /// <summary>
        /// Decimal places stay at the AutoConfig default of 3.
        /// </summary>
        public NumberFormatProvider(FormatUtils.UnitID unit_id)
        {
            this.Auto = new AutoConfig();
            this.Auto.Unit_ID = unit_id;

        }
        //IFormatProvider
        public object GetFormat(Type type)
        {

            // The same object serves as formatter for every requested type.
            return this;
        }

        //ICustomFormatter
        public string Format(string format, object arg, IFormatProvider formatProvider)
        {
            double arg_val = 0;
            bool can_convert = false;
            try
            {
                arg_val = ConvertUtils.To<double>(arg);
            }
            catch
            {
                // The flag is set when the argument cannot be converted to double, and then a
                // placeholder is returned instead of a number.
                can_convert = true;
            }

            if (Manual != null)
            {
                if (can_convert) return "--- " + Manual.Suffix;
                // Example: 1234.5 with multiplier 1000 becomes 1.2345 before being formatted with
                // the configured decimal places and followed by a space and the suffix.
                return StringUtils.Format("{:N" + Manual.Decimal_Places + "}", arg_val / Manual.Multiplier) + " " + Manual.Suffix;
            }
            else if (Auto != null)
            {
                if (can_convert) return "--- " + FormatUtils.Units[Auto.Unit_ID].Short_Label;
                return FormatUtils.Scale(arg_val, Auto.Decimal_Places, Auto.Unit_ID);
            }
            throw new Exception("unimplemented format mode");
        }
    }
}
