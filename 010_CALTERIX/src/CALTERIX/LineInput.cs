using System;
using System.IO;
using System.Text.RegularExpressions;
using Free.CommandLine;

namespace CALTERIX
{
    /// <summary>
    /// This class deals with a line stream.  The line is split according to the formatting provided in the contructor
    /// and it correctly deals with CSV files with quotes.
    /// </summary>
    public class LineInput
    {
        public class Line
        {
            /// <summary>
            /// the raw line of input before any splitting
            /// </summary>
            public string Text;
            /// <summary>
            /// the list of columns created by splitting Text
            /// </summary>
            public string[] Fields;

            public Line()
            {
            }
            public Line(string orig_line, string[] fields)
            {
                this.Text = orig_line;
                this.Fields = fields;
            }

            public Line(LineOutputFormat format, string orig_line)
            {
                this.Text = orig_line;
                this.Fields = LineInput.Split(format, orig_line);
            }
            public string this[int i]
            {
                get { return this.Fields[i]; }
                set { this.Fields[i] = value; }
            }
            public int Length { get { return this.Fields.Length; } }
        }

        public class Lines : TIList<Line>
        {
            public Line Add(string orig_line, string[] fields)
            {
                Line line = new Line(orig_line, fields);
                Add(line);
                return line;
            }

            public Line Add(LineOutputFormat format, string orig_line)
            {
                Line line = new Line(format, orig_line);
                Add(line);
                return line;
            }
        }

        private StreamReader _Reader;
        private LineOutputFormat _Line_Format;

        public LineOutputFormat Line_Format { get { return _Line_Format; } }
        public StreamReader Reader { get { return _Reader; } }

        public LineInput(LineOutputFormat line_format, string infile)
        {
            _Line_Format= line_format;
            _Reader = new StreamReader(infile);
        }

        public static LineInput.Lines Slurp_String(LineOutputFormat line_format, string buffer)
        {
            LineInput.Lines lines= new LineInput.Lines();
            MatchCollection matches = Regex.Matches(buffer, @"[^\n\r]+");

            foreach (Match _match in matches)
                lines.Add(line_format,_match.Value);

            return lines;
        }

        public LineInput.Line ReadLine()
        {
            LineInput.Line line = new LineInput.Line();

            line.Text = Reader.ReadLine();

            if (line.Text == null) return null;

            if (Line_Format == LineOutputFormat.CSV) line.Fields = Split_CSV(line.Text);
            else line.Fields= Split_Tab(line.Text);

            return line;
        }

        public LineInput.Lines ReadLines()
        {
            LineInput.Lines lines = new Lines();

            while (true)
            {
                LineInput.Line line = ReadLine();
                if (line == null) return lines;

                lines.Add(line);
            }
        }

        public static string[] Split(LineOutputFormat line_format, string line)
        {
            switch (line_format)
            {
                case LineOutputFormat.Tab: return Split_Tab(line);
                case LineOutputFormat.CSV: return Split_CSV(line);
            }

            throw new Exception("unknown LineOutputFormat");
        }
        public static string[] Split_CSV(string line)
        {
            //replace quotes before we start
            line = Regex.Replace(line, "\"\"", "__DQUOTE__");

            //replace commas within quotes, before the delimiter:
            //should be: (?<=(^|,)"[^,"]*),(?=[^"]*"($|,)) but C# doesn't support lookbacks of variable length
            line = Regex.Replace(line, "\"(.+?)\"", delegate(Match m) { return Regex.Replace(m.Result("$1"), ",", "__COMMA__"); });

            //split line into array
            string[] results = line.Split(',');

            //restore quotes and commas
            for (int i = 0; i < results.Length; i++)
            {
                // a field that is only "" is an empty quoted field
                if (results[i] == "__DQUOTE__") results[i] = "";
                results[i] = results[i].Replace("__DQUOTE__", "\"");
                results[i] = results[i].Replace("__COMMA__", ",");
            }

            return results;
        }

        public static string[] Split_Tab(string line)
        {
            return line.Split('\t');
        }
        public virtual void Close()
        {
            if (Reader != null)
            {
                Reader.Close();
                Reader.Dispose();

                _Reader = null;
            }
        }
    }
}
