/*
 * Collects several unrelated helpers: a text report of loaded assemblies, an XML dump of a type's
 * members read through reflection, a DataTable with shortcut column and row adders, a named system
 * mutex wrapper, a query parser that turns a search string into one regex, a stopwatch that
 * subtracts paused time, and an @name@ template filler. The classes don't call one another; the
 * only state shared across instances is SimpleMutex's static table of mutexes by name.
 * SimpleTextSearcher builds its regex once, when Query is set, using whatever Query_Options hold
 * at that moment.
 */
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Reflection;
using Microsoft.VisualBasic;

namespace Com.Elbetec;

public class ReflectionUtilsOld {

   /// <summary>
   /// Builds one block per assembly in the current AppDomain: name, version, informational version,
   /// code base and public key token, each line ending in Environment.NewLine.
   /// </summary>
   public static string Loaded_Assemblies_Info()
   {
      string Loaded_Assemblies = "";
      var NL = Environment.NewLine;
      // Keying by FullName means two loaded assemblies with the same full name give one entry, the
      // one enumerated last.
      var Assemblies_Table = new System.Collections.Hashtable();
      foreach (Assembly Assembly in AppDomain.CurrentDomain.GetAssemblies()) {
         Assemblies_Table[Assembly.FullName] = Assembly; }
      string[] Loaded_Assemblies_Keys = new string[Assemblies_Table.Keys.Count];
      Assemblies_Table.Keys.CopyTo(Loaded_Assemblies_Keys, 0);
      // FullName starts with the simple name, so sorting the full names orders the report by name,
      // then by version and the rest of the identity.
      Array.Sort(Loaded_Assemblies_Keys);
      string[] loopTo = Loaded_Assemblies_Keys;
      for (int Loaded_Assembly_Num = 0; Loaded_Assembly_Num < loopTo.Length; Loaded_Assembly_Num++) {
         string Loaded_Assembly_Key = loopTo[Loaded_Assembly_Num];
         var Loaded_Assembly = (Assembly)Assemblies_Table[Loaded_Assembly_Key];
         AssemblyName Assembly_Name = Loaded_Assembly.GetName();
         Loaded_Assemblies = Loaded_Assemblies + Assembly_Name.Name + NL;
         Loaded_Assemblies = Loaded_Assemblies + "   Version: " + Assembly_Name.Version.ToString() + NL;
         object[] Version_Attributes = Loaded_Assembly.GetCustomAttributes(typeof(AssemblyInformationalVersionAttribute), false);
         Loaded_Assemblies += "   Info Version: ";
         if (Version_Attributes.Length >= 1) {
            Loaded_Assemblies = Loaded_Assemblies + Gen_Field(((AssemblyInformationalVersionAttribute)Version_Attributes[0]).InformationalVersion) + NL;
         } else {
            Loaded_Assemblies = Loaded_Assemblies + Gen_Field("") + NL;
         }

         Loaded_Assemblies = Loaded_Assemblies + "   Location: " + Gen_Field(Assembly_Name.CodeBase) + NL;
         Loaded_Assemblies = Loaded_Assemblies + "   Public Key Token: " + Gen_Key(Assembly_Name.GetPublicKeyToken()) + NL;
         Assembly_Name = null;
      }

      return Loaded_Assemblies;
   }

   /// <summary>
   /// Turns null into "&lt;null&gt;" and an empty ToString() result into "&lt;empty&gt;", so a
   /// missing value still shows up visibly in the report.
   /// </summary>
   private static string Gen_Field(object Obj)
   {
      string result;
      if (Obj is null) {
         result = "<null>";
      } else {
         result = Obj.ToString();
         if ((result ?? "") == "") {
            result = "<empty>";
         }
      }

      return result;
   }

   private static string Gen_Key(byte[] Key)
   {
      if (Key is null)
         return "<null>";
      // A null token prints "<null>"; otherwise the bytes go through StrongNamePublicKeyBlob,
      // whose ToString() gives the text form.
      return new System.Security.Permissions.StrongNamePublicKeyBlob(Key).ToString();
   }
}

public class TypeDebugger
{
   /// <summary>
   /// The three public fields are flag filters, read by Generate and Add_Member; set them after
   /// construction and before Generate. Defaults are all member kinds, static and instance, public
   /// only.
   /// </summary>
   public MemberTypes MemberTypes;

