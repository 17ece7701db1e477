/*
 * String helpers: a formatter that accepts unnumbered "{}" placeholders, plus random text,
 * repetition, indentation, plural forms, hex and MD5 output, whitespace checks and joins. All
 * Format overloads with arguments route through Gen_Format, which rewrites escapes and numbers
 * placeholders before String.Format, sharing the per-thread counter Next_Format_Index with
 * Add_Format_Index. The Join variants differ only in whether Join_List drops empty items.
 */
using System;
using Microsoft.VisualBasic;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;
using System.Security.Cryptography;

namespace Com.Elbetec
{
    class StringUtils
    {
        public static String Format( String Format_String,  params object[] Args)
        {
            // With no arguments the text comes back untouched, so backslash escapes stay literal
            // and "{}" is not turned into a placeholder.
            if (Args.Length == 0)
                return Format_String;

            return String.Format(Gen_Format(Format_String), Args);
        }

        public static String Format( String Format_String,  ArrayList Args)
        {
            return Format(Format_String, Args.ToArray());
        }

        public static String Format( IFormatProvider Provider,  String Format_String,  params object[] Args)
        {
            if (Args.Length == 0)
                return Format_String;

            return String.Format(Provider, Gen_Format(Format_String), Args);
        }
        public static void Append( StringBuilder sb,  String Format_String,  params object[] Args)
        {
            sb.Append(Format(Format_String, Args));
        }

        /// <summary>
        /// ThreadStatic gives each thread its own counter, so formats on different threads number
        /// independently.
        /// </summary>
        [ThreadStatic()] private static int Next_Format_Index;
        private static String Add_Format_Index ( Match M)
        {
            string mystring;
            
            // Group 1 holds the optional alignment and format spec, so "{,-5:x}" becomes
            // "{0,-5:x}" when the counter is 0.
            mystring = "{" + Next_Format_Index.ToString() + M.Groups[1].ToString() + "}";
            
            Next_Format_Index = Next_Format_Index + 1;
            
            return mystring;
        }

        private static String Gen_Format (String Format_String)
        {
            // A backslash-n becomes the platform newline and backslash-t a tab, unless the
            // backslash is itself preceded by another backslash.
            Format_String = Regex.Replace(Format_String, @"(?<!\\)\\n", System.Environment.NewLine);
            Format_String = Regex.Replace(Format_String, @"(?<!\\)\\t", "\t");
            Next_Format_Index = 0;
            // Each "{}", "{,n}" or "{:fmt}" is numbered left to right, so "UID={}, Thread_ID={}"
            // becomes "UID={0}, Thread_ID={1}"; placeholders that already carry a number do not
            // match and pass through unchanged.
            return Regex.Replace(Format_String, @"\{((,-?\d+)?(:[^\}]+)?)\}", new MatchEvaluator(Add_Format_Index));
        }

        static AutoSeedRandom au = new AutoSeedRandom();

        public static String Gen_Random( int Num_Chars,  int Word_Size = 0)
        {
            int Num_In_Word = 0;

            StringBuilder sb = new StringBuilder(Num_Chars);
            while (sb.Length < Num_Chars) {
                // With the default Word_Size of 0 no spaces are added, so the result is one
                // unbroken word.
                if (Word_Size > 0 && Num_In_Word >= Word_Size) {
                    sb.Append(" ");
                    Num_In_Word = 0;
                } else {
                    // Draws outside digits, upper-case and lower-case letters are discarded;
                    // spaces count toward Num_Chars, and each pass appends at most one character,
                    // so the result is exactly Num_Chars long.
                    int I = au.Next(48, 122);
                    // Num_In_Word counts draws, including discarded ones, so a word can hold fewer
                    // than Word_Size characters.
                    Num_In_Word = Num_In_Word + 1;
                    if ((I >= 48 && I <= 57) || (I >= 65 && I <= 90) || (I >= 97 && I <= 122))
                        sb.Append(Strings.Chr(I));
                }
            }
            return sb.ToString();
        }

        public static String Multiply( String Base_String,  int Num_Times)
        {
            StringBuilder sb;
            int tempvar;

            sb = new StringBuilder();
            tempvar = Num_Times;
            // The loop runs Num_Times times, so Multiply("ab", 3) gives "ababab" and zero or a
            // negative count gives an empty string.
            for (int I = 1; I <= tempvar; I++)
                sb.Append(Base_String);

            return sb.ToString();
        }

