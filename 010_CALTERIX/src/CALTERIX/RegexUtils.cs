using System;
using System.Text.RegularExpressions;

namespace CALTERIX
{
	/// <summary>Utility routines for dealing with regular expressions</summary>
	public static class RegexUtils
	{
	/// <summary>Returns a dictionary of all capture groups in a match result, keyed by group name
	/// (unnamed groups are keyed by their number). If the match fails, then the values will be empty.</summary>
	///
	/// <example><code>
	/// string text = "abba!b"; Regex re = new Regex("(?&lt;left&gt;[ab]+)!(?&lt;right&gt;[ab]+)");
	/// Match match = re.Match(text); TIDictionary groups = Named_Groups(re, match);
	/// return_val(groups); // yields {"0"=&gt;"abba!b", "left"=&gt;"abba", "right"=&gt;"b"}
	/// </code></example>
	public static TIDictionary<string, string> Named_Groups(Regex re, Match m)
		{
		// Group 0 is always present and is keyed "0"; a later group with a duplicate name
		// overwrites the earlier entry.
		TIDictionary<string, string> ret = new TIDictionary<string, string>();
		for (int i = 0; i < m.Groups.Count; i++)
			ret[re.GroupNameFromNumber(i)] = m.Groups[i].Value;
		return ret;
		}

	/// <summary>Use this to extract named captures directly into a data structure
	/// that is filled from the fields/properties with the same name.</summary>
	/// <remarks>
	/// <para>Notes:</para>
	/// <para>Fields and properties must be declared as public.</para>
	/// <para>This routine works via caching; it looks up the fields and properties in the generic type the first
	/// time it sees the regex; after, it only looks at the regex and the captures. Thus, this routine is fast
	/// to call.</para>
	/// <para>Unnamed groups are skipped</para>
	/// </remarks>
	///
	/// <example><code>
	/// public class Numbers { public int numerator; public double denominator; }
	/// string text = "39 / 4.54"; Regex re = new Regex("(?&lt;numerator&gt;\\d+)\\s*/\\s*(?&lt;denominator&gt;[\\d\\.]+)");
	/// Match match = re.Match(text); Numbers ret = Named_Groups&lt;Numbers&gt;(re, match); return_val(ret);
	/// -- yields { this.numerator=39; this.denominator=4.54 }
	/// </code></example>
	public static T Named_Groups<T>(Regex re, Match m) where T : class
		{
		// T needs a public parameterless constructor; CreateInstance throws otherwise.
		T type_obj = System.Activator.CreateInstance<T>();
		foreach (NamedCapture nc in Named_Groups_Info_Cache.Find_Or_Create(type_obj, re, m))
			{
			// An unmatched group yields an empty string, which ConvertUtils.To must accept for
			// non-string member types.
			object value = m.Groups[nc.Index].Value;
			if (nc.Type != typeof(string)) value = ConvertUtils.To(value, nc.Type);
			ReflectionUtils.Set(type_obj, nc.Field_Name, value);
			}
		return type_obj;
		}

#region { MatchEvaluators }

/// <summary>Creates a MatchEvaluator on a string with tokens likes $1 and $first; this
/// is usually called within the implementation of something else</summary>
///
/// <example><code>
/// Regex re = new Regex("([ab]+)\\+([ab]+)");
/// MatchEvaluator evaluator = RegexUtils.Replace_Tokens_Evaluator("$2 then $1");
/// return_val(re.Replace("foo abba+b bar", evaluator));
/// -- yields 'foo b then abba bar'
/// </code>
/// <para>See also Replace_Via_Tokens</para>
/// </example>
public static MatchEvaluator Replace_Tokens_Evaluator(string template)
	{
	return delegate(Match m){ return m.Result(template); };
	}

/// <summary>Same as Regex.Replace, but uses a standard template, which is substituted as though it
/// were a .NET regex template; occurances of $1 or $groupname are replaced according to what matches.</summary>
///
/// <example><code>
/// string starting_string = "ct foo cat cart catch catamaran cattle moo";
/// string regex = "ca[tr]"; string template = "$$";
/// string new_string = Replace_Via_Tokens(starting_string, regex, template);
/// return_val(new_string);
/// -- yields ct foo $ $t $ch $amaran $tle moo
/// </code>
/// </example>
///
/// <remarks>
/// <para>Under the covers uses a MatchEvaluator; see that for supported tokens.</para>
/// <para>If this utility is used in code with known regular expressions, then the source will be searchable for the regular expressions matched
/// against (rather than the replacement template). Also, code will be much neater and easier to maintain because of having regular expressions and
/// replacement templates together.</para>
/// </remarks>
public static string Replace_Via_Tokens(string input, string regex, string replace_template, RegexOptions options)
	{ return Regex.Replace(input, regex, Replace_Tokens_Evaluator(replace_template), options); }

/// <summary>Overload without options</summary>
public static string Replace_Via_Tokens(string input, string regex, string replace_template)
	{ return Regex.Replace(input, regex, Replace_Tokens_Evaluator(replace_template)); }

/// <summary>Overload taking existing regular expression</summary>
public static string Replace_Via_Tokens(string input, Regex regex, string replace_template)
	{ return regex.Replace(input, Replace_Tokens_Evaluator(replace_template)); }
#endregion { MatchEvaluators }

#region { Regex_Capture_Into_Class_Support }

/// <summary>Utility for capturing into dictionaries and classes</summary>
private static NamedCapturesCache Named_Groups_Info_Cache = new NamedCapturesCache();

private class NamedCapturesCache : TIDictionary<string, NamedCaptures>
	{
	/// <summary>Finds the correct regular expression case information or creates it</summary>
	public NamedCaptures Find_Or_Create<T>(T obj, Regex re, Match m)
		{
		Type obj_type = typeof(T);
		// The key uses the regex's hash code, so two distinct Regex objects with equal patterns
		// get separate entries, and a hash collision could reuse another regex's group list.
		string the_key = re.GetHashCode() + "," + obj_type.ToString();
		// Only the first match per key builds the group list; later calls trust it, so the member
		// type lookup runs once per regex and class pair.
		if (!ContainsKey(the_key))
			{
			Log.Info("Caching info about named capture; capture class={}; regex={}", obj_type, re.GetHashCode());
			NamedCaptures nc = new NamedCaptures();
			for (int i=0; i<m.Groups.Count; i++)
				{
				NamedCapture _nc = new NamedCapture();
				_nc.Field_Name = re.GroupNameFromNumber(i);
				// Purely numeric group names are unnamed groups, including group 0, and are
				// skipped.
				if (!Regex.IsMatch(_nc.Field_Name, "^\\d+$"))
					{
					_nc.Type = ReflectionUtils.Field_Or_Property_Type(obj, _nc.Field_Name);
					// Fails at cache-build time, so a regex naming a group with no matching public
					// member never gets cached.
					if (_nc.Type == null) throw new TIException("must define a field or property in {} named {}", obj.GetType(), _nc.Field_Name);
					_nc.Index = i;
					nc.Add(_nc);
					}
				}
			this[the_key] = nc;
			}
		return this[the_key];
		}
	}

private class NamedCaptures : TIList<NamedCapture>
	{
	}

private class NamedCapture
	{
	public int Index;
	public Type Type;
	public string Field_Name;
	}
#endregion { Regex_Capture_Into_Class_Support }

private static Com.Elbetec.Logger Log = new Com.Elbetec.Logger();
}
}