   public ObjectTypes ObjectTypes;

   public VisibilityTypes VisibilityTypes;

   private object Obj;
   private System.Type Type;
   private StringBuilder String_Builder;
   private System.Xml.XmlTextWriter XML_Writer;
   private Regex Member_Type_Splitter;

   public TypeDebugger(object Obj)
   {
      MemberTypes = MemberTypes.All;
      ObjectTypes = ObjectTypes.Both;
      VisibilityTypes = VisibilityTypes.Public;
      this.Obj = Obj;
      Type = Obj.GetType();
   }

   /// <summary>
   /// With only a Type there is no object, so instance field and property reads run against a null
   /// target and their value comes out as the error text.
   /// </summary>
   public TypeDebugger(System.Type Type)
   {
      MemberTypes = MemberTypes.All;
      ObjectTypes = ObjectTypes.Both;
      VisibilityTypes = VisibilityTypes.Public;
      this.Type = Type;
   }

   /// <summary>
   /// Each call writes a fresh XML document into a new StringBuilder: meta_data, then constructors,
   /// properties, fields, methods and events, each holding a static and an instance section.
   /// </summary>
   public void Generate()
   {
      String_Builder = new StringBuilder();
      XML_Writer = new System.Xml.XmlTextWriter(new StringWriter(String_Builder));
      // Reflection returns nothing unless Public or NonPublic is also set, so a VisibilityTypes
      // without either flag gives empty sections.
      BindingFlags Static_Flags = BindingFlags.Static;
      BindingFlags Instance_Flags = BindingFlags.Instance;
      if (Has_Flag((int)VisibilityTypes, (int)VisibilityTypes.Nonpublic)) {
         Static_Flags |= BindingFlags.NonPublic;
         Instance_Flags |= BindingFlags.NonPublic;
      }
      if (Has_Flag((int)VisibilityTypes, (int)VisibilityTypes.Public)) {
         Static_Flags |= BindingFlags.Public;
         Instance_Flags |= BindingFlags.Public;
      }
      System.Xml.XmlTextWriter DD = XML_Writer;
      DD.Formatting = System.Xml.Formatting.Indented;
      DD.Indentation = 4;
      DD.WriteStartDocument(true);
      DD.WriteStartElement("type_debug");
      DD.WriteStartElement("meta_data");
      DD.WriteElementString("date", DateTime.Now.ToString());
      DD.WriteElementString("fullname", Type.FullName);
      DD.WriteElementString("namespace", Type.Namespace);
      DD.WriteElementString("name", Type.Name);
      DD.WriteElementString("module", Type.Module.ToString());
      DD.WriteElementString("assembly", Type.Assembly.ToString());
      DD.WriteElementString("member_type", Type.MemberType.ToString());
      // System.Object and interfaces have no base type; the null-conditional keeps them from
      // throwing.
      DD.WriteElementString("base_type", Type.BaseType?.FullName);
      DD.WriteEndElement();
      DD.WriteStartElement("constructors");
      Add_Member(MemberTypes.Constructor, Type.GetConstructors(Static_Flags), ObjectTypes.Static);
      Add_Member(MemberTypes.Constructor, Type.GetConstructors(Instance_Flags), ObjectTypes.Instance);
      DD.WriteEndElement();
      DD.WriteStartElement("properties");
      Add_Member(MemberTypes.Property, Type.GetProperties(Static_Flags), ObjectTypes.Static);
      Add_Member(MemberTypes.Property, Type.GetProperties(Instance_Flags), ObjectTypes.Instance);
      DD.WriteEndElement();
      DD.WriteStartElement("fields");
      Add_Member(MemberTypes.Field, Type.GetFields(Static_Flags), ObjectTypes.Static);
      Add_Member(MemberTypes.Field, Type.GetFields(Instance_Flags), ObjectTypes.Instance);
      DD.WriteEndElement();
      DD.WriteStartElement("methods");
      Add_Member(MemberTypes.Method, Type.GetMethods(Static_Flags), ObjectTypes.Static);
      Add_Member(MemberTypes.Method, Type.GetMethods(Instance_Flags), ObjectTypes.Instance);
      DD.WriteEndElement();
      DD.WriteStartElement("events");
      Add_Member(MemberTypes.Event, Type.GetEvents(Static_Flags), ObjectTypes.Static);
      Add_Member(MemberTypes.Event, Type.GetEvents(Instance_Flags), ObjectTypes.Instance);
      DD.WriteEndElement();
      DD.WriteEndElement();
      DD.Close();
   }

