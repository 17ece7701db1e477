using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using CALTERIX;
using CALTERIX.ColorMapper;

namespace CALTERIXExample
{
    /// <summary>Flags used by the bits job.</summary>
    public enum StatusFlag { Busy, Off, Fault, Overtemp, Low_Input, Cml, Unknown, Reserved }

    /// <summary>A status register: every bit but the last is reported (TIBitArray counts bits as reserved unless told).</summary>
    public class StatusFlags : BitFlagArray<StatusFlag>
    {
        public StatusFlags(byte value) : base(value) { }
        public override bool Reserved(int i) { return i == (int)StatusFlag.Reserved; }
    }

    /// <summary>A two-bit field set used by the bits job.</summary>
    public class PowerBits : BooleanBitfield
    {
        [Bit(0)] public bool Enable;
        [Bit(3)] public bool Fault;
    }

    /// <summary>A settings record saved by the xml job.</summary>
    public class Settings
    {
        public string Name = "";
        public int Count;
        public List<double> Values = new List<double>();
    }

    /// <summary>A message sent by the log job.</summary>
    public class Note : EventArgs
    {
        public string Text;
    }

    static partial class Program
    {
        static partial void Register_Utility_Jobs()
        {
            Add_Job("bits", "<hex bytes>  parse/format hex, bit fields, CRC-8 PEC, sums, flag reports", Bits_Job);
            Add_Job("lookup", "<value>  numeric lookup tables: nearest, over/under, binary, bit and sign tables", Lookup_Job);
            Add_Job("color", "<png or folder> [out]  bitmap colour mapping (made image if none given)", Color_Job);
            Add_Job("xml", "<file> [key]  XmlEasySerializer save/restore (encrypted with key), crypto stream", Xml_Job);
            Add_Job("table", "<file> <field...>  LineOutput tab/CSV/HTML to files and stdout, LineInput", Table_Job);
            Add_Job("text", "<text>  string, format, macro, regex, HTML, number and reflection utilities", Text_Job);
            Add_Job("log", "<folder>  DeveloperDebug, AppMessenger, TIProgramEngine, App/AppSettings", Log_Job);
        }

        static void Bits_Job(string[] args)
        {
            string hex = args.Length > 0 ? string.Join(" ", args) : "16 A5 3C 0F";
            byte[] bytes = BitUtils.Parse_Hex_Bytes(hex, false, false);
            Console.WriteLine("bytes:        " + BitUtils.Format_Hex(bytes));
            Console.WriteLine("compact:      " + BitUtils.Format_Hex(HexFormat.CompactUpper, bytes));
            Console.WriteLine("binary[0]:    " + BitUtils.Format_Binary(bytes[0]));
            Console.WriteLine("bits 7..4[0]: 0x{0:X}", BitUtils.Extract(bytes[0], 7, 4));
            byte b = bytes[0];
            BitUtils.Insert(ref b, 3, 0, 0x9);
            Console.WriteLine("insert 9 into bits 3..0 of [0]: 0x{0:X2}", b);
            Console.WriteLine("uint16 of [0..1]: 0x{0:X4}", BitUtils.To_UInt16(bytes[0], bytes.Length > 1 ? bytes[1] : (byte)0));
            Console.WriteLine("sum:          " + BitUtils.Sum_Bytes(bytes));
            Console.WriteLine("SMBus PEC:    0x{0:X2}", BitUtils.SMBus_CRC8(bytes));
            Console.WriteLine("ASCII:        " + BitUtils.ASCII_Dump(bytes));

            var bits = new TIBitArray(8, bytes[0]);
            Console.WriteLine("TIBitArray:   {0} set={1} on={2}", bits.ToString(TIBitArray.StringFormat.Binary), bits.Indexes_That_Are_Set(), bits.Num_On);

            var flags = new StatusFlags(bytes[0]);
            Console.WriteLine("flags:        " + flags.ToString(BitFlagTextMode.Name, ", ", "OK"));
            var multi = new BitFlagArrayMultiFormatter();
            multi.Add(flags);
            if (bytes.Length > 1) multi.Add(new StatusFlags(bytes[1]), 0, 2);
            Console.WriteLine("report text:  " + multi.ToString(BitFlagTextMode.Name, " | ", "all clear"));
            Console.WriteLine("report HTML:  " + multi.ToHTML(BitFlagTextMode.Name, 0, " ", "all clear", Color.Green));

            var power = new PowerBits { Enable = BitUtils.Is_Bit_Set(bytes[0], 0), Fault = BitUtils.Is_Bit_Set(bytes[0], 3) };
            Console.WriteLine("bitfield:     0x{0:X2}", power.Encode());
        }

