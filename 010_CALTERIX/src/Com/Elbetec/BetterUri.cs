using System;
using System.Collections;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic.CompilerServices;

namespace Com.Elbetec
{
    /// <summary>
    /// Each constructor parses the query once; a query containing '=' fills Query_Args, while one
    /// without '=' sets Query_Arg instead.
    /// </summary>
    public class BetterUri : Uri
    {
        // Besides being constructed like any other system.uri, this subclass
        // will automatically populate an argument Hashtable that contains any
        // query arguments
        // ***** ACCESSORY *****
        public bool Is_Query
        {
            get
            {
                return _Is_Query;
            }
        }
        // ***** ACCESSORY *****
        public bool Has_Query_Args
        {
            get
            {
                // This is false for a lone argument such as "?abc", which goes to Query_Arg.
                return _Query_Args.Count > 0;
            }
        }
        // ***** ACCESSORY *****
        public string Query_Arg
        {
            get
            {
                return _Query_Arg;
            }
        }
        // ***** ACCESSORY *****
        public Hashtable Query_Args
        {
            get
            {
                return _Query_Args;
            }
        }

        /// <summary>
        /// This static flag applies process-wide to every later construction that does not pass its
        /// own flag.
        /// </summary>
        public static bool Default_To_Lower_Case_Query_Keys = false;

        // ***** PRIVATE VARIABLES *****
        private bool _Is_Query;
        private string _Query_Arg;
        private Hashtable _Query_Args;

        public BetterUri(string Uri) : base(Uri)
        {
            _Is_Query = false;
            _Query_Args = new Hashtable();
            Process(Default_To_Lower_Case_Query_Keys);
        }
        public BetterUri(string Uri, bool Lower_Case_Query_Keys) : base(Uri)
        {
            _Is_Query = false;
            _Query_Args = new Hashtable();
            Process(Lower_Case_Query_Keys);
        }
        /// <summary>
        /// The Uri overloads reparse the AbsoluteUri string, so the base class sees the same text
        /// as the string overloads.
        /// </summary>
        public BetterUri(System.Uri Uri) : this(Uri.AbsoluteUri)
        {
        }
        public BetterUri(System.Uri Uri, bool Lower_Case_Query_Keys) : this(Uri.AbsoluteUri, Lower_Case_Query_Keys)
        {
        }
        public BetterUri(string Base_Uri, string Relative_Uri) : base(new System.Uri(Base_Uri), Relative_Uri)
        {
            _Is_Query = false;
            _Query_Args = new Hashtable();
            Process(Default_To_Lower_Case_Query_Keys);
        }
        public BetterUri(string Base_Uri, string Relative_Uri, bool Lower_Case_Query_Keys) : base(new System.Uri(Base_Uri), Relative_Uri)
        {
            _Is_Query = false;
            _Query_Args = new Hashtable();
            Process(Lower_Case_Query_Keys);
        }
        public BetterUri(System.Uri Base_Uri, string Relative_Uri) : base(Base_Uri, Relative_Uri)
        {
            _Is_Query = false;
            _Query_Args = new Hashtable();
            Process(Default_To_Lower_Case_Query_Keys);
        }
        public BetterUri(System.Uri Base_Uri, string Relative_Uri, bool Lower_Case_Query_Keys) : base(Base_Uri, Relative_Uri)
        {
            _Is_Query = false;
            _Query_Args = new Hashtable();
            Process(Lower_Case_Query_Keys);
        }

        // Description: Returns the absolute URI string
        public override string ToString()
        {
            return AbsoluteUri;
        }

