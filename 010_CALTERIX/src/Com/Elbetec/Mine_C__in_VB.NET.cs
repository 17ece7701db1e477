/*
 * Builds URLs from a base address plus query arguments, and wraps a double, an int and a TimeSpan
 * in setters that enforce inclusive bounds. UrlBuilder keeps its arguments in one of two stores,
 * chosen by Allow_Duplicate_Keys. One is a Hashtable of raw key/value strings that Url re-encodes
 * on every read. The other is the Query string itself, to which Add_Query appends already-encoded
 * pairs so that repeated keys survive. Every lookup method branches on the same flag, so the flag
 * must be settled before any arguments are added; the bounds classes share one pattern in which
 * Value's setter runs Is_Valid and throws ApplicationException with its message.
 */
using System;
using System.Collections;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.InteropServices;
using System.Xml.Serialization;

namespace Com.Elbetec
{
    public class UrlBuilder
    {
        public string Base_URL
        {
            get
            {
                return _Base_URL;
            }
            set
            {
                _Base_URL = Regex.Replace(value, @"\?.*", "");
                var arg = BetterUri.Decode_Query_String(value, false, true);
                foreach (DictionaryEntry kv in arg)
                    Add_Query(kv.Key.ToString(), kv.Value);
            }
        }

        public bool Allow_Duplicate_Keys;
        public bool Filter_Empty_Values;
        Hashtable Query_Args;
        /// <summary>
        /// With duplicates off, Url rebuilds this encoded text from Query_Args on every read, in
        /// Hashtable enumeration order, which need not match insertion order; with duplicates on,
        /// it is the only store of arguments. It starts null, which Url and Add_Query treat as
        /// empty.
        /// </summary>
        string Query;
        string _Base_URL;

        public string Url
        {
            get
            {
                if (!Allow_Duplicate_Keys)
                {
                    Query = "";
                    foreach (DictionaryEntry kv in Query_Args)
                    {
                        if ((Query ?? "") != "")
                            Query += "&";
                        Query += StringUtils.Format("{}={}", Encode(kv.Key), Encode(kv.Value));
                    }
                }
                if ((Query ?? "") == "")
                    return Base_URL;
                return Base_URL + "?" + Query;
            }
        }

        public UrlBuilder()
        {
            Allow_Duplicate_Keys = false;
            Filter_Empty_Values = true;
            Query_Args = new Hashtable();
            _Base_URL = "";
        }

        public UrlBuilder(string Base_URL)
        {
            Allow_Duplicate_Keys = false;
            Filter_Empty_Values = true;
            Query_Args = new Hashtable();
            _Base_URL = "";
            this.Base_URL = Base_URL;
        }

        public UrlBuilder(string Base_URL, bool Allow_Duplicate_Keys)
        {
            this.Allow_Duplicate_Keys = Allow_Duplicate_Keys;
            Filter_Empty_Values = true;
            Query_Args = new Hashtable();
            _Base_URL = "";
            // Allow_Duplicate_Keys is assigned before Base_URL so that arguments parsed from the
            // URL land in the store matching the mode.
            this.Base_URL = Base_URL;
            this.Allow_Duplicate_Keys = Allow_Duplicate_Keys;
        }

        public static string Absolute_URL(string Base_URL, string URL)
        {
            Uri newUri = new Uri(new Uri(Base_URL), URL);
            return newUri.AbsoluteUri;
        }

        public static string Encode(object obj)
        {
            // UrlEncode emits lowercase hex, which the replacements below rely on: apostrophes are
            // forced to %27, and encoded commas and slashes are turned back into literal
            // characters, so "a,b/c" comes out as "a,b/c".
            string s = HttpUtility.UrlEncode(obj.ToString());
            s = Regex.Replace(s, "'", "%27");
            s = Regex.Replace(s, "%2c", ",");
            s = Regex.Replace(s, "%2f", "/");
            return s;
        }

        public static string Decode(object obj)
        {
            return HttpUtility.UrlDecode(obj.ToString());
        }

