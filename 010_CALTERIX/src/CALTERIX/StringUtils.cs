using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Com.Elbetec;

namespace CALTERIX
{
/// <summary>Utility functions for dealing with strings</summary>
public class StringUtils
	{
	/// <summary>Formats strings like string.Format, but '{}' placeholders need no index; they are numbered in order of
	/// appearance, so "{} {:X2}" becomes "{0} {1:X2}". Literal "\n" and "\t" sequences become a newline and a tab.</summary>
	///
	/// <example><code>
	/// Format("{} is {:X2}", "value", 255) == "value is FF";
	/// </code></example>
	///
	/// <para>This gets used internally, as does the more general Format. These versions differ only in that
	/// Format lets you specify an object to use as IFormatProvider.</para>
	///
	/// <remarks>Without arguments the format string is returned unchanged (or "" if it is null or empty).</remarks>
	public static string Format(string format_string, params object[] args)
		{
		// With no arguments braces pass through untouched, so "{}" stays literal and "\n"
		// sequences are not expanded.
		if (args == null || args.Length == 0) return string.IsNullOrEmpty(format_string) ? "" : format_string;
		else return string.IsNullOrEmpty(format_string) ? "" : string.Format(Gen_Format(format_string), args);
		}

	/// <summary>Use _this_ Format if you want to take an ArrayList, rather than a set of parameters.</summary>
	public static string Format(string format_string, ArrayList args)
		{
		return (args == null) ? (string.IsNullOrEmpty(format_string) ? "" : format_string) : Format(format_string, args.ToArray());
		}

	/// <summary>Equivalent to the <a href="Format">Format</a> method, except that it forces Invariant culture</summary>
	public static string Format_Std(string format_string, params object[] args)
		{ return Format(CultureInfo.InvariantCulture, format_string, args); }

	/// <summary>Use _this_ Format_Std if you want to take an ArrayList, rather than a set of parameters.</summary>
	public static string Format_Std(string format_string, ArrayList args)
		{ return Format(CultureInfo.InvariantCulture, format_string, args.ToArray()); }

	/// <summary>Format a string (as described at <a ref="Format">Format</a>) with a format provider; the IFormatProvider can be something
	/// like string_format.CultureInfo.InvariantCulture..</summary>
	public static string Format(IFormatProvider Provider, string format_string, params object[] Args)
		{
		// Args must not be null; with zero args the string is returned without placeholder or
		// escape expansion.
		return (Args.Length == 0) ? format_string : string.Format(Provider, Gen_Format(format_string), Args);
		}

	/// <summary>Convenience function; equivalent to sb.Append(Format)</summary>
	public static void Append(StringBuilder sb, string format_string, params object[] Args)
		{ sb.Append(Format(format_string, Args)); }

	/// <summary>Generates a random string of num_chars characters without word breaks</summary>
	public static string Gen_Random(int num_chars)
		{ return Gen_Random(num_chars, 0); }

	/// <summary>Generates a random string with a word size of the specified number of charactes</summary>
	public static string Gen_Random(int num_chars, int word_size)
		{
		StringBuilder sb = new StringBuilder(num_chars);
		int x;
		int num = 0;

		// Spaces count toward num_chars, so with word_size 3 and num_chars 8 the result looks like
		// "abc abcd" trimmed to 8.
		while (sb.Length < num_chars)
			if (num >= word_size && word_size > 0) { sb.Append(" "); num = 0; } else
				{
				// Next's upper bound is exclusive, so 'z' (122) is never produced; codes between
				// the digit and letter ranges are drawn and discarded without advancing the
				// length.
				x = Gen_Random_random.Next(48, 122);
				num++;
				if ((x >= 48 & x <= 57) | (x >= 65 & x <= 90) | (x >= 97 & x <= 122))
					sb.Append((char) x);
				}

		return sb.ToString();
		}

	/// <summary>Multiplies a string num_times number of times; if base_string is 'asdf' and num_times is 3, then result is 'asdfasdfasdf'.</summary>
	public static string Multiply(string base_string, int num_times)
		{
		StringBuilder sb = new StringBuilder();
		for (int i=1; i<=num_times; i++) sb.Append(base_string);
		return sb.ToString();
		}

	/// <summary>Indents a String (prepends the indent text to every line)</summary>
	public static string Indent(object orig_text, string indent_text)
		{ return Regex.Replace(orig_text.ToString(), "^", indent_text, RegexOptions.Multiline); }