        static void Lookup_Job(string[] args)
        {
            double value = double.Parse(Arg(args, 0, "2.3"), System.Globalization.CultureInfo.InvariantCulture);
            var table = new NumericLookupTable<string>();
            foreach (var kv in new[] { (0.5, "low"), (1.0, "one"), (2.5, "mid"), (5.0, "high") })
                table.Add(kv.Item1, kv.Item2);
            Console.WriteLine("table:          " + table.ToDetailedString());
            Console.WriteLine("nearest {0}:   {1}", value, table.Find_Nearest(value));
            Console.WriteLine("exact-or-over:  {0}", table.Find_Exact_Or_Over(value));
            Console.WriteLine("exact-or-under: {0}", table.Find_Exact_Or_Under(value));

            var bin = new NumericByteLookupTable();
            bin.Add_Binary(0.0, "0b00");
            bin.Add_Binary(1.5, "0b01");
            bin.Add_Binary(3.0, "0b10");
            Console.WriteLine("binary nearest: " + bin.Format_Tag(bin.Find_Nearest(value).Tag));

            var bits = new NumericByteLookupTable();
            bits.Add_Bit_Table(1, 10, 1000);
            Console.WriteLine("bit table:      " + bits.ToDetailedString());

            var sign = new NumericByteLookupTable();
            sign.Add_Sign_And_Magnitude(NumericByteLookupTable.SignMode.OneIsNegative, 3, 0.5);
            Console.WriteLine("sign/magnitude: " + sign.ToDetailedString());
            Console.WriteLine("tag of {0}:  {1}", -value, sign.Format_Tag(sign.Find_Nearest(-value).Tag));

            var ints = new IntNumericLookupTable<string>(0, 100, 25, true);
            Console.WriteLine("int nearest {0}: {1}", (int)Math.Round(value * 10), ints.Find_Nearest((int)Math.Round(value * 10)));
            Console.WriteLine("written table:");
            table.Write_Table(new LineOutput("-", LineOutputFormat.Tab) { Auto_Flush = true }, true);
        }

        static void Color_Job(string[] args)
        {
            string input = Arg(args, 0, null);
            string work = Path.Combine(Path.GetTempPath(), "calterix-color");
            if (input == null)
            {
                Directory.CreateDirectory(Path.Combine(work, "in"));
                input = Path.Combine(work, "in", "made.png");
                using (var bmp = new Bitmap(4, 2))
                {
                    for (int x = 0; x < 4; x++)
                    {
                        bmp.SetPixel(x, 0, Color.FromArgb(255, 0, 0));
                        bmp.SetPixel(x, 1, Color.FromArgb(0, 0, 255));
                    }
                    bmp.Save(input, ImageFormat.Png);
                }
                Console.WriteLine("made " + input + " (top row red, bottom row blue)");
            }
            string output = Arg(args, 1, Path.Combine(work, "out"));

            var rgb = new ColorRGB(255, 128, 0);
            var hsv = rgb.ToHSV();
            Console.WriteLine("ColorDriver: {0} -> {1} -> {2}", rgb, hsv, hsv.ToColorRGB());
            Console.WriteLine("ColorUtils.Within_Range(red, blue, 50%): {0}", ColorUtils.Within_Range(Color.Red, Color.Blue, 0.5f));

            if (Directory.Exists(input))
            {
                var folder_mapper = new BitmapColorMapper();
                folder_mapper.Adjust_HSV_By_Delta(200, 260, null, null, null, null, -120, 0, 0);
                var options = new RecursiveMatchOptions { Input_Folder = input, Output_Folder = output };
                Console.WriteLine("folder: {0} file(s) with blue turned green into {1}", folder_mapper.Match_And_Adjust_Folder(options), output);
                return;
            }

            var mapper = new BitmapColorMapper(input);
            // Blue hues (200-260) turn green: 240 - 120 = 120.
            mapper.Adjust_HSV_By_Delta(200, 260, null, null, null, null, -120, 0, 0);
            int changed = mapper.Match_And_Adjust();
            Directory.CreateDirectory(output);
            string outfile = Path.Combine(output, Path.GetFileName(input));
            mapper.Save(outfile);
            mapper.Bitmap.Dispose();
            Console.WriteLine("file: {0} pixels changed, saved {1}", changed, outfile);
            using (var check = new Bitmap(outfile))
                Console.WriteLine("pixel (0,{0}) now {1}", check.Height - 1, check.GetPixel(0, check.Height - 1));

            var folder = new BitmapColorMapper();
            folder.Add_Adjustment(new MatchHue(0, 10), new AdjustToFixedHSV(60, null, null));
            var opts = new RecursiveMatchOptions { Input_Folder = Path.GetDirectoryName(Path.GetFullPath(input)), Search_Pattern = Path.GetFileName(input), Search_Recursively = false, Output_Folder = output + "-folder", Make_Output_Folder_Unique = true };
            int files = folder.Match_And_Adjust_Folder(opts);
            Console.WriteLine("folder: {0} file(s) with red turned yellow into {1}", files, opts.Actual_Output_Folder ?? opts.Output_Folder);
        }