        public void Add_Query(string Key, object Value)
        {
            // A value whose text is empty is dropped only while Filter_Empty_Values is true. Value
            // must not be null, because ToString is called on it first.
            if (!(string.Compare(Value.ToString(), "", false) == 0 & Filter_Empty_Values))
            {
                // Duplicate mode encodes at insert time and appends to Query, so adding a key
                // twice keeps both pairs. Otherwise a later value overwrites the earlier one in
                // the Hashtable, and encoding waits until Url is read.
                if (Allow_Duplicate_Keys)
                {
                    Key = Encode(Key);
                    Value = Encode(Value);
                    if ((Query ?? "") != "")
                        Query += "&";
                    Query += Key + "=" + Value.ToString();
                }
                else
                {
                    Query_Args[Key] = Value.ToString();
                }
            }
        }

        public void Remove_Query()
        {
            Query_Args.Clear();
            Query = "";
        }

        public void Remove_Query(string Key)
        {
            if (Allow_Duplicate_Keys)
            {
                Key = Encode(Key);
                // Removes every pair for the encoded key, then trims the '&' left behind when the
                // first pair goes; e.g. "a=1&b=2&a=3" minus a becomes "&b=2", which is trimmed to
                // "b=2".
                Query = Regex.Replace(Query, "(^|&)" + Regex.Escape(Key) + @"=[^=&]*", "").TrimStart('&');
            }
            else
            {
                if (Query_Args.Contains(Key))
                    Query_Args.Remove(Key);
            }
        }

        public bool Has_Query(string Key)
        {
            if (Allow_Duplicate_Keys)
            {
                Key = Encode(Key);
                // Duplicate mode searches the full Url text. Otherwise the lookup is a
                // case-sensitive Hashtable match on the raw, unencoded key.
                return Regex.IsMatch(Url, "[&?]" + Key + "[=$]");
            }
            else
                return Query_Args.ContainsKey(Key);
        }

        public string[] Get_Query_Keys()
        {
            if (Allow_Duplicate_Keys)
            {
                var arg = new ArrayList();
                foreach (Match m in Regex.Matches(Url, @"[&?]([^&=]+)"))
                    arg.Add(Decode(m.Result("$1")));
                return OldToArray.String(arg.ToArray());
            }
            else
                return OldToArray.String(Query_Args.Keys);
        }

        public string[] Get_Query_Values(string Key)
        {
            if (Allow_Duplicate_Keys)
            {
                // The key is encoded to match its stored form, and each value found is decoded,
                // giving one entry per occurrence in URL order.
                Key = Encode(Key);
                var arg = new ArrayList();
                foreach (Match m in Regex.Matches(Url, "[&?]" + Key + @"=([^&=]*)"))
                    arg.Add(Decode(m.Result("$1")));
                return OldToArray.String(arg.ToArray());
            }
            else
                return OldToArray.String(new object[] { Query_Args[Key] });
        }

        public string Get_Query_Value(string Key)
        {
            var arg = Get_Query_Values(Key);
            if (arg == null || arg.Length == 0)
                return null;
            return arg[0];
        }

        public override string ToString()
        {
            return Url;
        }
    }

    public class DoubleWithBounds
    {
        /// <summary>
        /// The bounds and label carry XmlIgnore, so XmlSerializer writes only Value. On
        /// deserialization Value is therefore checked only against the constructor's full-range
        /// defaults.
        /// </summary>
        [XmlIgnore()]
        public double Minimum;

        [XmlIgnore()]
        public double Maximum;

        [XmlIgnore()]
        public string Label;

        double _Double;

        public DoubleWithBounds()
        {
            Minimum = double.MinValue;
            Maximum = double.MaxValue;
            Label = "Double";
        }

        public double Value
        {
            get
            {
                return _Double;
            }
            set
            {
                string msg = "";
                // The value is stored only when it is valid; otherwise the old value stays and the
                // exception carries Is_Valid's message.
                if (Is_Valid(value, ref msg))
                    _Double = value;
                else
                    throw new ApplicationException(msg);
            }
        }

