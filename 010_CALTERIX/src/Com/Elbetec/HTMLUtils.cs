using System;
using System.ComponentModel;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.IO;
using System.Text.RegularExpressions;
using System.Text;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;

namespace Com.Elbetec
{
    public class HTMLUtils
    {
        /// <summary>
        /// Separator placed between inline items.
        /// </summary>
        public const string Dot_Sep = "&nbsp;<b><tt>&middot;</tt></b>&nbsp;";

        // Copy the HTML to the clipboard, useful for users of Microsoft Word

        // http://msdn.microsoft.com/en-US/library/ms649015.aspx
        public static void Copy_HTML_To_Clipboard(string HTML, string Text)
        {
            // Utf8Encoding Doesn't add the preamble bracket hex EF BB BF for Html flavour
            var Utf = System.Text.Encoding.UTF8;

            // Format to the required CF_HTML structure
            // Version number and byte offsets
            string Format = "Version:0.9\r\nStartHTML:{0:000000}\r\nEndHTML:{1:000000}\r\nStartFragment:{2:000000}\r\nEndFragment:{3:000000}\r\n"; // N.B.: must be six digits
            string Pre_HTML = StringUtils.Format("<html>\\n<head>\\n<meta http-equiv='Content-Type' content='text/html; charset=" + Utf.WebName + "'>\\n<title>HTML clipboard</title>\\n</head>\\n<body>\\n<!--StartFragment-->\\n");
            string Post_HTML = StringUtils.Format("\\n<!--EndFragment-->\\n</body>\\n</html>\\n");
            // Each {n:000000} placeholder is 10 characters but becomes 6 digits, so the four
            // placeholders shrink the header by 16 bytes. The clipboard offsets count bytes, not
            // characters.
            int HeaderSize = Utf.GetByteCount(Format) - 16;
            int Size_Pre_HTML = Utf.GetByteCount(Pre_HTML);
            int Size_HTML = Utf.GetByteCount(HTML);
            int Size_Post_HTML = Utf.GetByteCount(Post_HTML);

            // now assemble complete HTML fragment
            string Assembled_HTML = StringUtils.Format(Format + Pre_HTML + "{4}" + Post_HTML, HeaderSize, HeaderSize + Size_Pre_HTML + Size_HTML + Size_Post_HTML, HeaderSize + Size_Pre_HTML, HeaderSize + Size_Pre_HTML + Size_HTML, HTML);

            // Create data object and load data
            var d = new DataObject(); // N.B.: needs reference to System.Windows.Forms

            // Add data to clipboard, Html format and plain text format
            d.SetData(DataFormats.Html, new MemoryStream(Utf.GetBytes(Assembled_HTML)));
            // The plain-text flavour is added only when text is supplied.
            if (Text != "")
                d.SetData(DataFormats.Text, Text);

            // Set data onto clipboard
            // The TRUE parameter has the effect of the data remaining on the clipboard
            // even after the controlling application terminates
            Clipboard.SetDataObject(d, true);
        }

        public static void Copy_HTML_To_Clipboard(string HTML)
        {
            Copy_HTML_To_Clipboard(HTML, "");
        }

        // Makes it possible to compare two strings which contain HTML, without worrying about the proper use of tags
        public static string Strip_Markup(string Str)
        {
            // Removes anything between angle brackets that contains no other bracket. Entities
            // stay encoded.
            return Regex.Replace(Str, "<[^<>]+>", "");
        }


        public static string Strip_Markup2(string Str)
        {

            // Maintain whitespace 

            Str = Regex.Replace(Str, "<br/?>", Environment.NewLine, RegexOptions.IgnoreCase);
            // Only bare <p> and <p/> become blank lines; a <p> with attributes is just stripped.
            Str = Regex.Replace(Str, "<p/?>", Environment.NewLine + Environment.NewLine, RegexOptions.IgnoreCase);


            return Strip_Markup(Str);
        }


        public static string Replace_Windows_Special_Chars(string Str)
        {
            // Null input becomes an empty string.
            if (Str == null)
                return "";

            // 145, left single quotation mark.
            // 145 in hax is 91
            StringUtils.Replace(ref Str, @"\x91", "&lsquo;");

            // 146, right single quotation mark.
            // 146 in hax is 92
            StringUtils.Replace(ref Str, @"\x92", "&rsquo;");

            // 147, left double quotation mark.
            // 147 in hax is 93
            StringUtils.Replace(ref Str, @"\x93", "&ldquo;");

            // 148, right double quotation mark.
            // 148 in hax is 94
            StringUtils.Replace(ref Str, @"\x94", "&rdquo;");

            // 150, en-dash
            StringUtils.Replace(ref Str, @"\x96", "&mdash;");
            // 151, em-dash
            StringUtils.Replace(ref Str, @"\x97", "&mdash;");
            return Str;
        }

        // show two-digit hexadecimal
        public static string Hex_Pair(byte Num)
        {
            // Hex gives uppercase digits without padding, e.g. 10 gives "A", which is padded to
            // "0A".
            var Result = Microsoft.VisualBasic.Conversion.Hex(Num);
            if (Result.Length == 1)
                Result = "0" + Result;
            return Result;
        }

