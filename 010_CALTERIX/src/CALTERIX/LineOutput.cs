/*
 * Writes rows of fields as tab-separated text, CSV or an HTML table to a file, standard output,
 * standard error or an in-memory StringBuilder. Constructors that pick a destination call
 * Constructed, which for HTML writes a style block and an opening TABLE tag; Close writes the
 * closing tag and closes the stream. Each row method passes its fields through Format, which
 * records the column count and dispatches on Line_Format, then through Write_Real, which sends the
 * line to whichever destination is set. The colour and bold state set by the row methods is read
 * only by the HTML formatter.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Text.RegularExpressions;
using System.Drawing;

namespace CALTERIX
{
    public class LineOutput
    {
        public StreamWriter Writer { get; private set; }
        /// <summary>
        /// When true, every line written to Writer is flushed at once; it has no effect on the
        /// StringBuilder destination.
        /// </summary>
        public bool Auto_Flush;
        private LineOutputFormat _Line_Format;
        public LineOutputFormat Line_Format { get { return _Line_Format; } }
        private bool _Closed;
        public bool Closed { get { return _Closed; } }
        private StringBuilder _String_Builder;
        public StringBuilder String_Builder { get { return _String_Builder; }  }
        /// <summary>
        /// Set by each instance Format call to the field count of the last row; Write_Span uses it
        /// as the HTML colspan, so it is 0 before any row has been formatted.
        /// </summary>
        public int Num_Cols { get; protected set; }
        private string Outfile;
        /// <summary>
        /// Zero-based column indexes whose HTML cells are wrapped in nobr; read only once, when the
        /// first HTML cell is formatted.
        /// </summary>
        public int[] Html_Nobreak_Columns = new int[] { }; // zero based
        private Color? FG_Color;
        private Color? BG_Color;
        private bool Bold;
        /// <summary>
        /// Lookup built lazily from Html_Nobreak_Columns; once built it is not refreshed, so later
        /// changes to the array have no effect.
        /// </summary>
        private TIDictionary<int, bool> Html_Nobreak_Columns_Map;

        /// <summary>
        /// Sets only the format: no destination is opened and Constructed is not called, so
        /// Write_Real throws on any write through an instance made this way.
        /// </summary>
        public LineOutput(LineOutputFormat line_format)
        {
            _Line_Format = line_format;
        }

        /// <summary>
        /// Defaults the file encoding to ASCII.
        /// </summary>
        public LineOutput(String outfile, LineOutputFormat line_format, bool append)
            : this(outfile, line_format, Encoding.ASCII, append)
        { }

        public LineOutput(string outfile, LineOutputFormat line_format, Encoding file_encoding)
            : this(outfile, line_format, file_encoding, false)
        { }
        public LineOutput(string outfile, LineOutputFormat line_format, Encoding file_encoding, bool append)
            : this(line_format)
        {
            // The name "-" selects standard output instead of a file path.
            if (outfile == "-")
            {
                Open_Stdout();
                Outfile = "Stdout";
            }
            else
            {
                Outfile = outfile;
                // With append false an existing file is overwritten.
                Writer = new StreamWriter(outfile, append, file_encoding);
            }
            Constructed();
        }
        public LineOutput(String outfile, LineOutputFormat line_format)
            : this(outfile, line_format, false)
        {
        }
        /// <summary>
        /// Opens a non-file destination; the StringBuilder mode keeps all output in memory,
        /// returned later by ToString.
        /// </summary>
        public LineOutput(OtherMode other_mode, LineOutputFormat line_format)
            : this(line_format)
        {
            switch (other_mode)
            {
                case OtherMode.Stderr:
                    Outfile = "Stderr";
                    Writer = new StreamWriter(Console.OpenStandardError());
                    break;
                case OtherMode.Stdout:
                    Outfile = "Stdout";
                    Open_Stdout();
                    break;
                case OtherMode.StringBuilder:
                    Outfile = "StringBuilder";
                    _String_Builder = new StringBuilder();
                    break;
                default:
                    throw new Exception("unknown OtherMode");
            }

            Constructed();
        }
        public static LineOutput Create_CSV(string outfile)
        {
            return new LineOutput(outfile, LineOutputFormat.CSV);
        }
        public static LineOutput Create_HTML(string outfile)
        {
            return new LineOutput(outfile, LineOutputFormat.HTML);
        }
        public static LineOutput Create_Tab(string outfile)
        {
            return new LineOutput(outfile, LineOutputFormat.Tab);
        }

        public enum OtherMode
        {
            StringBuilder,
            Stdout,
            Stderr
        }

        public virtual void Write_Header(IList fields)
        {
            // Header rows set Bold, which only the HTML formatter renders.
            Bold = true;
            Write_Real(Format(fields));
        }

        public virtual void Write_Header(params object[] fields)
        {
            Write_Header((IList)fields);
        }
        public virtual void Write_List(IList fields)
        {
            // Plain rows clear any colour and bold left over from earlier rows.
            BG_Color = FG_Color = null;
            Bold = false;
            Write_Real(Format(fields));
        }
        public virtual void Write_List(LogMessageType msg_type, IList fields)
        {
            // Colours come from the MessageTypeInfo entry for the message type.
            var info = MessageTypeInfo.Info[msg_type];
            FG_Color = info.FG_Color;
            BG_Color = info.BG_Color;
            Bold = false;
            Write_Real(Format(fields));
        }
        public virtual void Write_List(Color fg_color, Color bg_color, IList fields)
        {
            FG_Color = fg_color;
            BG_Color = bg_color;
            Bold = false;
            Write_Real(Format(fields));
        }

        public virtual void Write_Params(params object[] fields)
        {
            Write_List((IList)fields);
        }
        public virtual void Write_Params(LogMessageType msg_type, params object[] fields)
        {
            Write_List(msg_type, (IList)fields);
        }

        public void Write_Span(string text)
        {
            // In HTML the text becomes one bold cell spanning Num_Cols columns, the column count
            // of the last formatted row; other formats write the text unchanged.
            if (Line_Format == LineOutputFormat.HTML)
                Write_Real(String.Format("<tr><td colspan={0}><b>{1}</b></td></tr>", Num_Cols, text));
            else
                Write_Real(text);
        }
        public virtual void Write_Params(Color fg_color, Color bg_color, params object[] fields)
        {
            Write_List(fg_color, bg_color, (IList)fields);
        }

        public void Write(string format, params object[] args)
        {
            Write_Real(StringUtils.Format(format, args));
        }

        public virtual string Transform(LineOutputFormat format, int field_index, string field)
        {
            if (format == LineOutputFormat.HTML)
                return field;

            // csv and tab must not have eol or nl terminators
            field = Regex.Replace(field, @"[\n\r]*$", String.Empty);
            // csv and tab must not have internal nl newlines
            field = Regex.Replace(field, @"[\n\r]+", "; ");
            return field;
        }

        /// <summary>
        /// HTML fields pass through unchanged. For Tab and CSV, trailing CR and LF characters are
        /// removed and each remaining run of them becomes "; ", so "a\r\nb\n" becomes "a; b" and
        /// every field stays on one line.
        /// </summary>
        public static string Transform(LineOutputFormat format, string field)
        {
            if (format == LineOutputFormat.HTML)
                return field;

            // csv and tab must not have eol or nl terminators
            field = Regex.Replace(field, @"[\n\r]*$", String.Empty);
            // csv and tab must not have internal nl newlines
            field = Regex.Replace(field, @"[\n\r]+", "; ");
            return field;
        }

        public virtual void Close()
        {
            // The closing TABLE tag is written before the writer is closed; for the StringBuilder
            // destination it is appended to the text.
            if (Line_Format == LineOutputFormat.HTML)
                Write_Real("</TABLE>");

            // The Closed flag keeps Writer from being closed and disposed a second time.
            if ((Writer != null) && (!Closed))
            {
                Writer.Close();
                Writer.Dispose();
                _Closed = true;
            }
        }
        public virtual void Flush()
        {
            if (Writer != null)
                Writer.Flush();
        }

        public static LineOutputFormat Parse_Format_Arg(String line_output_format)
        {
            // Matching ignores case, so "HTML" and "html" both give HTML; any other value throws a
            // TIException naming it.
            switch (line_output_format.ToLower())
            {
                case "tab":
                    return LineOutputFormat.Tab;
                case "csv":
                    return LineOutputFormat.CSV;
                case "html":
                    return LineOutputFormat.HTML;
                default:
                    throw new TIException("'{}' is not a known output format", line_output_format);
            }
        }

        /// <summary>
        /// Only Tab and CSV have a separator; HTML falls to the default and throws.
        /// </summary>
        public static string Sep(LineOutputFormat format)
        {
            switch (format)
            {
                case LineOutputFormat.Tab:
                    return "\t";
                case LineOutputFormat.CSV:
                    return ",";
                default:
                    throw new Exception("unknown LineOutputFormat");
            }
        }

        public static LineOutputFormat Parse_Format_Arg_With_Die(String line_output_format)
        {
            try
            {
                return Parse_Format_Arg(line_output_format);
            }
            catch (Exception e)
            {
                // Reports the parse error through CDie; the return after it only gives the method
                // a value on this path.
                Com.Elbetec.ConsoleApp.CDie(e.Message);
                return LineOutputFormat.Tab; // never gets here
            }
        }

        public virtual string Format(params object[] fields)
        {
            return Format((IList)fields);
        }
        public virtual string Format(IList fields)
        {
            // Records the column count before formatting so Write_Span can size its HTML colspan.
            this.Num_Cols = fields.Count;
            switch (Line_Format)
            {
                case LineOutputFormat.Tab:
                    return Format_Tab(fields);
                case LineOutputFormat.CSV:
                    return Format_CSV(fields);
                case LineOutputFormat.HTML:
                    return Format_HTML(fields);
                default:
                    throw new Exception("unknown LineOutputFormat");
            }
        }

        /// <summary>
        /// The static form has no HTML case because HTML output needs the instance's colour, bold
        /// and nobr state.
        /// </summary>
        public static string Format(LineOutputFormat line_format, IList fields)
        {
            switch (line_format)
            {
                case LineOutputFormat.Tab:
                    return Format_Tab(fields);
                case LineOutputFormat.CSV:
                    return Format_CSV(fields);
                default:
                    throw new Exception("unknown LineOutputFormat");
            }
        }

        public string Format_Tab(params object[] fields)
        {
            return Format_Tab((IList)fields);
        }
        public static string Format_Tab(IList fields)
        {
            return StringUtils.Join("\t", Transform(LineOutputFormat.Tab, fields));
        }
        public string Format_CSV(params object[] fields)
        {
            return Format_CSV((IList)fields);
        }
        /// <summary>
        /// After Transform, a field containing a comma or double quote is wrapped in quotes with
        /// inner quotes doubled, so say "hi", ok becomes "say ""hi"", ok". Other fields, including
        /// nulls turned into empty strings, are written bare.
        /// </summary>
        public static string Format_CSV(IList fields)
        {
            var transf = Transform(LineOutputFormat.CSV, fields);
            var quoted = new string[transf.Length];
            for (int i = 0; i < transf.Length; i++)
            {
                var f = transf[i] ?? String.Empty;
                quoted[i] =
                    (f.Contains(",") || f.Contains("\""))
                    ? "\"" + f.Replace("\"", "\"\"") + "\""
                    : f;
            }
            return StringUtils.Join(",", quoted);
        }

        public override string ToString()
        {
            if (String_Builder != null)
                return String_Builder.ToString();
            else
                return "Writing to " + Outfile;
        }

        /// <summary>
        /// Maps a format to a file extension; Tab output uses txt.
        /// </summary>
        public static string Format2Ext(LineOutputFormat format)
        {
            switch (format)
            {
                case LineOutputFormat.CSV:
                    return "csv";
                case LineOutputFormat.Tab:
                    return "txt";
                case LineOutputFormat.HTML:
                    return "html";
                default:
                    throw new Exception("unknown LineOutputFormat");
            }
        }

        private void Open_Stdout()
        {
            Writer = new StreamWriter(Console.OpenStandardOutput());
        }

        /// <summary>
        /// Null fields become empty strings and every other field is converted with ToString before
        /// the per-format transform.
        /// </summary>
        private static string[] Transform(LineOutputFormat format, IList fields)
        {
            string[] answer = new string[fields.Count];
            for (int i = 0; i < fields.Count; i++)
            {
                var field = (fields[i] == null) ? String.Empty : fields[i].ToString();
                answer[i] = Transform(format, field);
            }

            return answer;
        }

        private string Format_HTML(IList fields)
        {
            var sb = new TIStringBuilder();
            sb.Append("<TR");
            // Inline colours are added only when a foreground colour is set, and then the
            // background colour is read as well.
            if (FG_Color != null)
                sb.Append(" style='background-color:#{}; color:#{}'", Com.Elbetec.HTMLUtils.Color_Triple(BG_Color.Value), Com.Elbetec.HTMLUtils.Color_Triple(FG_Color.Value));
            sb.Append(">");
            int j = 0;
            foreach (var f in Transform(LineOutputFormat.HTML, fields))
            {
                // The nobr lookup is built on the first cell and reused for every later cell and
                // row.
                if (Html_Nobreak_Columns_Map == null)
                {
                    Html_Nobreak_Columns_Map = new TIDictionary<int, bool>();
                    foreach (int i in Html_Nobreak_Columns)
                        Html_Nobreak_Columns_Map[i] = true;
                }
                sb.Append("<TD>");
                if (Html_Nobreak_Columns_Map.ContainsKey(j))
                    sb.Append("<nobr>");
                if (Bold)
                    sb.Append("<B>");
                sb.Append("{}", f);
                if (Bold)
                    sb.Append("</B>");
                if (Html_Nobreak_Columns_Map.ContainsKey(j))
                    sb.Append("</nobr>");
                sb.Append("</TD>");
                j++;
            }
            sb.Append("</TR>");

            return sb.ToString();
        }

        private void Write_Real(string text)
        {
            // The StringBuilder destination takes precedence over Writer; an instance with neither
            // throws here.
            if (String_Builder != null)
            {
                String_Builder.AppendLine(text);
            }
            else if (Writer != null)
            {
                Writer.WriteLine(text);
                if (Auto_Flush)
                    Writer.Flush();
            }
            else
            {
                throw new Exception("this LineOutput is not configured to write");
            }
        }

        private void Constructed()
        {
            // HTML output starts with a style block and an open TABLE that Close ends.
            if (Line_Format == LineOutputFormat.HTML)
                Write_Real(@"
<style type='text/css'>
TABLE { font-family: Tahoma; font-size: 8.25pt; }
TD { padding-right:5px; vertical-align:top;}
A:link,A:visited { color: #1D4590; }
A.active, A:hover { color: #0000DD; } 
</style>
<TABLE cellpadding=3 cellspacing=0 border=1>");
        }
    }
}
