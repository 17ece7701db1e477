using System;
using System.Text;
using System.Text.RegularExpressions;

namespace CALTERIX
{
/// <summary>Class that allows a text block to be word wrapped in lines at a certain width,
/// force indenting of the block (or not), and other neat stuff.</summary>
///
/// <remarks>Created so that I could force the output of the DataPackScript_Redefine script to neatly wrap lines.</remarks>
public class TextBlockFormatter
	{
	/// <summary>A set of characters that are acceptable delimiters for splitting words in a block (normal break characters are a subset of this list). You could put regular expression characters in here to split around expressions, and keep the expressions too.</summary>
	///
	/// <remarks>If you don't escape anything, then the expression is unstable, and when applied to a block may freeze.</remarks>
	public string Split_Expr = " \\t/\\-\\,\\.";

	/// <summary>Maximum line length for output</summary>
	///
	/// <remarks>If a word exceeds this size, the output will contain more characters than the maximum line length for that output line.</remarks>
	public int Max_Line_Length = 72;

	/// <summary>Whether or not to word wrap at the maximum line length</summary>
	public bool Word_Wrap = true;

	/// <summary>How much indentation to add (this can be magicly stuffed to make it do cool things)</summary>
	public string Indent = "";

	/// <summary>How to use Indent</summary>
	public TextBlockIndentModes Indent_Mode = TextBlockIndentModes.OriginalLinesOnly;

	/// <summary>What to use as a newline (usually this will be "\r\n")</summary>
	public string Newline = System.Environment.NewLine;

	/// <summary>Forces all blank lines to be indented the way that they should be indented when indenting the next line; the same effect can be had by indenting an empty string</summary>
	public bool Indent_Empty = false;

	public TextBlockFormatter()
		{}

	/// <summary>Formats a string and word wraps it to the columns specified by the object.</summary>
	public string Format(string input_string)
		{
		int num_lines = 0;
		StringBuilder ret_string_builder = new StringBuilder();
		// Blank lines are turned into a marker first, since the word loop would otherwise join
		// them away.
		input_string = System.Text.RegularExpressions.Regex.Replace(input_string, "(\\n\\r?)(\\n\\r?)", this.Newline+"__FORMAT_BLANK__"+this.Newline);
		input_string = System.Text.RegularExpressions.Regex.Replace(input_string, "^(\\n\\r?)", "__FORMAT_BLANK__" + this.Newline);
		input_string = System.Text.RegularExpressions.Regex.Replace(input_string, "(\\n\\r?)$", this.Newline + "__FORMAT_BLANK__");
		int real_max_line_length;
		// When the indent fills the whole width, or wrapping is off, lines are never broken.
		if ((real_max_line_length = Max_Line_Length - Indent.Length) <= 0 || !Word_Wrap) real_max_line_length = int.MaxValue;

		string space_indent = StringUtils.Multiply(" ", Indent.Length);
		// Each match is leading delimiters followed by one word; with the default set "a-b c"
		// splits as "a", "-b", " c".
		Regex re = new Regex("^([" + Split_Expr + @"]*)([^" + Split_Expr + "]+)");
		foreach (string orig_line in System.Text.RegularExpressions.Regex.Split(input_string, "\n"))
			{
			string line = System.Text.RegularExpressions.Regex.Replace(orig_line, "\\r", "");
			bool line_was_split = false;

			if (line != "__FORMAT_BLANK__")
				{
				string cur_line = "";

				Match m;
				while ((m = re.Match(line)).Success)
					{
					line = m.Result("$'");
					string proposed_cur_line = cur_line + m.Result("$&");
					// The check is >=, so a line is broken before it reaches Max_Line_Length minus
					// the indent length.
					if (proposed_cur_line.Length >= real_max_line_length)
						{
						string leftover = m.Result("$+");
						num_lines++;
						// Trailing delimiters of the breaking match stay on the emitted line; the
						// word carries over to the next one.
						cur_line = Gen_Indent(space_indent, num_lines, line_was_split) + cur_line + m.Result("$1");
						if (num_lines > 1) ret_string_builder.Append(Newline);
						ret_string_builder.Append(cur_line);
						cur_line = leftover;
						line_was_split = true;
						}
					else cur_line = proposed_cur_line;
					}
				// num_lines is incremented after the test, so the first output line gets no
				// leading newline.
				if (num_lines++ > 0) ret_string_builder.Append(this.Newline);
				SBMultiAppend(ret_string_builder, Gen_Indent(space_indent, num_lines, line_was_split), cur_line, line);
				}
			else
				{
				ret_string_builder.Append(this.Newline);
				if (this.Indent_Empty)
					if (Indent_Mode == TextBlockIndentModes.OriginalLinesOnly || Indent_Mode == TextBlockIndentModes.AllLines)
						ret_string_builder.Append(this.Indent);
				}
			}

		// Trailing spaces and tabs before each newline are stripped from the finished text.
		return Regex.Replace(ret_string_builder.ToString(), "[ \\t]+(\\n\\r?)", this.Newline);
		}

	/// <summary>Generic indent routine, takes the number of lines so they can be indented correctly,
	/// and whether it should use the original indentation (space portion) or the Indent text</summary>
	private string Gen_Indent(string space_indent, int num_lines, bool line_was_split)
		{
		switch (Indent_Mode)
			{
			case TextBlockIndentModes.None: return "";
			// Only the first output line gets Indent; every later line gets spaces of the same
			// width.
			case TextBlockIndentModes.FirstLineOnly: return (num_lines == 1) ? Indent : space_indent;
			// Continuation lines from wrapping get spaces; each source line starts with Indent.
			case TextBlockIndentModes.OriginalLinesOnly: return (line_was_split) ? space_indent : this.Indent;
			case TextBlockIndentModes.AllLines: return this.Indent;
			default: throw new System.ApplicationException("invalid Indent_Mode '" + Indent_Mode + "'");
			}
		}

	/// <summary>Generic append of things to a stringbuilder (this can be moved elsewhere)</summary>
	private static void SBMultiAppend(StringBuilder sb, params string[] Strings)
		{ foreach (string str in Strings) sb.Append(str); }
	}
}