        public static void SBMultiAppend( StringBuilder StringBuilder,  params String[] Strings)
        {
            foreach ( String Str in Strings)
                StringBuilder.Append(Str);
        }
        public static String Indent( Object orig_text,  String indent_text)
        {
            // With Multiline, "^" matches at the start of every line, so "a\nb" indented with two
            // spaces becomes "  a\n  b".
            return System.Text.RegularExpressions.Regex.Replace(orig_text.ToString(), "^", indent_text,
                System.Text.RegularExpressions.RegexOptions.Multiline);
        }
        public static String Pluralize( double Count,  String What)
        {
            return Pluralize(Count, What, false);
        }
        public static String Pluralize( double Count,  String What,  bool Prepend_Count)
        {
            String Out;

            if (Prepend_Count)
                Out = Count.ToString() + " " + What;
            else
                Out = What;
            // Only 0 and counts above 1 get an "s"; 1, fractions such as 0.5 and negative counts
            // stay singular.
            if (Count == 0.0F || Count > 1.0F)
                Out = Out + "s";
            return Out;
        }
        public static String Pluralize(int count, string word_without_s, string word_with_s)
        {
            if (count == 1)
                return word_without_s;
            else
                return word_with_s;
        }
        public static void Replace( ref String Str,  String Pattern,  String Replacement,  RegexOptions Options = RegexOptions.None)
        {
            Str = Regex.Replace(Str, Pattern, Replacement, Options);
        }
        public static char Hex_Ascii_To_Char( String Hex)
        {
            return Strings.Chr(int.Parse(Hex, System.Globalization.NumberStyles.HexNumber));
        }
        public static byte[] To_Byte_Array( ref String Input_String)
        {
            // Encoding.ASCII maps each character outside ASCII to "?", so such characters are
            // hashed as "?".
            return Encoding.ASCII.GetBytes(Input_String);
        }
        public static String To_Hex_String( byte[] Byte_Array)
        {
            return To_Hex_String_Builder(Byte_Array).ToString();
        }
        public static StringBuilder To_Hex_String_Builder( byte[] Byte_Array)
        {
            StringBuilder Return = new StringBuilder();
            int tempvar = Byte_Array.Length - 1;
            for (int I = 0; I <= tempvar; I++) {
                String hex = Byte_Array[I].ToString("x");
                // Byte.ToString("x") drops the leading zero, so 10 becomes "a" and is padded to
                // "0a"; every byte yields two lower-case digits.
                if (hex.Length == 1)
                    Return.Append("0");
                Return.Append(hex);
            }
            return Return;
        }
        public static String MD5Sum( ref String Input_String)
        {
            // The 16-byte digest comes back as 32 lower-case hex characters; Input_String is
            // passed by ref but not changed.
            var MD5 = new MD5CryptoServiceProvider();
            byte[] InBytes = To_Byte_Array(ref Input_String);
            return To_Hex_String(MD5.ComputeHash(InBytes));
        }
        public static String MD5Sum( StringBuilder sb)
        {
            var S = sb.ToString();
            return MD5Sum(ref S);
        }

        public static String Trim_Extra_Whitespace(String str)
        {
            String s;

            s = Regex.Replace(str, @"^\s+", "");
            s = Regex.Replace(s, @"\s+$", "");

            return s;
        }

        public static bool Is_Empty_Or_Whitespace(String Text)
        {
            if (Text == null)
                return true;
            return Regex.IsMatch(Text, @"^\s*$");
        }

        private static String Join_List(String sep,  IEnumerable list,  bool Skip_Empty)
        {
            StringBuilder sb = new StringBuilder();
            bool First = true;
            foreach ( Object o in list) {
                // Null and an empty ToString result both count as empty; whitespace does not, so "
                // " is kept even by Join_Non_Empty.
                bool Empty = (o == null || "" == o.ToString());
                if (Empty && Skip_Empty)
                    continue;
                // The separator goes before every kept item except the first, so empty items
                // keep their positions.
                if (!First) sb.Append(sep);
                First = false;
                if (Empty)
                    sb.Append("");
                else
                    sb.Append(o.ToString());
            }
            return sb.ToString();
        }

        /// <summary>
        /// Join(",", "a", null, "b") gives "a,,b", while Join_Non_Empty gives "a,b".
        /// </summary>
        public static String Join( String sep,  params object[] list)
        {
            return Join_List(sep, list, false);
        }

        public static String Join(String sep, IEnumerable list)
        {
            return Join_List(sep, list, false);
        }

        public static String Join_Non_Empty( String sep,  params object[] list)
        {
            return Join_List(sep, list, true);
        }

        public static String Join_Non_Empty(String sep, IEnumerable list)
        {
            return Join_List(sep, list, true);
        }
    }

}