        static void Xml_Job(string[] args)
        {
            string file = Arg(args, 0, Path.Combine(Path.GetTempPath(), "calterix-settings.xml"));
            string key = Arg(args, 1, "");
            var settings = new Settings { Name = "bench", Count = 3, Values = { 1.5, 2.25, -7 } };
            var ser = new XmlEasySerializer<Settings>(file, "example settings") { Encryption_Key = key };
            ser.Save(settings);
            Console.WriteLine("saved {0} ({1} bytes, {2})", file, new FileInfo(file).Length, key == "" ? "clear text" : "encrypted");
            Settings back = ser.Restore();
            Console.WriteLine("restored: Name={0} Count={1} Values={2}", back.Name, back.Count, string.Join(",", back.Values));
            var fresh = new XmlEasySerializer<Settings>(file + ".missing") { Encryption_Key = key }.New_Or_Restore();
            Console.WriteLine("new-or-restore of a missing file: Name='{0}' Count={1}", fresh.Name, fresh.Count);

            var container = new XmlEasySerializerContainer<Settings>(file + ".container", "container");
            container.New_Or_Restore();
            container.DB.Count++;
            container.Save();
            Console.WriteLine("container count now {0}", container.DB.Count);

            string crypt = file + ".des";
            using (var enc = EasySymetricCryptoStream.Encrypter(key == "" ? "secret" : key, crypt, true))
            {
                var w = new StreamWriter(enc.Stream);
                w.Write("round trip through DES and gzip");
                w.Flush();
            }
            using (var dec = EasySymetricCryptoStream.Decrypter(key == "" ? "secret" : key, crypt, true))
                Console.WriteLine("crypto stream: '{0}'", new StreamReader(dec.Stream).ReadToEnd());
        }

        static void Table_Job(string[] args)
        {
            string file = Arg(args, 0, Path.Combine(Path.GetTempPath(), "calterix-table"));
            string[] fields = args.Length > 1 ? args.Skip(1).ToArray() : new[] { "a,b", "say \"hi\"", "42" };
            foreach (LineOutputFormat format in new[] { LineOutputFormat.Tab, LineOutputFormat.CSV, LineOutputFormat.HTML })
            {
                string path = file + "." + LineOutput.Format2Ext(format);
                var output = new LineOutput(path, format);
                output.Write_Header("col1", "col2", "col3");
                output.Write_List(fields);
                output.Write_Params(LogMessageType.Error, "x", "y", "z");
                output.Close();
                Console.WriteLine("--- {0}:", path);
                Console.Write(File.ReadAllText(path));
                if (format != LineOutputFormat.HTML)
                {
                    var input = new LineInput(format, path);
                    foreach (LineInput.Line line in input.ReadLines())
                        Console.WriteLine("  read back: [{0}]", string.Join("|", line.Fields));
                    input.Close();
                }
            }
            Console.WriteLine("--- stdout (CSV):");
            var stdout = new LineOutput("-", LineOutputFormat.CSV);
            stdout.Write_List(fields);
            stdout.Flush();
        }