        // simple minded
        public static string Text_To_HTML(string text)
        {
            // The text is encoded first so the inserted <br> is not escaped. Only
            // Environment.NewLine sequences are converted.
            return Encode(text).Replace(Environment.NewLine, "<br>");
        }

        public static string Color_Triple(Color Color)
        {
            // For example, R=255, G=128, B=0 gives "FF8000". Alpha is dropped.
            return Hex_Pair(Color.R) + Hex_Pair(Color.G) + Hex_Pair(Color.B);
        }

        /// <summary>
        /// Name is used as a regex fragment, and the match requires type to come before name.
        /// </summary>
        public static void Remove_Hidden_Tag(string Name, ref string HTML)
        {
            var Q = "['\"]?";
            string Re = StringUtils.Format("<input type={}hidden{}[^>]+?name={}{}{}[^>]*?/?\\s*>", Q, Q, Q, Name, Q);
            HTML = Regex.Replace(HTML, Re, "", RegexOptions.IgnoreCase);
        }

        public static string Encode(string Text)
        {
            var encoded1 = System.Web.HttpUtility.HtmlEncode(Text);
            // Quotes are encoded numerically so the result can go inside attributes quoted either
            // way.
            var encoded2 = Regex.Replace(encoded1, "'", "&#39;");
            return Regex.Replace(encoded2, "\"", "&#34;");
        }

        public static string Decode(string HTML)
        {
            return System.Web.HttpUtility.HtmlDecode(HTML);
        }

        public static string Insert_Attributes(string HTML, string Tag, string Attributes)
        {
            // Find the tag with the attributes, and put the attributes after the tag
            Attributes = Attributes.Replace("$", "$$");
            // $ was doubled above so the attribute text is not read as a group reference. Every
            // matching tag is changed.
            return Regex.Replace(HTML, "(<" + Tag + ")((\\s+[^>]*?)?(/?))>", "$1$3 " + Attributes + "$4>", RegexOptions.IgnoreCase);
        }

        public static string JS_Wrap(string script)
        {
            return "<script type='text/javascript'>\r\n" + script + "\r\n" + "</script>";
        }

        public static void Compact_Html(ref string html, KeepAdsenseDirectives keep_adsense)
        {
            // collapse multiple newlines .. that is, anything which follows a newline

            // remove lines which are entirely whitespace
            html = Regex.Replace(html, @"[\n\r]+", "\n");

            // Strip comments, but maintaining "KEEP" and "google_ad_section" comment directives for Google
            var not_comment_re = "(?<!<script[^>]*>\\s*)<!--(?!\\s*(KEEP";

            // Needs HttpContext.Current, so this throws outside a web request.
            var req = System.Web.HttpContext.Current.Request;
            var user_agent = req.Headers["User-Agent"];
            var google_bot = (user_agent != null && user_agent.IndexOf("Mediapartners-Google") >= 0);

            if (keep_adsense == KeepAdsenseDirectives.Always || (keep_adsense == KeepAdsenseDirectives.ForGoogleBot && google_bot))
                not_comment_re += "|google_ad_section";

            // The lookbehind keeps comments placed right after a script opening tag.
            not_comment_re += ")).+?-->";
            // Singleline lets .+? cross newlines, so multi-line comments are removed too.
            html = Regex.Replace(html, not_comment_re, "", RegexOptions.Singleline);

            // Strip white space from after selected tags
            html = Regex.Replace(html, @">\s+<(/)?(?=((table)|(tr)|(td)|(div)|(p)|(title)|(link)|(script)|(noscript)|(base)))", "><$1", RegexOptions.IgnoreCase);

            // Strip white space before selected tags
            html = Regex.Replace(html, "(?=((table)|(tr)|(td)|(div)|(p)|(title)|(link)|(script)|(noscript)|(base)))>\\s+<", "><", RegexOptions.IgnoreCase);

            // convert multiple spaces and tabs into single characters
            html = Regex.Replace(html, @"[ \t]{2,}", " ");

            // Convert attribute="simple" to attribute=simple
            html = Regex.Replace(html, "(<[^>]+ [a-zA-Z]+=)([\"'])([A-Za-z0-9_\\\\-]+)\\2", "$1$3");

            // re-remove lines which are entirely whitespace
            html = Regex.Replace(html, @"\s+[\n\r]+\s+", "\n");

            // remove whitespace at the beginning of lines
            html = Regex.Replace(html, @"^\s+", "", RegexOptions.Multiline);
        }

        /// <summary>
        /// All arguments are inserted unencoded, so the caller must encode them.
        /// </summary>
        public static string Tooltip_Span(string span_body, string tooltip_title, string tooltip_text, bool bold, Color? color)
        {
            var style1 = "";
            if (bold)
                style1 = "style='font-weight: bold'";

            var style2 = "";
            if (color.HasValue)
                style2 = "style='color: #" + Color_Triple(color.Value) + "'";

            return StringUtils.Format("<span {} {} x-tooltip-title='{}' x-tooltip-text='{}'>{}</span>", style1, style2, tooltip_title, tooltip_text, span_body);
        }
    }

}