	/// <summary>Returns a user-friendly message, given a count and a base word (such as result in "1 packet" and "2 packets")</summary>
	public static string Pluralize(double Count, string What)
		{ return Pluralize(Count, What, false); }

	/// <summary>Returns a user-friendly message, given a count and a base word (such as result in "1 packet" and "2 packets") with the option of prepending the count</summary>
	public static string Pluralize(double count, string what, bool prepend_count)
		{
		string ret = null;
		if (prepend_count) ret = count.ToString() + " " + what; else ret = what;
		// A count of zero or above one takes "s", so 0.5 gives "packet" and 0 gives "packets".
		if (count == 0 | count > 1) ret += "s";
		return ret;
	}

	/// <summary>Pluralizes one of two words depending on count</summary>
	/// <example><code>Pluralize(1, "dog", "dogs") == "dog"; Pluralize(3, "dog", "dogs") == "dogs";
	/// </code></example>
	public static string Pluralize(int count, string word_without_s, string word_with_s)
		{ return (count == 1) ? word_without_s : word_with_s; }

	/// <summary>Replaces all matches of the regular expression 'pattern' in 'str' with 'replacement'</summary>
	public static void Replace(ref string str, string pattern, string replacement)
		{ Replace(ref str, pattern, replacement, RegexOptions.None); }

	/// <summary>Overloaded version of Replace to accept regular expression options</summary>
	public static void Replace(ref string str, string pattern, string replacement, RegexOptions options)
		{
		str = Regex.Replace(str, pattern, replacement, options);
		}

	///	<summary>Converts a hexadecimal ascii character to the corresponding value</summary>
	///
	/// <example><code>
	/// return_val(Hex_Ascii_To_Char("3D"));
	/// -- = '=' (61)
	/// </code></example>
	public static char Hex_Ascii_To_Char(string hex_string)
		{ return (char) int.Parse(hex_string, NumberStyles.HexNumber); }

	/// <summary>Converts an input string into an array of bytes (using standard ASCII encoding)</summary>
	///
	/// <example><code>
	/// return_val(To_Byte_Array("abc"));
	/// -- = [97, 98, 99]
	/// </code></example>
	public static byte[] To_Byte_Array(string Input_String)
		{
		byte[] Byte_Array;
		Byte_Array = Encoding.ASCII.GetBytes(Input_String);
		return Byte_Array;
		}

	/// <summary>General purpose byte array to string function</summary>
	///
	/// <example><code>
	/// return_val(From_Byte_Array(To_Byte_Array("barf"))); # = '0x62617266'
	/// return_val(From_Byte_Array(To_Byte_Array("abc"), "")); # = '616263'
	/// return_val(From_Byte_Array(To_Byte_Array("abc"), "__")); # = '__616263'
	/// </code>
	/// <para>See also Zeros_Hex_String</para>
	/// </example>
	public static string From_Byte_Array(byte[] the_bytes, string prefix = "0x")
		{
		string ret = prefix;
		if (the_bytes != null)
			for (int i=0; i<the_bytes.Length; i++) ret += Format("{:X2}", the_bytes[i]);
		return ret;
		}

	/// <summary>Handy for creating placeholders</summary>
	///
	/// <example><code>return_val(Zeros_Hex_String(4)) # = '0x00000000'</code></example>
	public static string Zeros_Hex_String(int num_bytes, string prefix = "0x")
		{
		string ret = prefix;
		byte[] the_bytes = new byte[num_bytes];
		for (int i=0; i<the_bytes.Length; i++)
			{ the_bytes[i] = 0; ret += Format("{:X2}", the_bytes[i]); }
		return ret;
		}

	/// <summary>Returns an MD5 checksum, in hex form, evaluated on the input string</summary>
	public static string MD5Sum(string input_string)
		{
		MD5CryptoServiceProvider md5Hasher = new MD5CryptoServiceProvider();
		byte[] data = To_Byte_Array(input_string);
		return BitUtils.Format_Hex(md5Hasher.ComputeHash(data));
		}

	/// <summary>Returns an MD5 checksum, in hex form, evaluated on the passed file input</summary>
	public static string MD5Sum_From_File(string filename)
		{
		using (FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read))
			return BitUtils.Format_Hex(new MD5CryptoServiceProvider().ComputeHash(fs));
		}

	/// <summary>Returns an MD5 checksum, in hex form, evaluated on the passed StringBuilder's input</summary>
	public static string MD5Sum(StringBuilder sb)
		{ return MD5Sum(sb.ToString()); }