        /// <summary>
        /// Rechecks the stored value, since changing Minimum or Maximum does not revalidate Value.
        /// </summary>
        public bool Is_Valid([Optional, DefaultParameterValue("")] ref string Error_Msg)
        {
            return Is_Valid(Value, ref Error_Msg);
        }

        public bool Is_Valid(double value, [Optional, DefaultParameterValue("")] ref string Error_Msg)
        {
            // Both bounds are inclusive, so a value equal to Minimum or Maximum passes; e.g. with
            // Maximum 10, 11 fails with "Double '11' is greater than the maximum value allowed,
            // '10'".
            if (value < Minimum)
            {
                Error_Msg = string.Format("{0} '{1}' is less than the minimum value allowed, '{2}'", Label, value, Minimum);
                return false;
            }
            else if (value > Maximum)
            {
                Error_Msg = string.Format("{0} '{1}' is greater than the maximum value allowed, '{2}'", Label, value, Maximum);
                return false;
            }
            else
            {
                Error_Msg = "";
                return true;
            }
        }
    }

    public class IntegerWithBounds
    {
        [XmlIgnore()]
        public int Minimum;

        [XmlIgnore()]
        public int Maximum;

        [XmlIgnore()]
        public string Label;

        int _Integer;

        public IntegerWithBounds()
        {
            Minimum = int.MinValue;
            Maximum = int.MaxValue;
            Label = "Integer";
        }

        public int Value
        {
            get
            {
                return _Integer;
            }
            set
            {
                string msg = "";
                if (Is_Valid(value, ref msg))
                    _Integer = value;
                else
                    throw new ApplicationException(msg);
            }
        }

        public bool Is_Valid([Optional, DefaultParameterValue("")] ref string Error_Msg)
        {
            return Is_Valid(Value, ref Error_Msg);
        }

        public bool Is_Valid(int value, [Optional, DefaultParameterValue("")] ref string Error_Msg)
        {
            if (value < Minimum)
            {
                Error_Msg = string.Format("{0} '{1}' is less than the minimum value allowed, '{2}'", Label, value, Minimum);
                return false;
            }
            else if (value > Maximum)
            {
                Error_Msg = string.Format("{0} '{1}' is greater than the maximum value allowed, '{2}'", Label, value, Maximum);
                return false;
            }
            else
            {
                Error_Msg = "";
                return true;
            }
        }
    }

    public class TimeSpanWithBounds
    {
        /// <summary>
        /// These fields are not marked XmlIgnore, and this class has no parameterless Is_Valid to
        /// recheck the stored value.
        /// </summary>
        public TimeSpan Minimum;
        public TimeSpan Maximum;
        public string Label;
        TimeSpan _Span;

        public TimeSpanWithBounds()
        {
            Minimum = TimeSpan.MinValue;
            Maximum = TimeSpan.MaxValue;
            Label = "TimeSpan";
        }

        public TimeSpan Value
        {
            get
            {
                return _Span;
            }
            set
            {
                string msg = "";
                if (Is_Valid(value, ref msg))
                    _Span = value;
                else
                    throw new ApplicationException(msg);
            }
        }

        public bool Is_Valid(TimeSpan value, [Optional, DefaultParameterValue("")] ref string Error_Msg)
        {
            // CompareTo gives the same inclusive test, and the message shows each TimeSpan in its
            // default text, e.g. '00:05:00'.
            if (value.CompareTo(Minimum) < 0)
            {
                Error_Msg = string.Format("{0} '{1}' is less than the minimum value allowed, '{2}'", Label, value, Minimum);
                return false;
            }
            else if (value.CompareTo(Maximum) > 0)
            {
                Error_Msg = string.Format("{0} '{1}' is greater than the maximum value allowed, '{2}'", Label, value, Maximum);
                return false;
            }
            else
            {
                Error_Msg = "";
                return true;
            }
        }
    }
}