   /// <summary>
   /// Only valid after Generate, which creates the builder; before that String_Builder is null.
   /// </summary>
   public string ToXMLString => String_Builder.ToString();

   /// <summary>
   /// Writes one static or instance element holding a member element per entry, or writes nothing
   /// at all when the kind or object type is filtered out.
   /// </summary>
   private void Add_Member(MemberTypes Member_Type, MemberInfo[] Member_List, ObjectTypes Object_Type)
   {
      if (Member_Type_Splitter is null)
         Member_Type_Splitter = new Regex(@"\s+");
      if ((MemberTypes & Member_Type) != Member_Type | (ObjectTypes & Object_Type) != Object_Type)
         return;
      string Object_Type_Str = Interaction.IIf(Object_Type == ObjectTypes.Instance, "instance", "static")
         .ToString();
      System.Xml.XmlTextWriter DD = XML_Writer;
      DD.WriteStartElement(Object_Type_Str);
      foreach (var Member in Member_List)
      {
         DD.WriteStartElement("member");
         Match N;
         // Member.ToString() is split at the first whitespace run: the text before it is the type
         // and the text after it the name, so "Void Add(Int32, Int32)" gives type "Void" and name
         // "Add(Int32, Int32)". A member string without whitespace throws.
         N = Member_Type_Splitter.Match(Member.ToString());
         if (!N.Success)
            throw new ApplicationException("could not parse member type in " + Member.ToString());
         DD.WriteElementString("name", N.Result("$'"));
         DD.WriteElementString("type", N.Result("$`"));
         // Only fields and properties get a value element; GetField and GetProperty together let
         // one InvokeMember call read either kind.
         if (Member_Type == MemberTypes.Field | Member_Type == MemberTypes.Property)
         {
            // is field or property
            string Value;
            try
            {
               if (Object_Type == ObjectTypes.Instance)
               {
                  // Reads public and non-public members alike. ToString() on a null value lands in
                  // the catch.
                  Value = Member.DeclaringType.InvokeMember(Member.Name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.GetField | BindingFlags.GetProperty, null, Obj, new object[0]).ToString();
               }
               else
               {
                  // Static members are read with a null target; indexed properties need arguments
                  // and so end in the catch.
                  Value = Member.DeclaringType.InvokeMember(Member.Name, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.GetField | BindingFlags.GetProperty, null, null, new object[0]).ToString();
               }
            }
            catch (Exception ex)
            {
               var cex = ex;
               // Any failure in the read becomes the element's text instead of stopping the dump.
               Value = "error invoking member: " + MiscUtils.Concat_Exceptions(cex);
            }
            DD.WriteElementString("value", Value);
         }
         DD.WriteEndElement();
      }

      DD.WriteEndElement();
   }

   private bool Has_Flag(int Value, int Flag)
   {
      return (Value & Flag) == Flag;
   }
}

public class SimpleDataTable : System.Data.DataTable
{
   private readonly Logger Log;

   public SimpleDataTable()
   {
      Log = new Logger();
   }

   public SimpleDataTable(params string[] Columns)
   {
      Log = new Logger();
      Add_Columns(Columns);
   }

   public SimpleDataTable(Type Data_Type, params string[] Columns)
   {
      Log = new Logger();
      Add_Columns(Data_Type, Columns);
   }

   /// <summary>
   /// Copies only each column's name and type; with Copy_Data the rows are added by position
   /// through ItemArray.
   /// </summary>
   public SimpleDataTable(System.Data.DataTable Source_Table, bool Copy_Data)
   {
      Log = new Logger();
      foreach (System.Data.DataColumn Column in Source_Table.Columns)
         Columns.Add(Column.ColumnName, Column.DataType);
      if (Copy_Data)
      {
         foreach (System.Data.DataRow Row in Source_Table.Rows)
            Rows.Add(Row.ItemArray);
      }
   }

   public virtual void Add_Column(string Key)
   {
      Columns.Add(Key);
   }

   public virtual void Add_Column(Type Data_Type, string Key)
   {
      Columns.Add(Key, Data_Type);
   }

   /// <summary>
   /// Columns added without a type are string columns.
   /// </summary>
   public virtual void Add_Columns(params string[] Keys)
   {
      Add_Columns(typeof(string), Keys);
   }