        // Description: Unencode a %variable string
        public static string UnEscapeString(string Escaped_String)
        {
            // '+' becomes a space before %XX decoding, so "a+b%2B" gives "a b+" and an escaped
            // plus survives.
            string string_1 = Regex.Replace(Escaped_String, @"\+", " ");
            // A run of two-digit escapes is decoded together as UTF-8; text like "%G1" is left
            // unchanged.
            string_1 = Regex.Replace(string_1, "(?:%[0-9A-Fa-f]{2})+", Unescape_Replace1);
            return string_1;
        }
        // Description: Escape a string to be HTML Ascii safe
        public static string EscapeString(string UnEscaped_String)
        {
            // The extra replacements keep '=' and '&' inside a key or value from being read as
            // separators by Decode_Query_String.
            string escaped_string = System.Uri.EscapeString(UnEscaped_String);
            escaped_string = Regex.Replace(escaped_string, "=", "%3D");
            escaped_string = Regex.Replace(escaped_string, "&", "%26");
            escaped_string = Regex.Replace(escaped_string, "'", "%27");
            escaped_string = Regex.Replace(escaped_string, "\"", "%22");
            return escaped_string;
        }

        // Decode a query string into a hashtable list of key-value pairs
        // Keys without a value are stored with an empty value
        // Optionally lowers the case of the query keys
        // Strips any http:// and leftover ? that would otherwise be messing up later operations
        // Set the Is_URL to $True if you're sending a full URL so we can get past the ? that'll
        //    otherwise cause problems
        public static System.Collections.Hashtable Decode_Query_String(string Query_String, bool Lower_Case_Query_Keys = false, bool Is_URL = false)
        {
            if (Query_String == null)
                Query_String = "";

            // get past the http://.../?
            Match m;

            if (Is_URL)
            {
                // Everything after the first '?' is kept; without any '?' there are no arguments.
                m = Regex.Match(Query_String, "\\?");
                if (m.Success)
                    Query_String = m.Result("$'");
                else
                    Query_String = "";
            }
            else
            // get past the http://.../? just in case
            {
                Query_String = Regex.Replace(Query_String, @"^https?://[^\?]+", "");
                Query_String = Regex.Replace(Query_String, @"^\?+", "");
            }

            var final = new Hashtable();

            if (Query_String != "")
            {
                // Empty segments, as in "a=1&&b=2", are stored as key "" with an empty value.
                string[] keyvalues = Query_String.Split("&".ToCharArray()); // separate key-value pairs
                foreach (string keyvalue in keyvalues)
                {
                    // The key ends at the first '=' and the value keeps any later ones, so "a=b=c"
                    // gives key "a" and value "b=c"; "=x" fails the match and becomes a key with
                    // an empty value.
                    m = Regex.Match(keyvalue, "([^=]+)=(.*)"); // get key and value
                    string key, value;

                    if (m.Success)
                    {
                        key = UnEscapeString(m.Result("$1"));
                        value = UnEscapeString(m.Result("$2"));
                    }
                    else
                    {
                        value = "";
                        key = UnEscapeString(keyvalue);
                    }

                    if (Lower_Case_Query_Keys)
                        key = key.ToLower();

                    // For a duplicate key, the last occurrence wins.
                    final[key] = value;
                }
            }

            return final;
        }

        // Encodes a hash into query string
        public static string Encode_Query_String(System.Collections.Hashtable Hash)
        {
            string query_string = "";

            // Pairs come out in Hashtable enumeration order, not insertion order.
            foreach (object key_object in Hash.Keys)
            {
                string key = Conversions.ToString(key_object);

                if (query_string != "")
                    query_string += "&";

                query_string += EscapeString(key) + "=" + EscapeString(Hash[key].ToString());
            }
            return query_string;
        }


        // ***** PRIVATE FUNCTIONS *****
        private void Process(bool Lower_Case_Query_Keys)
        {
            // Query includes the leading '?', and the pattern needs at least one character after
            // it, so a bare "?" leaves _Is_Query false.
            Match args_match = Regex.Match(Query, @"\?(.+)");
            _Is_Query = args_match.Success;

            if (_Is_Query)
            {
                string args = args_match.Result("$1");
                if (Regex.IsMatch(args, "="))
                {
                    _Query_Args = Decode_Query_String(args, Lower_Case_Query_Keys);
                }
                else
                {
                    // Query_Arg stays null when there is no query or the query contains '='.
                    _Query_Arg = UnEscapeString(args);
                }
            }
        }

        // Disentangle a run of %XX escapes into its UTF-8 characters
        // Used by UnEscapeString
        private static string Unescape_Replace1(Match m)
        {
            return Uri.UnescapeDataString(m.Value);
        }
    }
}