	/// <summary>Return's a string with whitespace at either end removed; whitespace inside the
	/// string is left as it is.</summary>
	///
	/// <example><code>
	/// return_val(Trim_Extra_Whitespace(" \t foo bar \t \n")) # = 'foo bar'
	/// </code></example>
	public static string Trim_Extra_Whitespace(string str)
		{ return Regex.Replace(Regex.Replace(str, @"^\s+", ""), @"\s+$", ""); }

	/// <summary>Checks if a string either null or consists of nothing but whitespace</summary>
	///
	/// <example><code>
	/// return_val(Is_Empty_Or_Whitespace(null)) # = true
	/// return_val(Is_Empty_Or_Whitespace("")) # = true
	/// return_val(Is_Empty_Or_Whitespace("   ")) # = true
	/// return_val(Is_Empty_Or_Whitespace("  Foo  ")) # = false
	/// </code></example>
	public static bool Is_Empty_Or_Whitespace(string Text)
		{ return (Text == null) ? true : Regex.IsMatch(Text, "^\\s*$"); }

	/// <summary>Joins list items with 'sep' in between</summary>
	///
	/// <remarks>This handles all kinds of data and does conversion on the fly with ToString to strings</remarks>
	///
	/// <example><code>
	/// return_val(Join(", ", "foo", "bar", 2, 4)) # = 'foo, bar, 2, 4'
	/// </code></example>
	public static string Join(string sep, params object[] list)
		{ return Join_List(sep, list, false); }

	/// <summary>Joins an enumerable (a list or an array, or ArrayList) with 'sep' in between; this is fast and can sometimes
	/// avoid allocating memory for an array of objects as required by join(string,params object[])</summary>
	public static string Join(string sep, IEnumerable list)
		{ return Join_List(sep, list, false); }

	/// <summary>Joins list items with 'sep' in between; ignores blank elements</summary>
	///
	/// <remarks>This handles all kinds of data and does conversion on the fly with ToString to strings</remarks>
	///
	/// <example><code>
	/// return_val(Join_Non_Empty(", ", "foo", "bar", "", "blech")); # = 'foo, bar, blech'
	/// </code></example>
	public static string Join_Non_Empty(string sep, params object[] list)
		{ return Join_List(sep, list, true); }

	/// <summary>Joins an enumerable (a list or an array, or ArrayList) with 'sep' in between; this is fast and can sometimes
	/// avoid allocating memory for an array of objects as required by join_non_empty(string,params object[])</summary>
	public static string Join_Non_Empty(string sep, IEnumerable list)
		{ return Join_List(sep, list, true); }

	/// <summary>Joins the elements in an IList such as array or ArrayList</summary>
	///
	/// <example><code>
	/// IList abc = new ArrayList(3); abc.Add("a"); abc.Add("b"); abc.Add("c");
	/// Console.WriteLine(Join(" + ", " - ", abc));
	/// Console.WriteLine(Join(" + ", " = ", abc));
	///
	/// Successful output:
	/// a + b - c
	/// a + b = c
	/// </code></example>
	public static string Join(string standard_sep, string sep_for_last_string, IList list)
		{
		if (list.Count == 0) return "";
		if (list.Count == 1) return list[0].ToString();
		// Separators go between the first Count-1 items only; for ["a","b","c"] with " + " and "
		// and " this gives "a + b and c".
		TIStringBuilder sb = new TIStringBuilder();
		for (int i=0; i<=list.Count-2; i++)
			{
			if (i != 0) sb.Append(standard_sep);
			sb.Append(list[i].ToString());
			}
		sb.Append(sep_for_last_string);
		sb.Append(list[list.Count - 1].ToString());
		return sb.ToString();
		}

	/// <summary>Joins a list with a comma and an "and" for the last element;</summary>
	///
	/// <example><code>
	/// IList abc = new ArrayList(3); abc.Add("a"); abc.Add("b"); abc.Add("c");
	/// Console.WriteLine(Join_Comma_And(abc));
	///
	/// Successful output:
	/// a, b and c
	/// </code></example>
	public static string Join_Comma_And(IList list)
		{ return Join(", ", " and ", list); }

	/// <summary>Reverses a string (or more specifically, reverses the lines in a string)</summary>
	///
	/// <example><code>
	/// return_val(Reverse("foo\r\nbar")); // yields "bar\r\nfoo"
	/// </code></example>
	public static string Reverse(string text)
		{
		// Only CRLF splits lines; text with bare "\n" is returned as a single line.
		object[] lines = Regex.Split(text, "\\r\\n");
		StringList sl = new StringList(lines);
		sl.Reverse();
		return sl.Join(Environment.NewLine);
		}