   public virtual void Add_Columns(Type Data_Type, params string[] Keys)
   {
      string[] loopTo = Keys;
      for (int I = 0; I < loopTo.Length; I++)
      {
         var Key = loopTo[I];
         Columns.Add(Key, Data_Type);
      }
   }

   public virtual void Add_Columns(System.Data.DataTable table)
   {
      foreach (System.Data.DataColumn Source_Column in table.Columns)
         Columns.Add(Source_Column.ColumnName, Source_Column.DataType);
   }

   public virtual void Add_Row(params object[] Row)
   {
      Rows.Add(Row);
   }

   public virtual void Add_Row(System.Collections.ArrayList Row)
   {
      Rows.Add(Row.ToArray());
   }

   /// <summary>
   /// A string is IEnumerable and picks this overload, so it is checked first and added as a single
   /// value instead of one value per character.
   /// </summary>
   public virtual void Add_Row(System.Collections.IEnumerable Row)
   {
      if (Row is string)
      {
         Rows.Add(Row);
         return;
      }
      var Row_Arr = new System.Collections.ArrayList();
      foreach (var item in Row)
         Row_Arr.Add(item);
      Rows.Add(Row_Arr.ToArray());
   }

   /// <summary>
   /// Values are looked up by column name in table column order; a key that is absent yields null
   /// for that column, and keys with no matching column are ignored.
   /// </summary>
   public virtual void Add_Row(System.Collections.Hashtable Row_Hash)
   {
      var Row = new object[Columns.Count];
      int I = 0;
      foreach (System.Data.DataColumn Column in Columns)
      {
         Row[I] = Row_Hash[Column.ColumnName];
         I += 1;
      }

      Rows.Add(Row);
   }

   /// <summary>
   /// Copies by column name: source columns this table lacks are skipped, and columns the source
   /// lacks keep the default from NewRow.
   /// </summary>
   public virtual void Add_Row(System.Data.DataRow Data_Row)
   {
      var New_Row = NewRow();
      foreach (System.Data.DataColumn Column in Columns)
      {
         if (Data_Row.Table.Columns.Contains(Column.ColumnName))
            New_Row[Column.ColumnName] = Data_Row[Column.ColumnName];
      }

      Rows.Add(New_Row);
   }

   /// <summary>
   /// Goes through the name-matching Add_Row, unlike the copy constructor, which matches by
   /// position.
   /// </summary>
   public virtual void Add_Rows(System.Data.DataTable Source_Table)
   {
      foreach (System.Data.DataRow Row in Source_Table.Rows)
         Add_Row(Row);
   }

   public virtual void Add_Rows(params System.Data.DataRow[] Data_Rows)
   {
      var loopTo = Data_Rows;
      for (int Row = 0; Row < loopTo.Length; Row++)
      {
         var Data_Row = loopTo[Row];
         Add_Row(Data_Row);
      }
   }
}

/// <summary>
/// Wraps a named system Mutex, so holders in other processes using the same name contend for the
/// same lock.
/// </summary>
public class SimpleMutex
{
   public string Name;
   public bool Aquired;
   /// <summary>
   /// Process-wide registry used by the static Aquire and Release, keyed by the name as given,
   /// before the characters are stripped.
   /// </summary>
   private static System.Collections.Hashtable Simple_Mutexes = new System.Collections.Hashtable();
   private System.Threading.Mutex Mutex;

   public SimpleMutex(string Mutex_Name)
   {
      // Colons and both slash kinds are removed, so "C:\app\lock" becomes "Capplock"; two names
      // that differ only in those characters share one system mutex.
      Name = Regex.Replace(Mutex_Name, @"[:\\/]", "");
   }

   public bool Aquire(int Timeout_In_Milliseconds = 0)
   {
      // A holder asking again gets true at once; there is no count, and one Release frees it.
      if (Aquired)
         return true;
      try
      {
         Mutex = new System.Threading.Mutex(false, Name);
         // A timeout of 0 only tests the lock without waiting; on failure the handle is dropped so
         // Release has nothing to free.
         if (Mutex.WaitOne(Timeout_In_Milliseconds, false))
            Aquired = true;
         else
            Mutex = null;
      }
      catch (System.Threading.AbandonedMutexException)
      {
         // An abandoned mutex is still owned by this thread after the exception, so it counts as
         // acquired.
         Aquired = true;
      }
      catch (Exception)
      {
      }
      // Any other exception leaves Aquired false, so the caller just sees a failed acquire.
      return Aquired;
   }

