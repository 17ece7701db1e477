using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;
using CALTERIX;
using CALTERIX.ColorMapper;
using Xunit;

namespace CALTERIX.Tests
{
    public enum Flag { A, B, C, D }

    public class Flags : BitFlagArray<Flag>
    {
        public Flags(byte value) : base(value) { }
        public override bool Reserved(int i) { return i == (int)Flag.D; }
    }

    public class Bits2 : BooleanBitfield
    {
        [Bit(0)] public bool Low;
        [Bit(6)] public bool High;
    }

    public class Record
    {
        public string Name = "";
        public int Count;
    }

    public class Note : EventArgs
    {
        public string Text;
    }

    public class UtilityTests
    {
        static string Temp(string name)
        {
            string dir = Path.Combine(Path.GetTempPath(), "calterix-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return Path.Combine(dir, name);
        }

        [Fact]
        public void Bit_utilities_parse_format_and_check_bytes()
        {
            byte[] bytes = BitUtils.Parse_Hex_Bytes("16 a5-3C,0f", false, false);
            Assert.Equal("0x16A53C0F", BitUtils.Format_Hex(bytes));
            Assert.Equal(0x0Fu, BitUtils.Parse_Hex_Byte("F"));
            Assert.Equal(1, BitUtils.Extract(0x16, 7, 4));
            byte b = 0x16;
            BitUtils.Insert(ref b, 3, 0, 9);
            Assert.Equal(0x19, b);
            Assert.Equal(262UL, BitUtils.Sum_Bytes(bytes));
            // SMBus PEC (CRC-8, poly 0x07): the standard check value of "123456789" is 0xF4
            Assert.Equal(0xF4, BitUtils.SMBus_CRC8(System.Text.Encoding.ASCII.GetBytes("123456789")));
            Assert.Equal(0xB3, BitUtils.SMBus_CRC8(bytes));
            Assert.True(BitUtils.Are_Equal(bytes, (byte[])bytes.Clone()));
            Assert.False(BitUtils.Are_Equal(bytes, new byte[] { 0x16 }));
            Assert.Equal(new byte[] { 1, 3 }, BitUtils.Different_Bytes(new byte[] { 0, 2 }));
            Assert.Equal("0 AB", BitUtils.Format_Hex(HexFormat.MultiLine, new byte[] { 0xAB }));
            Assert.Equal(0x80000000L, BitUtils.To_Int64(new byte[] { 0x00, 0x80, 0x00, 0x00, 0x00 }, 39, 0));
            Assert.Equal(0x1234, BitUtils.To_UInt16(new byte[] { 0x12, 0x34, 0x00, 0x00 }, 31, 16));
        }

        [Fact]
        public void Bad_hex_text_is_rejected()
        {
            Assert.Throws<HexParseException>(() => BitUtils.Parse_Hex_Bytes("12 G4", false, false));
            Assert.Throws<HexParseException>(() => BitUtils.Parse_Hex_Bytes("  ", false, false));
            Assert.Empty(BitUtils.Parse_Hex_Bytes("", true, false));
            Assert.Throws<HexParseException>(() => BitUtils.Parse_Hex_Byte("1234"));
        }

        [Fact]
        public void Flag_arrays_report_set_unreserved_bits_as_text_and_html()
        {
            var bits = new TIBitArray(8, (byte)0x0B);
            Assert.Equal("00001011", bits.ToString(TIBitArray.StringFormat.Binary));
            Assert.Equal(3, bits.Num_On);

            var flags = new Flags(0x0B);
            Assert.True(flags[Flag.B]);
            Assert.Equal("A,B,D", flags.ToString());
            var report = new BitFlagArrayMultiFormatter();
            Assert.Equal("no registers", report.ToString(BitFlagTextMode.Name, " ", "ok"));
            report.Add(flags);
            report.Add(new Flags(0x04), 2);
            Assert.Equal("A B C", report.ToString(BitFlagTextMode.Name, " ", "ok"));
            Assert.Contains("<b>C</b>", report.ToHTML(BitFlagTextMode.Name, 0, "", "ok", Color.Green));
            var clear = new BitFlagArrayMultiFormatter();
            clear.Add(new Flags(0x08));
            Assert.Equal("<font color='#008000'><b>ok</b></font>", clear.ToHTML(BitFlagTextMode.Name, 0, "", "ok", Color.Green));

            Assert.Equal(0x41, new Bits2 { Low = true, High = true }.Encode());
        }

        [Fact]
        public void Lookup_tables_find_nearest_over_under_and_build_tables()
        {
            var t = new NumericLookupTable<string>();
            t.Add(0.5, "low"); t.Add(1.0, "one"); t.Add(2.5, "mid");
            Assert.Equal("mid", t.Find_Nearest(2.0).Tag);
            Assert.Equal("mid", t.Find_Exact_Or_Over(1.2).Tag);
            Assert.Equal("one", t.Find_Exact_Or_Under(1.2).Tag);
            Assert.Null(t.Find_Exact_Or_Over(3));
            Assert.Throws<TIException>(() => t.Add(2.5, "again"));
            // values are kept to 7 significant digits
            t.Add(3.123456789, "pi-ish");
            Assert.Equal(3.123457, t.Find_Nearest(3.1).Value);
            Assert.Equal(6, t.Decimal_Places);

            var bin = new NumericByteLookupTable();
            bin.Add_Binary(0.0, "0b00"); bin.Add_Binary(3.0, "0b10");
            Assert.Equal(2, bin.Find_Nearest(2.0).Tag);
            var bits = new NumericByteLookupTable();
            bits.Add_Bit_Table(1, 10, 1000);
            Assert.Equal(5, bits.Find_Exact(1001).Tag);
            var sign = new NumericByteLookupTable();
            sign.Add_Sign_And_Magnitude(NumericByteLookupTable.SignMode.OneIsNegative, 3, 0.5);
            Assert.Equal(0x06, sign.Find_Exact(-1.0).Tag);
            Assert.Equal(7, sign.Length);

            var ints = new IntNumericLookupTable<string>(0, 100, 25, true);
            Assert.Equal(25, ints.Find_Nearest(23).Value);

            string file = Temp("table.csv");
            t.Write_Table(file, LineOutputFormat.CSV);
            Assert.Equal(new[] { "Index,Encoded,Decoded", "0,low,0.5" }, new[] { File.ReadAllLines(file)[0], File.ReadAllLines(file)[1] });
        }

        [Fact]
        public void Bitmap_colours_are_matched_and_adjusted_in_a_file_and_a_folder()
        {
            string input = Temp("in.png");
            using (var bmp = new Bitmap(2, 2))
            {
                bmp.SetPixel(0, 0, Color.FromArgb(0, 0, 255)); bmp.SetPixel(1, 0, Color.FromArgb(0, 0, 255));
                bmp.SetPixel(0, 1, Color.FromArgb(255, 0, 0)); bmp.SetPixel(1, 1, Color.FromArgb(255, 0, 0));
                bmp.Save(input, ImageFormat.Png);
            }
            var mapper = new BitmapColorMapper(input);
            mapper.Adjust_HSV_By_Delta(200, 260, null, null, null, null, -120, 0, 0);
            Assert.Equal(2, mapper.Match_And_Adjust());
            string output = Temp("out.png");
            mapper.Save(output);
            mapper.Bitmap.Dispose();
            using (var check = new Bitmap(output))
            {
                Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb(), check.GetPixel(0, 0).ToArgb());
                Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), check.GetPixel(0, 1).ToArgb());
            }

