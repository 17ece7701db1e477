/*
 * Extends XmlTextWriter with overloads that accept any object, converted by ToString, or a format
 * plus arguments built by StringUtils.Format. It also adds one call that writes several attributes
 * from alternating name/value arguments, and each constructor passes straight to the matching base
 * constructor and creates a Logger.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;

namespace Com.Elbetec
{
    public class XmlEasyTextWriter : XmlTextWriter
    {
        private Logger Log;

        // Same constructors as XmlTextWriter
        public XmlEasyTextWriter(TextWriter w)
            : base(w)
        {
            Log = new Logger();
        }

        public XmlEasyTextWriter(Stream w, Encoding encoding)
            : base(w, encoding)
        {
            Log = new Logger();
        }

        public XmlEasyTextWriter(string filename, Encoding encoding)
            : base(filename, encoding)
        {
            Log = new Logger();
        }

        public void WriteElementString(string localName, object obj)
        {
            base.WriteElementString(localName, obj.ToString());
        }

        public void WriteElementString(string localName, string format, params object[] args)
        {
            base.WriteElementString(localName, StringUtils.Format(format, args));
        }

        public void WriteAttributeString(string localName, object obj)
        {
            base.WriteAttributeString(localName, obj.ToString());
        }

        public void WriteAttributeString(string localName, string format, params object[] args)
        {
            base.WriteAttributeString(localName, StringUtils.Format(format, args));
        }

        public void WriteAttributeStrings(params object[] name_value_pairs)
        {
            // An empty or odd-length list throws before anything is written, so no attribute from
            // a bad call reaches the output.
            if (name_value_pairs.Length == 0)
                throw new ArgumentException("must specify at least two arguments");
            if (name_value_pairs.Length % 2 != 0)
                throw new ArgumentException("you must specify an even number of arguments");
            // i walks the names at even indices, and stopping at Length - 2 keeps i + 1 in range;
            // e.g. ("id", 5, "n", "x") writes id="5" n="x".
            for (int i = 0, loopTo = name_value_pairs.Length - 2; i <= loopTo; i += 2)
                WriteAttributeString(name_value_pairs[i].ToString(), name_value_pairs[i + 1]);
        }
    }

    public class XMLUtils
    {
    }
}