        static void Text_Job(string[] args)
        {
            string text = args.Length > 0 ? string.Join(" ", args) : "The quick brown fox jumps over the lazy dog near 0x200-0x2FF";
            Console.WriteLine(StringUtils.Format("Format: {} has {:D3} chars, first 0x{:X2}", "input", text.Length, (int)text[0]));
            Console.WriteLine("TextBlockFormatter:\n" + new TextBlockFormatter { Max_Line_Length = 20, Indent = "  " }.Format(text));
            var macro = new StringMacro2();
            macro.Add_Macro("WORDS", text.Split(' ').Length);
            Console.WriteLine("StringMacro2: " + macro.Replace_Macros("{WORDS} words, {{literal}}", false));
            Console.WriteLine("RegexUtils: " + RegexUtils.Replace_Via_Tokens(text, @"(?<first>\w+) (?<second>\w+)", "${second}-${first}"));
            var html = new EasyHtml { Auto_Escape = true };
            html.Add_Para(text + " <&>");
            html.Begin_List();
            foreach (string w in text.Split(' ')) if (w.Length > 4) html.Add_List_Item(w);
            html.End_List();
            Console.WriteLine("EasyHtml: " + html);
            Console.WriteLine("FormatUtils: {0} | {1} | {2} | {3}", FormatUtils.Scale(text.Length * 1000.0, 2, "Hz"), FormatUtils.Scientific(text.Length / 7.0, 3),
                FormatUtils.Timespan(TimeSpan.FromSeconds(text.Length + 0.999), 2), FormatUtils.Number(null));
            Console.WriteLine("MathUtils2: dB({0})={1:F3}, decades={2}, parallel={3:F3}", text.Length, MathUtils2.To_Db(text.Length),
                string.Join(",", MathUtils2.Log10_Distributed_Via_Size(1, 1000, 4)), MathUtils2.Parallel_Sum(10, 10, 5));
            Console.WriteLine("ConvertUtils: {0} {1} {2}", ConvertUtils.To<uint>("0x1F"), ConvertUtils.To<int?>("") == null, ConvertUtils.To<double>("2.5"));
            Console.WriteLine("CompareUtils: max={0} min={1}", CompareUtils.Max(text.Split(' ')), CompareUtils.Min(3, 1, 2));
            var nd = new NullableDoubles(1, null, 4, null, 10);
            Console.WriteLine("NullableDoubles: sum={0} avg={1} nulls={2}", nd.Sum, nd.Average, nd.Num_Null);
            Console.WriteLine("NumberFormatProvider: " + string.Format(new NumberFormatProvider(1000, 2, "kV"), "{0}", 12345.678));
            Match m = Regex.Match(text, @"0x[0-9A-Fa-f]+-0x[0-9A-Fa-f]+");
            var range = new UInt32AddressRange(m.Success ? m.Value : "0x100-0x1FF");
            Console.WriteLine("UInt32AddressRange: {0} size={1} has 0x250: {2}", range, range.Size, range.Is_Valid_Address(0x250));
            var s = new Settings();
            ReflectionUtils.Set(s, "Name", text.Split(' ')[0]);
            Console.WriteLine("ReflectionUtils: Name={0} type of Count={1}", ReflectionUtils.Get(s, "Name"), ReflectionUtils.Member_Type(s, "Count"));
            var dict = new TIDictionary<string, int>();
            foreach (string w in text.Split(' ')) dict[w] = w.Length;
            Console.WriteLine("TIDictionary: words of length 5: {0}; 'none' -> {1}", string.Join(",", dict.Find(5)), dict.Value_Or("none", -1));
            var list = new TIList<string>();
            list.AddRange(text.Split(' '));
            Console.WriteLine("TIList: {0} items, copy equal: {1}", list.Count, TIUtils.Are_Lists_Equal(list, list.Copy()));
            var sb = new TIStringBuilder("{} + {}", 1, 2);
            sb.Append(" = {}", 3);
            Console.WriteLine("TIStringBuilder: " + sb);
            var clone = (Cloned)new Cloned { Label = text.Split(' ')[0] }.Clone();
            Console.WriteLine("CustomClonableObject: clone label {0}", clone.Label);
        }

        class Cloned : CustomClonableObject
        {
            public string Label;
            protected override void Clone(object original) { Label = ((Cloned)original).Label; }
        }

        static void Log_Job(string[] args)
        {
            string folder = Arg(args, 0, Path.Combine(Path.GetTempPath(), "calterix-messages"));
            DeveloperDebug.Message += (s, e) => Console.WriteLine("DeveloperDebug event: [{0}] {1}", e.Type, e.Message);
            DeveloperDebug.Log(LogMessageType.Warning, "disk {} is {}% full", "C", 93);

            var received = new ManualResetEvent(false);
            var messenger = new AppMessenger<Note>(folder);
            messenger.NewMessege += (s, n) => { Console.WriteLine("AppMessenger received: " + n.Text); received.Set(); };
            messenger.MonitorError += (s, e) => Console.WriteLine("AppMessenger error: " + e.Msg);
            messenger.Monitor();
            messenger.Send(new Note { Text = "hello through " + folder });
            Console.WriteLine("AppMessenger delivered: {0}", received.WaitOne(5000));

            var engine = new TIProgramEngine();
            Console.WriteLine("TIProgramEngine: {0} | {1} | {2}", engine.Short_App_Name_With_Version_And_Timestamp, engine.Verson_And_Timestamp, engine.Assembly_Title);
            Console.WriteLine("App.TopPath: {0}; CombinePath(\"data\"): {1}", Com.Elbetec.App.TopPath(), Com.Elbetec.App.CombinePath("data"));
            Console.WriteLine("AppSettings: greeting={0} retries={1} missing={2}", Com.Elbetec.AppSettings.GetString("greeting", "(none)"),
                Com.Elbetec.AppSettings.GetInteger("retries", -1), Com.Elbetec.AppSettings.GetDouble("missing", 1.5));
        }
    }
}
