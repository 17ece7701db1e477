/*
 * Wraps an XPathNavigator so callers pass a plain path and get back a typed result: each method
 * wraps the path in an XPath function and converts what Evaluate returns.
 */
using System.Xml.XPath;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Com.Elbetec
{
    public class XMLEasyNav
    {
        public XPathNavigator Navigator;

        public XMLEasyNav(XPathNavigator newXPathNavigator)
        {
            Navigator = newXPathNavigator;
        }

        public string GetString(string xPath, bool Normalize = true)
        {
            // E.g. "/a/b" becomes "normalize-space(/a/b)", which trims and collapses whitespace in
            // the first matched node's text; an empty node set yields "".
            xPath = string.Format("{0}({1})", Interaction.IIf(Normalize, "normalize-space", "string"), xPath);
            return Conversions.ToString(Navigator.Evaluate(xPath));
        }

        public int GetInt(string xPath)
        {
            xPath = string.Format("number({0})", xPath);
            return Conversions.ToInteger(Navigator.Evaluate(xPath));
        }

        public int Count(string xPath)
        {
            xPath = string.Format("count({0})", xPath);
            return Conversions.ToInteger(Navigator.Evaluate(xPath));
        }

        public bool HasNodes(string xPath)
        {
            return Count(xPath) > 0;
        }
    }
}