   public bool Aquire(TimeSpan Timeout)
   {
      return Aquire((int)Math.Round(Timeout.TotalMilliseconds));
   }

   public void Release()
   {
      Aquired = false;
      if (Mutex is not null)
      {
         // ReleaseMutex must run on the thread that acquired the mutex.
         Mutex.ReleaseMutex();
         Mutex = null;
      }
   }

   public static bool Aquire(string Mutex_Name, int Timeout_In_Milliseconds = 0)
   {
      // Reuses the instance registered under this name, so a second call while holding returns
      // true at once; a failed first attempt still stays registered.
      if (Simple_Mutexes.ContainsKey(Mutex_Name))
         return ((SimpleMutex)Simple_Mutexes[Mutex_Name]).Aquire(Timeout_In_Milliseconds);
      var New_Mutex = new SimpleMutex(Mutex_Name);
      Simple_Mutexes[Mutex_Name] = New_Mutex;
      return New_Mutex.Aquire(Timeout_In_Milliseconds);
   }

   public static bool Aquire(string Mutex_Name, TimeSpan Timeout)
   {
      return Aquire(Mutex_Name, (int)Math.Round(Timeout.TotalMilliseconds));
   }

   /// <summary>
   /// Releases and unregisters; names never acquired through the static Aquire are ignored.
   /// </summary>
   public static void Release(string Mutex_Name)
   {
      if (Simple_Mutexes.ContainsKey(Mutex_Name))
      {
         ((SimpleMutex)Simple_Mutexes[Mutex_Name]).Release();
         Simple_Mutexes.Remove(Mutex_Name);
      }
   }
}

/// <summary>
/// Parses a query of words and quoted phrases, each optionally prefixed by + (required) or - (not
/// allowed), into one alternation regex with one capture group per term, in term order.
/// </summary>
public class SimpleTextSearcher
{
   public QueryOptions Query_Options;
   private Logger _Log;

   private string _RegEx_String;
   private Regex _RegEx;

   private string _Query;
   private System.Collections.ArrayList _Terms;
   public string Query
   {
      get => _Query;
      set
      {
         // Parsing happens here, so Query_Options must be set before Query; changing options later
         // has no effect until Query is assigned again.
         _Query = value;
         Parse_Query();
      }
   }

   public string RegEx_String => _RegEx_String;

   /// <summary>
   /// Returns a new array but the same SearchTerm objects, so Match can reset their counts through
   /// it.
   /// </summary>
   public Array Terms => _Terms.ToArray();

   public SimpleTextSearcher()
   {
      Query_Options = new QueryOptions();
      _Log = new Logger();
      _Terms = new System.Collections.ArrayList();
   }

   public SimpleTextSearcher(string Query)
   {
      Query_Options = new QueryOptions();
      _Log = new Logger();
      _Terms = new System.Collections.ArrayList();
      this.Query = Query;
   }

   /// <summary>
   /// Resets the per-term counts, scans the text once with the combined regex, then applies the +
   /// and - rules.
   /// </summary>
   public MatchResult Match(string str)
   {
      // Reset all term matches
      foreach (SearchTerm Term in Terms)
      {
         Term.Num_Matches = 0;
         Term.Matches.Clear();
      }

      var Result = new MatchResult();
      // Check the regex for each of our terms first
      foreach (Match M in _RegEx.Matches(str))
      {
         for (int I = 0, loopTo = _Terms.Count - 1; I <= loopTo; I++)
         {
            var Term = (SearchTerm)_Terms[I];
            string Value = M.Groups[I + 1].Value;
            if ((Value ?? "") != "")
            {
               Term.Num_Matches += 1;
               Term.Matches.Add(Value);
               Result.Num_Matches += 1;
               Result.Matches.Add(new TermMatch(Value, Term));
               Result.Is_Match = true;
            }
         }
      }

      // Also go through the terms to see if any required terms were not matched or the prohibited terms matched
      foreach (SearchTerm Term in Terms)
      {
         // Is_Match only becomes true when some term matched, so a query made only of - terms
         // never matches; e.g. for "+cat dog", text with "dog" but no "cat" matches a term yet
         // still gives false.
         if (Term.Mode == SearchTermMode.NotAllowed & Term.Num_Matches > 0)
            Result.Is_Match = false;
         if (Term.Mode == SearchTermMode.Required & Term.Num_Matches == 0)
            Result.Is_Match = false;
      }

      return Result;
   }

