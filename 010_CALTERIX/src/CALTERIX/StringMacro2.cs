using System;
using System.Text.RegularExpressions;

namespace CALTERIX
{
/// <summary>Macro replace for things like ";{email}", ";{date}", etc.</summary>
public class StringMacro2
	{
	/// <summary>Token that starts a macro; a doubled token in the template is an escape and is
	/// replaced with a single token when the replacement is completed.</summary>
	///
	/// <example><code>
	/// StringMacro2 sm = new StringMacro2(); sm.Start_Token = "{"; sm.End_Token = "}";
	/// sm.Add_Macro("email", address); sm.Add_File_Date_Macro("date"); // etc
	/// Console.WriteLine(sm.Replace_Macros("Comment-email: {email}", true));
	/// -- writes "Comment-email: " followed by the address
	/// </code>
	/// </example>
	public string Start_Token = "{";
	public string End_Token = "}";

	private TIList<Macro> Macros = new TIList<Macro>();

	public abstract class Macro
		{
		public string Macro_Token;

		public Macro()
			{}

		public Macro(string macro_token)
			{ Macro_Token = macro_token; }

		public abstract string Replace();
		}

	public class StaticMacro : Macro
		{
		private string Replacement;

		public StaticMacro(string macro_token, string replacement)
			{
			Macro_Token = macro_token;
			Replacement = replacement;
			}

		public override string Replace()
			{ return Replacement; }
		}

	private class FileDateMacro : Macro
		{
		public FileDateMacro(string macro_token) : base(macro_token)
			{}

		public override string Replace()
			{ return DateTime.Now.ToString("yyyy-MM-dd"); }
		}

	private class FileTimeMacro : Macro
		{
		public FileTimeMacro(string macro_token) : base(macro_token)
			{}

		public override string Replace()
			{ return DateTime.Now.ToString("HH.mm.ss"); }
		}

	public StringMacro2()
		{}

	/// <summary>Adds a macro object</summary>
	///
	/// <example><code>
	/// StringMacro2.Macro macro = new StringMacro2.StaticMacro("name", "value");
	/// StringMacro2 sm = new StringMacro2();
	/// sm.Add_Macro(macro);
	/// </code></example>
	public void Add_Macro(Macro macro)
		{ Macros.Add(macro); }

	/// <summary>Creates a macro with a static replacement value</summary>
	///
	/// <example><code>
	/// StringMacro2 sm = new StringMacro2(); sm.Start_Token = "{"; sm.End_Token = "}";
	/// sm.Add_Macro("greeting", "How are you?"); string template = "{greeting}";
	/// Console.WriteLine(sm.Replace_Macros(template, true));
	/// // Successful output: How are you?
	/// </code></example>
	public void Add_Macro(string macro, object replace)
		{ Macros.Add(new StaticMacro(macro, (replace == null) ? "---" : replace.ToString()) ); }

	/// <summary>Create an expandable macro that represents the current file date</summary>
	///
	/// <example><code>
	/// StringMacro2 sm = new StringMacro2();
	/// sm.Start_Token = "{"; sm.End_Token = "}";
	/// sm.Add_File_Date_Macro("date");
	///
	/// Console.WriteLine(sm.Replace_Macros("My hourly pay on {date} was one Thin Mint\nMy pay on {date} was still one Thin Mint", true));
	///
	/// -- Successful output:
	/// My hourly pay on &lt;current date&gt; was one Thin Mint
	/// My pay on &lt;current date&gt; was still one Thin Mint
	/// </code></example>
	public void Add_File_Date_Macro(string macro)
		{ Macros.Add(new FileDateMacro(macro)); }

	/// <summary>Create an expandable macro that represents the current time of day</summary>
	public void Add_File_Time_Macro(string macro)
		{ Macros.Add(new FileTimeMacro(macro)); }

	/// <summary>Returns the string with the macros expanded.</summary>
	///
	/// <remarks>If 'pass_unknown' is true, then attempts to reference unknown tokens will
	/// be left untouched and the tokens will remain; otherwise an exception is thrown.</remarks>
	public string Replace_Macros(string template, bool pass_unknown)
		{
		string start_token_hidden = "__START_TOKEN__";
		string end_token_hidden = "__END_TOKEN__";
		string new_template;

		// Doubled tokens are swapped for placeholders first so that "{{" is not taken as the start
		// of a macro.
		new_template = Hide_Start_Escape(template, Start_Token, start_token_hidden); new_template = Hide_Start_Escape(new_template, End_Token, end_token_hidden);
		foreach(Macro m in Macros)
			new_template = Regex.Replace(new_template, @"\" + Start_Token + m.Macro_Token + @"\" + End_Token, m.Replace());

		if (!pass_unknown)
			{
			StringList SL = new StringList();
			// Runs after the escapes are hidden, so a doubled token is not reported as unknown.
			foreach(Match m in Regex.Matches(new_template, @"\" + Start_Token + @".+?\" + End_Token))
				SL.Add(m.Value);
			if (SL.Count > 0) throw new TIException("unknown tokens in template: {}", SL.Join(", "));
			}

		// Placeholders are restored last; a template that already contains "__START_TOKEN__" or
		// "__END_TOKEN__" will also be turned into tokens.
		new_template = Regex.Replace(new_template, start_token_hidden, Start_Token); new_template = Regex.Replace(new_template, end_token_hidden, End_Token);

		return new_template;
		}

	private string Hide_Start_Escape(string template, string token, string escape)
		{ return Regex.Replace(template, @"\" + token + @"\" + token, escape); }
	}
}