            var folder = new BitmapColorMapper();
            folder.Add_Adjustment(new MatchHue(0, 10), new AdjustToFixedHSV(60, null, null));
            var opts = new RecursiveMatchOptions { Input_Folder = Path.GetDirectoryName(input), Search_Pattern = "in.png", Output_Folder = Temp("folder") };
            Assert.Equal(1, folder.Match_And_Adjust_Folder(opts));
            using (var check = new Bitmap(Path.Combine(opts.Output_Folder, "in.png")))
                Assert.Equal(Color.FromArgb(255, 255, 0).ToArgb(), check.GetPixel(0, 1).ToArgb());
            Assert.Throws<Exception>(() => folder.Match_And_Adjust_Folder(new RecursiveMatchOptions { Input_Folder = input + ".none" }));

            var hsv = new ColorRGB(255, 128, 0).ToHSV();
            Assert.Equal("R=255, G=128, B=0", hsv.ToColorRGB().ToString());
            var pink = new ColorRGB(255, 0, 128).ToHSV();
            Assert.Equal(329.9, pink.Hue, 1);
            Assert.Equal(1f, pink.Value);
            Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb(), ColorUtils.Within_Range(Color.Red, Color.Blue, 0.5f).ToArgb());
            Assert.Equal(Color.Blue.ToArgb(), ColorUtils.Within_Range(Color.Red, Color.Blue, 0, 10, 50).ToArgb());
        }

        [Fact]
        public void Xml_serializer_saves_and_restores_encrypted_records()
        {
            string file = Temp("rec.xml");
            var ser = new XmlEasySerializer<Record>(file, "record") { Encryption_Key = "k3y" };
            ser.Save(new Record { Name = "bench", Count = 3 });
            Assert.DoesNotContain("bench", File.ReadAllText(file));
            var back = ser.Restore();
            Assert.Equal("bench", back.Name);
            Assert.Equal(3, back.Count);
            Assert.ThrowsAny<Exception>(() => new XmlEasySerializer<Record>(file) { Encryption_Key = "other" }.Restore());
            Assert.Equal(0, new XmlEasySerializer<Record>(file + ".none").New_Or_Restore().Count);

            var container = new XmlEasySerializerContainer<Record>(Temp("c.xml"), "c");
            container.New_Or_Restore();
            container.DB.Count = 7;
            container.Save();
            var again = new XmlEasySerializerContainer<Record>(container.Default_Filename, "c");
            again.Restore();
            Assert.Equal(7, again.DB.Count);
        }

        [Fact]
        public void Crypto_stream_round_trips_when_disposed_and_a_save_replaces_a_longer_file()
        {
            string file = Temp("data.des");
            foreach (string value in new[] { string.Concat(Enumerable.Range(0, 200).Select(i => Guid.NewGuid())), "payload" })
                using (var enc = EasySymetricCryptoStream.Encrypter("secret", file, true))
                {
                    var w = new StreamWriter(enc.Stream);
                    w.Write(value);
                    w.Flush();
                }
            using (var dec = EasySymetricCryptoStream.Decrypter("secret", file, true))
            {
                Assert.Equal(EasySymetricCryptoStream.ModeID.Decrypt, dec.Mode);
                Assert.Equal("payload", new StreamReader(dec.Stream).ReadToEnd());
            }
        }

        [Fact]
        public void Table_output_writes_tab_csv_html_and_reads_back()
        {
            string csv = Temp("t.csv");
            var o = LineOutput.Create_CSV(csv);
            o.Write_Header("a", "b");
            o.Write_Params("x,y", "say \"hi\"\n");
            o.Close();
            Assert.Equal("\"x,y\",\"say \"\"hi\"\"\"", File.ReadAllLines(csv)[1]);
            var lines = new LineInput(LineOutputFormat.CSV, csv).ReadLines();
            Assert.Equal(new[] { "x,y", "say \"hi\"" }, lines[1].Fields);
            Assert.Equal(new[] { "p", "q" }, LineInput.Split_Tab("p\tq"));
            Assert.Equal(new[] { "a", "", "b" }, LineInput.Split_CSV("a,\"\",b"));
            Assert.Equal(",b", LineOutput.Format_CSV(new[] { "", "b" }));

            var html = new LineOutput(LineOutput.OtherMode.StringBuilder, LineOutputFormat.HTML);
            html.Write_Params(LogMessageType.Error, "bad");
            Assert.Contains("<TR style='background-color:#FF0000; color:#FFFFFF'><TD>bad</TD></TR>", html.ToString());
            Assert.Equal(LineOutputFormat.CSV, LineOutput.Parse_Format_Arg("CSV"));
            Assert.Throws<TIException>(() => LineOutput.Parse_Format_Arg("xls"));
            Assert.Throws<Exception>(() => new LineOutput(LineOutputFormat.Tab).Write("x"));
        }

        [Fact]
        public void Text_and_number_utilities_format_and_convert()
        {
            Assert.Equal("v is FF and 007", StringUtils.Format("{} is {:X2} and {:D3}", "v", 255, 7));
            Assert.Equal("  one two\n  three", new TextBlockFormatter { Max_Line_Length = 12, Indent = "  ", Newline = "\n" }.Format("one two three"));
            var macro = new StringMacro2();
            macro.Add_Macro("N", 3);
            Assert.Equal("3 {x}", macro.Replace_Macros("{N} {{x}}", false));
            Assert.Throws<TIException>(() => macro.Replace_Macros("{N} {M}", false));
            Assert.Equal("b-a", RegexUtils.Replace_Via_Tokens("a b", @"(?<x>\w) (?<y>\w)", "${y}-${x}"));
            Assert.Equal("00:01:01.00", FormatUtils.Timespan(TimeSpan.FromMilliseconds(60999), 2));
            Assert.Equal("00:01:00", FormatUtils.Timespan(TimeSpan.FromMilliseconds(60400), 0));
            Assert.Equal("4.70 kΩ", FormatUtils.Scale(4700, 2, "Ω"));
            Assert.Equal(20, MathUtils2.To_Db(10), 6);
            Assert.Equal(31u, ConvertUtils.To<uint>("0x1F"));
            Assert.Null(ConvertUtils.To<int?>(""));
            Assert.Throws<InvalidOperationException>(() => ConvertUtils.To<uint>("x"));
            Assert.Equal(3, CompareUtils.Max(1, 3, 2));
            var nd = new NullableDoubles(1, null, 5);
            Assert.Equal(3, nd.Average);
            Assert.Equal("12.35 kV", string.Format(new NumberFormatProvider(1000, 2, "kV"), "{0}", 12345.678));
            var range = new UInt32AddressRange("0x200-0x2FF");
            Assert.Equal(256u, range.Size);
            Assert.Throws<TIException>(() => new UInt32AddressRange("0x200"));
            var rec = new Record();
            ReflectionUtils.Set(rec, "Name", "n");
            Assert.Equal("n", ReflectionUtils.Get(rec, "Name"));
            var dict = new TIDictionary<string, int> { { "a", 1 }, { "b", 2 } };
            Assert.Equal("b", dict.Find_First(2));
            Assert.Equal(-1, dict.Value_Or("z", -1));
            var list = new TIList<Cloned> { new Cloned { Label = "x" } };
            var copy = (TIList<Cloned>)list.Clone(CloneMode.Deep);
            Assert.NotSame(list[0], copy[0]);
            Assert.Equal("x", copy[0].Label);
            Assert.Equal("a, ", new TIList<string>("a", null).ToString());
            var ints = new TIList<int> { 1, 2 };
            Assert.True(ints.Replace(2, 5));
            Assert.Equal(5, ints[1]);
            Assert.Equal("abc", Assert.Single(new StringList("abc")));
            string split = new string('a', 2047) + "é";
            Assert.Equal(split, FileUtils.Slurp_Stream(new MemoryStream(System.Text.Encoding.UTF8.GetBytes(split)), System.Text.Encoding.UTF8, false));
            Assert.Equal("1 + 2", new TIStringBuilder("{} + {}", 1, 2).ToString());
            Assert.Equal(EepromData.Format.Cosmac, TIUtils.Parse_Enum<EepromData.Format>(false, "cosmac"));
            Assert.Equal("1.2", TIUtils.Compact_Version(new Version(1, 2, 0, 0)));
            Assert.Equal("1.2.3 [2024-05-01]", TIUtils.Compact_Version_And_Timestamp(new Version(1, 2, 3, 0), new DateTime(2024, 5, 1)));
        }

        public class Cloned : CustomClonableObject
        {
            public string Label;
            protected override void Clone(object original) { Label = ((Cloned)original).Label; }
        }

        [Fact]
        public void Logging_and_messaging_deliver_messages()
        {
            LogMessageEventArgs got = null;
            EventHandler<DeveloperDebug.MessageEventArgs> h = (s, e) => got = e;
            DeveloperDebug.Message += h;
            DeveloperDebug.Log(LogMessageType.Warning, "disk {} full", "C");
            DeveloperDebug.Message -= h;
            Assert.Equal("disk C full", got.Message);
            Assert.Equal(LogMessageType.Warning, got.Type);

            var received = new ManualResetEvent(false);
            string text = null;
            var messenger = new AppMessenger<Note>(Path.GetDirectoryName(Temp("m")));
            messenger.NewMessege += (s, n) => { text = n.Text; received.Set(); };
            messenger.Monitor();
            messenger.Send(new Note { Text = "hello" });
            Assert.True(received.WaitOne(10000));
            Assert.Equal("hello", text);

            Assert.Equal("fallback", Com.Elbetec.AppSettings.GetString("no-such-key", "fallback"));
            Assert.EndsWith("data", Com.Elbetec.App.CombinePath("data"));
            Assert.Equal("Tool ", new TIProgramEngine { Long_Name = "Tool Obfuscated with X" }.Long_Name);
        }
    }
}