   public override string ToString()
   {
      string str = StringUtils.Format(@"Original Query: {}\nRegEx Query: {}" + @"\n", Query, RegEx_String);
      str += "Options:";
      QueryOptions O = Query_Options;
      if (O.Case_Insensitive)
         str += " Case_Insensitive";
      if (O.RegEx_Terms)
         str += " RegEx_Terms";
      if (O.Whole_Words_Only)
         str += " Whole_Words_Only";
      str += Environment.NewLine;
      str = str + @"Parsed Query Terms:" + Environment.NewLine;
      foreach (SearchTerm Term in Terms)
         str += StringUtils.Format(@"   {}\n", Term);
      return str;
   }

   /// <summary>
   /// The throwaway searcher keeps default options, with RegEx_Terms off, so this catches parse
   /// errors such as an unclosed quote or an empty query, not invalid regex syntax.
   /// </summary>
   public static QueryValidateResult Validate_Query(string Query)
   {
      var Searcher = new SimpleTextSearcher();
      var Result = new QueryValidateResult();
      try
      {
         Searcher.Query = Query;
         Result.Is_Valid = true;
      }
      catch (Exception ex)
      {
         var Ex = ex;
         Result.Is_Valid = false;
         Result.Error_Msg = Ex.Message;
      }

      return Result;
   }