	/// <summary>Converts an underscore or space separated thing into a mixed case thing</summary>
	///
	/// <example><code>
	/// return_val(Mixed_Case("yes_no")); # = Yes_No
	/// return_val(Mixed_Case("foo bar")); # = 'Foo Bar'
	/// </code></example>
	public static string Mixed_Case(string text)
		{ return Regex.Replace(text, "(^|_| )([a-z])", delegate(Match m){ return m.Result("$1$2").ToUpper(); }); }

	/// <summary>Returns a string with the given text represented literally and escaped in C# format</summary>
	///
	/// <example><code>
	/// return_val(CSharp_Literal_String("foo bar2 \n Blech.")) # = "foo bar2 \n Blech." (quoted and escaped)
	/// </code></example>
	public static string CSharp_Literal_String(string text)
		{
		using (StringWriter oWriter = new StringWriter())
			{
			using (Microsoft.CSharp.CSharpCodeProvider provider = new Microsoft.CSharp.CSharpCodeProvider())
				{
				provider.GenerateCodeFromExpression(new System.CodeDom.CodePrimitiveExpression(text),
					oWriter, null);
				return oWriter.ToString();
				}
			}
		}

	/// <summary>Returns the number of digits after the decimal point, using the decimal separator
	/// of the current culture. Returns '0' if it is a whole number.</summary>
	///
	/// <example><code>
	/// return_val(Num_Decimal_Places(3.14159265)) # = 8
	/// </code></example>
	public static int Num_Decimal_Places(double value)
		{
		int ret = 0;
		string str = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
		char[] chars = new char[str.Length];
		for (int i=0; i<chars.Length; i++) chars[i] = str[i];
		// double.ToString may use exponent notation, e.g. 1E-05, which then yields no decimal
		// part.
		string[] parts = value.ToString().Split(chars);
		if (parts.Length > 1)
			{
			ret = parts[1].Length;
			}
		return ret;
		}

	// =======================================================================

	#region { Format_Helpers }

	/// <summary>Helper for Format_String, not intended to be seen by human eyes</summary>
	[ThreadStatic] private static int Next_Format_Index;
	private static string Add_Format_Index(Match m)
		{ try { return "{" + Next_Format_Index.ToString() + m.Groups[1].ToString() + "}"; } finally { Next_Format_Index++; } }

	#endregion { Format_Helpers }

	/// <summary>Joins list items with 'sep' in between; optionally ignores blank elements</summary>
	///
	/// <remarks>This handles all kinds of data and does conversion on the fly with ToString to strings</remarks>
	private static string Join_List(string sep, IEnumerable list, bool skip_empty)
		{
		StringBuilder sb = new StringBuilder();
		bool first = true;
		foreach (object o in list)
			{
			// Null and empty elements are treated alike; when kept they still receive a separator.
			bool is_empty = (o == null || o.ToString() == "");
			if (is_empty && skip_empty) continue;
			if (!first) sb.Append(sep);
			first = false;
			if (is_empty) sb.Append(""); else sb.Append(o.ToString());
			}
		return sb.ToString();
		}

	/// <summary>returns a string that is .NET format specifier ready.</summary>
	///
	/// This gets used internally to support a more expressive format specifier built
	/// on top of .NET's.
	private static string Gen_Format(string format_string)
		{
		// An escaped "\\n" is left as is because of the lookbehind.
		format_string = Regex.Replace(format_string, @"(?<!\\)\\n", Environment.NewLine);
		format_string = Regex.Replace(format_string, @"(?<!\\)\\t", "\t");
		// Reset per call, so numbering restarts at 0; nested calls on the same thread from an
		// evaluator would disturb it.
		Next_Format_Index = 0;
		// Matches "{}", "{,5}", "{:X2}" and "{,-4:F1}", rewriting each as {N...} in order of
		// appearance.
		format_string = Regex.Replace(format_string, @"\{((,-?\d+)?(:[^\}]+)?)\}", new MatchEvaluator(Add_Format_Index));
		return format_string;
		}

	// =======================================================================

	#region { Gen_Random }

	/// <summary>Seeded RNG for Gen_Random</summary>
	private static AutoSeedRandom Gen_Random_random = new AutoSeedRandom();
	#endregion { Gen_Random }
	}
}