   /// <summary>
   /// Example: "+cat -\"big dog\" fish" with default options yields cat Required, "big dog"
   /// NotAllowed, fish Optional, and the string (\bcat\b)|(\b(?:big\s+dog)\b)|(\bfish\b).
   /// </summary>
   private void Parse_Query()
   {
      _Terms.Clear();
      // 1: unquoted mode modifier = +, -, or nil
      // 2: quoted single-word or phrase search term
      // 3: unquoted single word search term
      // 4: quote mark without matching partner
      // Note that the quotes must be either straight up-down quotes or wacky Word-style quotes, but not both.
      _RegEx_String = "";
      // For matching one term off the top
      var TermParser = new Regex(@"^\s*                                 # leading whitespace
([+\-])? \s* (?:                     # + or - before term
(?: [""'] \s* ([^""']+?) \s* [""'] ) # phrase term
|                                    # OR
(\S+) )                              # word term
\s*                                  # trailing whitespace", RegexOptions.IgnorePatternWhitespace);
      string Next_Query = _Query;
      Match Term_Match;
      string Prefix, Quoted, Unquoted;
      SearchTerm NewTerm;
      string RegEx_Term;
      // The parser is anchored at the start and eats trailing whitespace, so each pass removes one
      // term; only a query that is all whitespace fails to match and ends the loop.
      while (Next_Query.Length > 0)
      {
         _Log.Debug("pquery: {}", Next_Query);
         Term_Match = TermParser.Match(Next_Query);
         if (!Term_Match.Success)
         {
            break;
         }

         Next_Query = Term_Match.Result("$'");
         Prefix = Term_Match.Groups[1].Value;
         Quoted = Term_Match.Groups[2].Value;
         Unquoted = Term_Match.Groups[3].Value;
         _Log.Debug("match: {}", Term_Match.Result("mode=$1, quoted=$2, unquoted=$3"));
         NewTerm = new SearchTerm();
         // Whitespace inside a phrase is collapsed to single spaces.
         if ((Quoted ?? "") != "")
            NewTerm.Text = Regex.Replace(Quoted, @"\s+", " ");
         else
         {
            // An opening quote with no closing quote fails the phrase branch, so the word branch
            // takes it; e.g. "\"big dog" yields the word "\"big", which throws here.
            if (Regex.IsMatch(Unquoted, @"['""]"))
               throw new ApplicationException("missing phrase end-quote for phrase that starts with " + Unquoted);
            NewTerm.Text = Unquoted;
         }

         if (Prefix == "+")
            NewTerm.Mode = SearchTermMode.Required;
         else if (Prefix == "-")
            NewTerm.Mode = SearchTermMode.NotAllowed;
         else
            NewTerm.Mode = SearchTermMode.Optional;
         _Terms.Add(NewTerm);
         RegEx_Term = NewTerm.Text;
         if (Query_Options.RegEx_Terms)
         {
            try
            {
               var _ = new Regex(RegEx_Term);
            }
            catch (Exception ex)
            {
               var Ex = ex;
               throw new ApplicationException("the regular expression '" + RegEx_Term + "' in your query is not valid: " + Ex.Message);
            }

            // (?n:...) turns the user's own groups into non-capturing ones, keeping the
            // group-per-term numbering.
            RegEx_Term = "(?n:" + RegEx_Term + ")";
         }
         else
         {
            // In plain mode, any whitespace run in a phrase matches any whitespace run in the
            // text, and "*" is a wildcard for non-space characters. Other regex metacharacters in
            // the text are matched literally.
            RegEx_Term = Regex.Escape(RegEx_Term);
            // Example: "big dog*" escapes to "big\ dog\*", the space becomes \s+ and the star \S*,
            // giving big\s+dog\S*.
            RegEx_Term = Regex.Replace(RegEx_Term, @"(?:\\\s)+", @"\s+");
            RegEx_Term = Regex.Replace(RegEx_Term, @"\\\*", @"\S*");
         }

         if (Query_Options.Whole_Words_Only)
         {
            // A phrase is grouped first so both \b anchors apply to the whole phrase.
            if (Regex.IsMatch(NewTerm.Text, " "))
               RegEx_Term = "(?:" + RegEx_Term + ")";
            RegEx_Term = @"\b" + RegEx_Term + @"\b";
         }

         _RegEx_String += "|(" + RegEx_Term + ")";
      }

      // Drops the leading "|" added before the first term; an empty or all-whitespace query leaves
      // the string empty, and Substring(1) then throws.
      _RegEx_String = _RegEx_String.Substring(1);
      RegexOptions Options = RegexOptions.None;
      if (Query_Options.Case_Insensitive)
         Options |= RegexOptions.IgnoreCase;
      _RegEx = new Regex(_RegEx_String, Options);
   }

   public class MatchResult
   {
      public bool Is_Match;
      public int Num_Matches;
      public System.Collections.ArrayList Matches;

      public MatchResult()
      {
         Is_Match = false;
         Num_Matches = 0;
         Matches = new System.Collections.ArrayList();
      }

      public override string ToString()
      {
         string str = StringUtils.Format(@"Is_Match: {}\nNum_Matches: {}" + @"\n", Is_Match, Num_Matches);
         if (Num_Matches > 0)
         {
            str = str + "Matches" + Environment.NewLine;
            foreach (TermMatch Match in Matches)
               str += StringUtils.Format(@"   {}\n", Match);
         }

         return str;
      }
   }

   public class TermMatch
   {
      public string Matched_Text;
      public SearchTerm Matched_Term;

      public TermMatch(string Text, SearchTerm Term)
      {
         Matched_Text = Text;
         Matched_Term = Term;
      }

      public override string ToString()
      {
         return StringUtils.Format("'{}' matched '{}'", Matched_Text, Matched_Term);
      }
   }

   public class SearchTerm
   {
      public SearchTermMode Mode;
      public string Text;
      public int Num_Matches;
      public System.Collections.ArrayList Matches;

      public SearchTerm()
      {
         Num_Matches = 0;
         Matches = new System.Collections.ArrayList();
      }

      public override string ToString()
      {
         return Text + " (" + Mode.ToString() + ")";
      }
   }

   public enum SearchTermMode
   {
      Required,
      Optional,
      NotAllowed
   }

   public class QueryOptions
   {
      public bool Case_Insensitive;
      public bool Whole_Words_Only;
      public bool RegEx_Terms;

      public QueryOptions()
      {
         Case_Insensitive = true;
         Whole_Words_Only = true;
         RegEx_Terms = false;
      }
   }

   public class QueryValidateResult
   {
      public bool Is_Valid;
      public string Error_Msg;

      public QueryValidateResult()
      {
         Error_Msg = "";
      }
   }
}

/// <summary>
/// Wall-clock stopwatch that can be stopped and continued, subtracting the stopped gaps from
/// Elapsed.
/// </summary>
public class Stopwatch : IDisposable
{
   private DateTime _Start_Time;

   public DateTime Start_Time => _Start_Time;
   private DateTime _End_Time;

   public bool Is_Running => _Is_Running;
   private bool _Is_Running;
   private bool Ran_Once;

   public DateTime End_Time => _End_Time;
   private TimeSpan _Paused_Time;

   public TimeSpan Paused_Time => _Paused_Time;

   public TimeSpan Elapsed
   {
      get
      {
         if (!Ran_Once)
            throw new ApplicationException("attempt to get elapsed time on a stopwatch that was never started");
         // While running, elapsed time is measured up to now; after Stop, up to End_Time. Example:
         // Start at 0 s, Stop at 10 s, Continue at 15 s, Stop at 20 s gives 20 - 0 - 5 = 15 s.
         if (Is_Running) // still running
            return DateAndTime.Now - Start_Time - Paused_Time;
         return End_Time - Start_Time - Paused_Time;
      }
   }

   public Stopwatch()
   {
      _Paused_Time = new TimeSpan(0L);
   }

   public Stopwatch(bool Auto_Start)
   {
      _Paused_Time = new TimeSpan(0L);
      if (Auto_Start)
         Start();
   }

   public void Start()
   {
      Ran_Once = true;
      _Start_Time = DateAndTime.Now;
      _Paused_Time = new TimeSpan(0L);
      _End_Time = DateTime.MinValue;
      _Is_Running = true;
   }

   /// <summary>
   /// On a stopwatch never started this behaves like Start.
   /// </summary>
   public void Continue()
   {
      if (!Ran_Once)
      {
         Start();
         return;
      }

      // Pause length is the time since the last Stop. A running stopwatch has no pause to add.
      if (!Is_Running)
         _Paused_Time += DateAndTime.Now - _End_Time;
      _End_Time = DateTime.MinValue;
      _Is_Running = true;
   }

   /// <summary>
   /// Stopping twice in a row throws, as does stopping one that was never started.
   /// </summary>
   public void Stop()
   {
      if (!Is_Running)
         throw new ApplicationException("attempt to stop a stopwatch is not running");
      _End_Time = DateAndTime.Now;
      _Is_Running = false;
   }

   /// <summary>
   /// Same as Start: start time is reset and the paused total is cleared.
   /// </summary>
   public void Reset()
   {
      _End_Time = DateTime.MinValue;
      Start();
   }

   /// <summary>
   /// Only the two timestamps are cleared; Ran_Once and the running flag keep their values.
   /// </summary>
   public void Dispose()
   {
      _End_Time = DateTime.MinValue;
      _Start_Time = DateTime.MinValue;
   }

   public override string ToString()
   {
      if (!Ran_Once)
         return "";
      return Elapsed.ToString();
   }

   public string Elapsed_In_Text(string What = "")
   {
      string R = "";
      if ((What ?? "") != "")
         R = What + " ";
      R = R + "elapsed time: " + Elapsed.ToString();
      return R;
   }

   /// <summary>
   /// Auto_Stop calls Stop, which throws if the stopwatch is not running; Auto_Restart starts a new
   /// timing after the total is read.
   /// </summary>
   public string Total_In_Text(string What = "", bool Auto_Stop = false, bool Auto_Restart = false)
   {
      string R = "";
      if (Auto_Stop)
         Stop();
      if ((What ?? "") != "")
         R = What + " ";
      R = R + "total time: " + Elapsed.ToString();
      if (Auto_Restart)
         Start();
      return R;
   }
}

// *** Class StringMacro ***
public class StringMacro
{
   /// <summary>
   /// _Replaced holds the template with all replacements made since Template was last set.
   /// </summary>
   private string _Template;
   private string _Replaced;
   /// <summary>
   /// Setting the template discards earlier replacements.
   /// </summary>
   public string Template
   {
      get => _Template;
      set
      {
         _Template = value;
         _Replaced = value;
      }
   }

   public string Replaced => _Replaced;

   public StringMacro()
   {
      _Template = "";
      _Replaced = "";
   }

   public StringMacro(string Template)
   {
      _Template = "";
      _Replaced = "";
      this.Template = Template;
   }

   public void Replace(string Macro_Name, object Value)
   {
      // Macro_Name and Value are both taken literally. Replacements build up on _Replaced until
      // Template is set again.
      _Replaced = Regex.Replace(_Replaced, "@" + Regex.Escape(Macro_Name) + "@", Value.ToString().Replace("$", "$$"));
   }
}
