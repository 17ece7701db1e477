/*
 * Holds memory-image data as a list of Blocks, each a start address plus nullable bytes, and
 * converts it to and from hex file formats through the external command-line tool named by
 * Cat_EXE. Reading goes through Construct: the format is passed in or detected from the file's
 * first line, most formats are first converted by the tool into Cosmac text, and a Parser fills a
 * ReadCache that Populate turns into one Block per run of consecutive addresses. Writing runs the
 * other way: Write sorts the blocks, checks that none overlap, writes them as Cosmac rows of up to
 * 16 bytes, and has the tool convert that temp file to the requested format. Lookups, sums, edits
 * and Compare work by address, with a missing byte shown as null. Run_Cat and Wrap_Exception share
 * the Stderr buffer, so a failure message carries the tool's error output from the latest run.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;

using Com.Elbetec;

namespace CALTERIX
{
    /// <summary>
    /// Each element covers one contiguous address span; there may be gaps between spans, and null
    /// slots inside a Block mark addresses in its span that hold no data.
    /// </summary>
    public class EepromData : TIList<EepromData.Block>
    {
        #region Additional Public Interface
        /// <summary>
        /// Executable file name that Run_Cat appends to Tools_Dir; it is static, so a change
        /// affects every instance.
        /// </summary>
        public static string Cat_EXE = "srec_cat.exe";

        /// <summary>
        /// Set by Construct to the format used for reading, whether passed in or detected; it stays
        /// null when a Parser was supplied or the object was built in memory.
        /// </summary>
        public Nullable<Format> Format_If_Read;

        /// <summary>
        /// Used in Compare's difference messages; when empty or whitespace, Compare uses "data1" or
        /// "data2" instead.
        /// </summary>
        public string Label;

        // where srec_cat.exe is located
        public static string Tools_Dir;

        /// <summary>
        /// Reset by each Run_Cat call and filled line by line from the tool's stderr, so
        /// Wrap_Exception reports only the latest run's output; it is null until the first run.
        /// </summary>
        private TIStringBuilder Stderr; // where we dump stderr to while running Run_Cat()

        /// <summary>
        /// Parse_Format_Arg and Format_To_Extension map file extensions to these values, and
        /// Format2Arg maps them to the names passed to the tool; Bin has no tool name and is read
        /// straight from the raw file bytes.
        /// </summary>
        [Serializable]
        public enum Format { SREC, UCD9125SREC, Intel, TektronixExtended, TektronixExtendedBroken, HexDump, Cosmac, Bin }

        /// <summary>
        /// The three special spellings are matched case-insensitively and are the extensions
        /// Format_To_Extension produces, so "HEX" yields Intel and "x0" yields
        /// TektronixExtendedBroken. Any other text goes to the generic enum parse, and any failure
        /// there becomes a TIException naming the text.
        /// </summary>
        public static Format Parse_Format_Arg(string format)
        {
            if (format.ToLower() == "x0")
                return Format.TektronixExtendedBroken;

            if (format.ToLower() == "srec")
                return Format.SREC;

            if (format.ToLower() == "hex")
                return Format.Intel;

            // if we got here, we don't have a special case match, so just try generic parsing
            try
            {
                return TIUtils.Parse_Enum<Format>(false, format);
            }
            catch
            {
                throw new TIException("'{}' is not a known EEPROM file format", format);
            }
        }

        /// <summary>
        /// Inverse of the special cases in Parse_Format_Arg; both Tektronix values give "x0", which
        /// parses back as TektronixExtendedBroken. Bin and UCD9125SREC have no case and throw.
        /// </summary>
        public static string Format_To_Extension(Format format)
        {
            switch (format)
            {
                case Format.Intel:
                    return "hex";

                case Format.SREC:
                    return "srec";

                case Format.TektronixExtended:
                case Format.TektronixExtendedBroken:
                    return "x0";

                case Format.Cosmac:
                    return "cosmac";

                case Format.HexDump:
                    return "hexdump";

                default:
                    throw new TIException("don't know what the extension is for EEPROM format '{}'", format);
            }
        }

        /// <summary>
        /// Strips the dot from the extension, so "image.srec" gives "srec" and then Format.SREC; a
        /// name with no extension passes an empty string to the generic parse.
        /// </summary>
        public static Format Parse_Format_From_Filename(string filename)
        {
            return Parse_Format_Arg(Path.GetExtension(filename).Replace(".", ""));
        }

        /// <summary>
        /// Reads the first block in list order, which is the lowest address only after sorting;
        /// with no blocks there is no element 0 to read.
        /// </summary>
        public uint Starting_Address
        {
            get { return this[0].Starting_Address;  }
        }

        public uint Ending_Address
        {
            get
            {
                // Like Starting_Address this uses list order. Example: a last block at 0x100 with
                // 16 bytes gives 0x100 + 16 - 1 = 0x10F.
                Block last = this.Last;
                return (uint)(last.Starting_Address + last.Length - 1);
            }
        }

        /// <summary>
        /// Counts every slot of every block, null slots included, but not the gaps between blocks.
        /// </summary>
        public int Num_Bytes
        {
            get
            {
                int ret = 0;
                foreach (Block block in this)
                    ret += block.Length;

                return ret;
            }
        }

        /// <summary>
        /// A null slot fails the 0xFF test; with no blocks the loop never fails, so the result is
        /// true.
        /// </summary>
        public bool Is_All_FFs
        {
            get
            {
                foreach (Block block in this)
                    if (!block.Is_All_FFs)
                        return false;

                return true;
            }
        }

        /// <summary>
        /// True when every slot of every block is null, and also when there are no blocks.
        /// </summary>
        public bool Is_All_Nulls
        {
            get
            {
                foreach (Block block in this)
                    if (!block.Is_All_Nulls)
                        return false;

                return true;
            }
        }

        public EepromData()
        {
        }

        /// <summary>
        /// Blocks are appended in argument order with no sorting or overlap check; Write does both
        /// later.
        /// </summary>
        public EepromData(params Block[] blocks)
        {
            foreach (Block block in blocks)
                this.Add(block);
        }

        public EepromData(uint start_address, byte[] data)
        {
            this.Add(new Block(start_address, data));
        }

        /// <summary>
        /// Reads and parses infile at once; a null format lets Construct detect it.
        /// </summary>
        public EepromData(Nullable<Format> format, string infile)
        {
            this.Construct(infile, format, null);
        }

        /// <summary>
        /// Same as passing a null format: Construct detects the format from the first line or,
        /// failing that, the file name.
        /// </summary>
        public EepromData(string infile)
        {
            this.Construct(infile, null, null);
        }

        // if parser is non-null, will use that for reading, otherwise will use format
        public EepromData(Parser parser, string infile)
        {
            // Construct runs the given parser directly over infile, with no conversion step.
            this.Construct(infile, null, parser);
        }

        /// <summary>
        /// Adds a block filled with one byte over the inclusive range, e.g. 0x10 to 0x1F gives 16
        /// bytes; the collection initializer in Create_Sample1 calls this overload.
        /// </summary>
        public void Add(uint start_address, uint end_address, byte fill_with_byte)
        {
            Block block = new Block(start_address, end_address, fill_with_byte);
            this.Add(block);
        }

        public void Add(uint address, byte[] data)
        {
            Block block = new Block(address, data);
            this.Add(block);
        }

        /// <summary>
        /// Copies only the first length bytes of data; a length above data.Length throws in the
        /// Block constructor.
        /// </summary>
        public void Add(uint address, byte[] data, uint length)
        {
            Block block = new Block(address, data, length);
            this.Add(block);
        }

        /// <summary>
        /// Decodes the hex text with BitUtils.Parse_Hex_Bytes and places the bytes from address
        /// upward.
        /// </summary>
        public void Add(uint address, string hex_data)
        {
            this.Add(address, BitUtils.Parse_Hex_Bytes(hex_data, false, false));
        }

        private enum RunMode { Write, Read }

        /// <summary>
        /// Appends every block of each source in turn, without merging or checking for overlap.
        /// </summary>
        public void Add(params EepromData[] eeproms)
        {
            foreach (EepromData eeprom in eeproms)
                foreach (Block block in eeprom)
                    this.Add(block);
        }

        // you can pass either UCD9125SREC or SREC to format -- if you pass UCD9125SREC, we, output the data in the format expected by the PsyC PicoFX (the binary editor used for UCD9125 data)
        public void Write(string format, string outfile) // pass "-" to write to stdout
        {
            // format is a tool format name as returned by Format2Arg, not an extension;
            // Write(Format) does that mapping. The steps are: sort, check overlaps, write a Cosmac
            // temp file, convert it with the tool into cat_outfile, then copy it to stdout, move
            // it, or reconvert it into outfile.
            if (this.Count == 0)
                throw new Exception("you must add data to your EepromData before calling Write()");

            // we have to sort, because we could be a BinaryData built up from disparate segments
            this.Sort();

            // Path.GetTempFileName creates the empty file up front; the first tool run writes its
            // converted output to this path.
            string cat_outfile = Path.GetTempFileName();

            // verify there are no overlaps
            {
                // Starts at -1 so a block at address 0 passes. Since blocks are sorted, a block
                // starting at or before the previous block's last address overlaps it: blocks
                // 0x00-0x0F and 0x0F-0x1F throw, while 0x00-0x0F and 0x10-0x1F pass.
                long last_address = -1;

                foreach (Block block in this)
                {
                    if (block.Starting_Address <= last_address)
                        throw new TIException("the data block starting at address 0x{:X} overlaps another data block", last_address);

                    last_address = block.Starting_Address + block.Length - 1;
                }
            }

            // Declared outside the try so the finally block can reach it.
            string temp_data_file = "";

            try
            {
                // first create our data file in the Cosmac format, which is what srec_cat expects
                StringList rows = new StringList();

                // Each block becomes rows of at most 16 bytes, each keyed by its own start
                // address, so gaps between blocks survive the conversion. Example: a block at
                // 0x100 with 20 bytes gives rows 0x100-0x10F and 0x110-0x113.
                foreach (Block block in this)
                {
                    // for each row in this block, which we put to 16 bytes for each row
                    for (ulong start_addr = block.Starting_Address; start_addr <= block.Ending_Address; start_addr += 16)
                    {
                        // Clamps the last row to the block end; the ulong counter keeps a block
                        // ending at uint.MaxValue from wrapping the loop.
                        ulong end_addr = start_addr + 15;
                        if (end_addr > block.Ending_Address)
                            end_addr = block.Ending_Address;

                        // Null slots inside the block are written as 0xFF, so the output has no
                        // holes within a block; each row is the address in hex, a space, then the
                        // bytes as compact upper-case hex.
                        byte[] data = block.Segment3((uint)start_addr, (uint)end_addr, 0xFF);
                        rows.Add("{0:X} {1}", start_addr, BitUtils.Format_Hex(HexFormat.CompactUpper, data));
                    }
                }

                // now we write out the Cosmac format data to a temp file
                temp_data_file = Path.GetTempFileName();

                // Layout is the one CosmacParser reads: the first row gets an "!M" prefix, and
                // every row but the last ends with ";", which tells the parser the next row starts
                // with an address.
                StreamWriter sw = File.CreateText(temp_data_file);

                for (int i = 0; i < rows.Length; i++)
                {
                    if (i == 0)
                        sw.Write("!M");

                    sw.Write(rows[i]);

                    if (i != rows.Length - 1)
                        sw.Write(";");

                    sw.WriteLine();
                }

                sw.Close();

                // it's just srec
                string to_srec_cat_format = format == Format2Arg(Format.UCD9125SREC) ? Format2Arg(Format.SREC) : format;

                // First conversion, from the Cosmac temp file into cat_outfile; for UCD9125SREC
                // the SREC tool name is used here, and the special layout is applied in a second
                // pass below.
                Run_Cat(temp_data_file,
                        "-Cosmac",
                        "-Output", cat_outfile,
                        "-" + to_srec_cat_format);

                // Catches a zero exit code that left no output; Run_Cat has already thrown for a
                // non-zero one.
                if (!File.Exists(cat_outfile))
                    throw new TIException("successfully ran {} command, but no output file was created?!?", Cat_EXE);

                // For "-" the converted text goes to Console.Out and the temp output is removed;
                // no output file is made, and the UCD9125SREC second pass is not applied on this
                // path.
                if (outfile == "-")
                {
                    FileUtils.File_To_Text_Writer(cat_outfile, Console.Out, true);
                    File.Delete(cat_outfile);
                }
                else
                {
                    // Clears an existing target first, since File.Move throws when the destination
                    // already exists.
                    FileUtils.Delete_If_Exists(outfile, false);

                    // trick: if asked for UCD9125SREC, give them SREC for the UCD9125 (PsyC's PicoFX gui is very specific about what sort of SREC it wants)
                    if (format == Format2Arg(Format.UCD9125SREC))
                    {
                        // Second pass: reconverts the SREC in cat_outfile into outfile with the
                        // extra layout options for UCD9125SREC.
                        Run_Cat(cat_outfile,
                                "-o", outfile,
                                "-obs=21",
                                "-address-length=4",
                                "-execution-start-address=0x100000",
                                "-disable=data-count"
                                );

                        if (string.IsNullOrEmpty(Tools_Dir))
                            Tools_Dir = Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location);
                    }
                    else
                    {
                        // Any other format is already final after the first pass, so the temp
                        // output is only renamed.
                        File.Move(cat_outfile, outfile);
                    }
                }
            }
            catch (Exception ex)
            {
                // Wrap_Exception always throws, adding the tool's stderr when present, so no error
                // from this try is swallowed.
                this.Wrap_Exception(ex, "error writing binary data using format {} to file {}", format, outfile);
            }
            finally
            {
                FileUtils.Delete_If_Exists(temp_data_file, true);
            }
        }

        /// <summary>
        /// Maps the enum to the tool's format name first; Format2Arg throws for Bin, which has no
        /// such name.
        /// </summary>
        public void Write(Format format, string outfile)
        {
            this.Write(Format2Arg(format), outfile);
        }

        public string ToLongString()
        {
            // Default rendering is one line per block.
            return this.ToLongString(StringMode.Blocks);
        }

        public enum StringMode { Blocks, Bytes, HexDump, Summary }

        public string ToLongString(StringMode mode)
        {
            // An empty list returns early, before Last is read below.
            if (this.Length == 0)
                return "<empty>";

            TIStringBuilder tsb = new TIStringBuilder();

            uint eeprom_end_addr = this.Last.Ending_Address;
            // Pads every address to the hex width of the last block's end, e.g. 0x1FFF gives 4
            // digits, so rows line up; like Ending_Address this reads the last block in list
            // order.
            int addr_width = eeprom_end_addr.ToString("X").Length;

            switch (mode)
            {
                case StringMode.Blocks:
                    // Blocks mode: one line per block with its start address, its bytes as hex and
                    // its byte count.
                    foreach (Block block in this)
                        tsb.AppendLine("0x{:X" + addr_width + "}: {} [{} {}]", block.Starting_Address, BitUtils.Format_Hex(block.Data), block.Length, StringUtils.Pluralize(block.Length, "byte"));
                    break;

                case StringMode.Bytes:
                    // Bytes mode: one line per slot of each block, with the slot's address and
                    // value.
                    foreach (Block block in this)
                        for (int i = 0; i < block.Length; i++)
                            tsb.AppendLine("0x{:X" + addr_width + "}: 0x{:X2}", block.Starting_Address + i, block.Data[i]);

                    break;

                case StringMode.HexDump:
                    // first dump the column headers
                    string header_indent = StringUtils.Multiply(" ", addr_width);
                    // Header columns match the rows below: 16 hex cells with a dash after the
                    // eighth, then a 16-character text column.
                    tsb.AppendLine(header_indent + " 00 01 02 03 04 05 06 07 - 08 09 0A 0B 0C 0D 0E 0F  0123456789ABCDEF");
                    tsb.AppendLine(header_indent + " -- -- -- -- -- -- -- --   -- -- -- -- -- -- -- --  ----------------");

                    // Rounds the first address down to a 16-byte boundary, e.g. 0x108 becomes
                    // 0x100, so each row starts at a multiple of 16 and the addresses before 0x108
                    // print as blanks.
                    ulong start_addr = this.Starting_Address / 16 * 16;
                    ulong end_addr = this.Ending_Address;

                    // we do it this way in order to handle the first address because it might not be 0x..0, it might be e.g. 0x..8
                    for (ulong addr = start_addr; addr <= end_addr; addr += 16)
                    {
                        // A row is printed only if at least one of its 16 addresses has data, so
                        // large gaps do not produce empty lines.
                        bool is_null = true;

                        for (ulong i = 0; i < 16; i++)
                            if (Byte_At_Address((int)(addr + i)) != null)
                            {
                                is_null = false;
                                break;
                            }

                        if (is_null)
                            continue;

                        TIStringBuilder tsb_ascii = new TIStringBuilder();
                        tsb.Append("{:X" + addr_width + "} ", addr);

                        for (ulong i = 0; i < 16; i++)
                        {
                            // Uses the int overload of Byte_At_Address; an address with no data
                            // prints three spaces in the hex part and one in the text part to keep
                            // columns aligned.
                            Nullable<byte> c = Byte_At_Address((int)(addr + i));

                            if (c == null)
                            {
                                tsb.Append("   ");
                                tsb_ascii.Append(" ");
                            }
                            else
                            {
                                tsb.Append("{:X2} ", c);
                                // Each byte goes to BitUtils.ASCII_Dump on its own, giving the
                                // text column one entry per address.
                                tsb_ascii.Append(BitUtils.ASCII_Dump(new byte[] { c.Value }));
                            }

                            // After the eighth cell a "- " splits the row in halves, matching the
                            // header.
                            if (i == 7)
                                tsb.Append("- ");
                        }

                        tsb.AppendLine(" " + tsb_ascii);
                    }

                    break;

                case StringMode.Summary:
                    tsb.AppendLine("Start Address:   0x{:X}", this.Starting_Address);
                    tsb.AppendLine("End Address:     0x{:X}", this.Ending_Address);
                    // Counts the whole span from first to last address, gaps included, so it can
                    // be larger than Num_Bytes.
                    tsb.AppendLine("Number of Bytes: {}", this.Ending_Address - this.Starting_Address + 1);
                    break;

                default:
                    throw new Exception("unknown StringMode");
            }

            // Drops the line break left by the final AppendLine.
            tsb.Trim(Environment.NewLine.Length);

            return tsb.ToString();
        }

        /// <summary>
        /// Searches blocks in list order and returns the first non-null byte; a block whose slot is
        /// null does not end the search, so a later block covering the same address can still
        /// supply it. Returns null when no block has data there.
        /// </summary>
        public Nullable<byte> Byte_At_Address(uint address)
        {
            foreach (Block block in this)
            {
                Nullable<byte> b = block.Byte_At_Address(address);
                if (b != null)
                    return b;
            }

            return null;
        }

        // fill_empty_with indicates what to fill any gaps in the data with
        public byte[] Block_At_Address(uint address, int length, Nullable<byte> fill_empty_with)
        {
            // Turns a length into an inclusive end: address 0x10 with length 4 reads 0x10 to 0x13.
            return this.Block_Range(address, (uint)(address + length - 1), fill_empty_with);
        }

        // fill_empty_with indicates what to fill any gaps in the data with
        public byte[] Block_Range(uint start_address, uint end_address, Nullable<byte> fill_empty_with)
        {
            // Builds one byte per address in the inclusive range, with a ulong counter so an end
            // of uint.MaxValue ends the loop instead of wrapping. With fill_empty_with null any
            // address without data throws; otherwise such addresses take the fill value, e.g.
            // 0xFF.
            if (end_address < start_address)
                throw new Exception("start_address must be <= end_address");

            byte[] data = new byte[end_address - start_address + 1];
            int i = 0;

            for (ulong address = start_address; address <= end_address; address++)
            {
                uint uint_address = (uint)address;

                Nullable<byte> b = this.Byte_At_Address(uint_address);

                if (b == null)
                {
                    if (fill_empty_with == null)
                        throw new TIException("there is no data for address 0x{:X}", uint_address);

                    b = fill_empty_with;
                }

                data[i++] = b.Value;
            }

            return data;
        }

        /// <summary>
        /// Adds each block's bytes with null slots counted as missing_byte_value; addresses in gaps
        /// between blocks add nothing.
        /// </summary>
        public ulong Sum_Bytes(byte missing_byte_value)
        {
            ulong sum = 0;

            foreach (Block block in this)
                sum += block.Sum_Bytes(missing_byte_value);

            return sum;
        }

        // this method sums all bytes, treating 'null' bytes as 0x00's.
        public ulong Sum_Bytes(uint start_address, uint end_address)
        {
            // Unlike the overload above, this walks every address in the inclusive range, so gaps
            // and null slots both count as zero; the ulong counter lets end_address be
            // uint.MaxValue.
            ulong ret = 0;

            for (ulong address = start_address; address <= end_address; address++)
            {
                Nullable<byte> b = this.Byte_At_Address((uint)address);

                if (b != null)
                    ret += b.Value;
            }

            return ret;
        }

        public static ulong Sum_Bytes(byte[] data_bytes)
        {
            // A null array sums to 0.
            ulong ret = 0;

            if (data_bytes != null)
            {
                for (ulong i = 0; i < (ulong)data_bytes.LongLength; i++)
                {
                    ret += data_bytes[i];
                }
            }

            return ret;
        }

        // adapted from http://www.smbus.org/specs/ (v2, 3.2.1)
        public static byte PEC_Byte(byte device_addr, byte command, bool add_block_length, byte[] data)
        {
            // device_addr shifted one left + r/w cmd bit
            byte low_addr_byte = Convert.ToByte(device_addr * 2);

            // Bytes fed to the CRC, in order: the doubled device address, the command, an optional
            // length byte, then the data. Example: device_addr 0x5A gives 0xB4. Convert.ToByte
            // throws OverflowException for device_addr 0x80 or above, as the doubled value no
            // longer fits in a byte.
            TIList<byte> bytes_to_crc = new TIList<byte>();
            bytes_to_crc.Add(low_addr_byte, command);

            // The length byte is data.Length cast to byte, so only its low 8 bits are used.
            if (add_block_length)
                bytes_to_crc.Add((byte)data.Length);

            bytes_to_crc.AddRange(data);

            return BitUtils.SMBus_CRC8(bytes_to_crc);
        }

        /// <summary>
        /// Changes the byte in the first block, in list order, that holds non-null data at the
        /// address; null slots and gaps cannot be filled this way and throw.
        /// </summary>
        public void Update(uint address, byte data)
        {
            foreach (Block block in this)
            {
                Nullable<byte> b = block.Byte_At_Address(address);
                if (b != null)
                {
                    block.Update(address, data);
                    return;
                }
            }

            throw new TIException("there is no data at address 0x{:X}", address);
        }

        public Nullable<byte> Byte_At_Address(int address)
        {
            if (address > uint.MaxValue)
                throw new TIException("address {} is too large for a UInt32", address);

            // ToLongString's HexDump mode calls this overload with int addresses and it forwards
            // to the uint lookup.
            return this.Byte_At_Address((uint)address);
        }

        // adjust all addresses by address_delta
        public void Relocate(long address_delta)
        {
            // Shifts each block in list order; if one would go below zero it throws, and the
            // blocks before it stay moved.
            foreach (Block block in this)
                block.Relocate(address_delta);
        }
        #endregion

        #region Static Methods

        // note: ok_if_missing_data indicates that the absence of data at an address in one semgnet that is present in the other is ok
        public static CompareResult Compare(EepromData data1, EepromData data2, bool ok_if_missing_data)
        {
            // Works in three stages: top-level checks on start, end and segment count, per-segment
            // checks when those pass, then a byte-by-byte walk. Only the byte walk decides
            // Are_Equal, so messages from the first two stages can appear while Are_Equal stays
            // true.
            CompareResult ret = new CompareResult();
            ret.Data1 = data1;
            ret.Data2 = data2;

            ret.Are_Equal = true;

            string data1name = StringUtils.Is_Empty_Or_Whitespace(data1.Label) ? "data1" : data1.Label;
            string data2name = StringUtils.Is_Empty_Or_Whitespace(data2.Label) ? "data2" : data2.Label;

            if (data1.Starting_Address != data2.Starting_Address)
                ret.Error_Summary.Add("starting addresses are not equal: 0x{:X} and 0x{:X}", data1.Starting_Address, data2.Starting_Address);

            if (data1.Ending_Address != data2.Ending_Address)
                ret.Error_Summary.Add("ending addresses are not equal: 0x{:X} and 0x{:X}", data1.Ending_Address, data2.Ending_Address);

            if (data1.Count != data2.Count)
                ret.Error_Summary.Add("number of data segments are not equal: {} and {}", data1.Count, data2.Count);

            // Segment checks run only when no top-level message was added, so both lists have the
            // same count and index i is valid in each.
            if (ret.Error_Summary.Count == 0)
            {
                // we already verified the segments are the same count if we get here

                for (int i = 0; i < data1.Count; i++)
                {
                    // The else-if reports a length difference only when the start addresses agree.
                    if (data1[i].Starting_Address != data2[i].Starting_Address)
                        ret.Error_Summary.Add("for segment {}, starting addresses are not equal: 0x{:X} and 0x{:X}", i, data1[i].Starting_Address, data2[i].Starting_Address);
                    else if (data1[i].Length != data2[i].Length)
                        ret.Error_Summary.Add("for segment {} @ address 0x{:X}, lengths are not equal: {} and {}", i, data1[i].Starting_Address, data1[i].Length, data2[i].Length);
                }
            }

            // we diff byte-by-byte as there could be gaps between segments
            ret.Low_Address = CompareUtils.Min(data1.Starting_Address, data2.Starting_Address);
            // Covers the union of both ranges; two nulls compare equal under Nullable equality, so
            // an address in a gap of both counts as a match.
            ret.High_Address = CompareUtils.Max(data1.Ending_Address, data2.Ending_Address);

            // The ulong counter stops a range ending at uint.MaxValue from wrapping.
            for (ulong address_ulong = ret.Low_Address; address_ulong <= ret.High_Address; address_ulong++)
            {
                CompareResult.Difference diff = new CompareResult.Difference();

                uint address = (uint)address_ulong;

                diff.Address = address;
                diff.Byte1 = data1.Byte_At_Address(address);
                diff.Byte2 = data2.Byte_At_Address(address);

                // Example: data1 holding 01 02 03 04 and data2 holding 01 02 FF 04 at the same
                // addresses give Num_Match 3 and Num_Match_Address_But_Not_Data 1, with one
                // Difference at the third address.
                if (diff.Byte1 == diff.Byte2)
                {
                    ret.Num_Match++;
                }
                else
                {
                    if (diff.Byte1 == null && diff.Byte2 != null)
                    {
                        // With ok_if_missing_data set, one-sided addresses are skipped entirely:
                        // no counter changes and no Difference is recorded.
                        if (ok_if_missing_data)
                        {
                            // do nothing, this isn't a failure, as the data is present in one of the segments
                            continue;
                        }

                        ret.Num_Address_Mismatch++;

                        diff.Summary = StringUtils.Format("Address 0x{:X}: not present in {}, 0x{:X} in {}", address, data1name, diff.Byte2, data2name);
                    }
                    else if (diff.Byte1 != null && diff.Byte2 == null)
                    {
                        if (ok_if_missing_data)
                        {
                            // do nothing, this isn't a failure, as the data is present in one of the segments
                            continue;
                        }

                        ret.Num_Address_Mismatch++;

                        diff.Summary = StringUtils.Format("Address 0x{:X}: not present in {}, 0x{:X2} in {}", address, data2name, diff.Byte1, data1name);
                    }
                    else
                    {
                        // Both sides have a byte here and the bytes differ.
                        ret.Num_Match_Address_But_Not_Data++;

                        diff.Summary = StringUtils.Format("Address 0x{:X}: 0x{:X} in {}, 0x{:X2} in {}", address, diff.Byte1, data1name, diff.Byte2, data2name);
                    }

                    ret.Differences.Add(diff);
                }
            }

            // Are_Equal is cleared only here, and the three count lines are added only when some
            // mismatch was counted.
            if (ret.Num_Address_Mismatch != 0 || ret.Num_Match_Address_But_Not_Data != 0)
            {
                ret.Are_Equal = false;

                ret.Error_Summary.Add("{} bytes matched", ret.Num_Match);
                ret.Error_Summary.Add("{} bytes had same address, but different data", ret.Num_Match_Address_But_Not_Data);
                ret.Error_Summary.Add("{} addresses were not common", ret.Num_Address_Mismatch);
            }

            return ret;
        }

        public CompareResult Compare(EepromData data2, bool ok_if_missing_data)
        {
            return EepromData.Compare(this, data2, ok_if_missing_data);
        }

        /// <summary>
        /// Result of Compare: the two inputs, the compared address range, a counter per kind of
        /// outcome, text messages, and one Difference per reported address.
        /// </summary>
        public class CompareResult
        {
            /// <summary>
            /// Messages from every stage of Compare, plus the final counts when the data is
            /// unequal.
            /// </summary>
            public StringList Error_Summary = new StringList();

            /// <summary>
            /// Set to false only when the byte walk counted a data difference or a reported
            /// one-sided address.
            /// </summary>
            public bool Are_Equal;

            /// <summary>
            /// Addresses where both sides agree, including addresses empty on both.
            /// </summary>
            public int Num_Match;
            public int Num_Match_Address_But_Not_Data;
            /// <summary>
            /// Addresses present on one side only; stays 0 when ok_if_missing_data is set.
            /// </summary>
            public int Num_Address_Mismatch;

            public EepromData Data1;
            public EepromData Data2;

            /// <summary>
            /// Lowest start and highest end of the two inputs; the byte walk covers this inclusive
            /// range.
            /// </summary>
            public uint Low_Address;
            public uint High_Address;

            /// <summary>
            /// One entry per reported address, in ascending address order.
            /// </summary>
            public TIList<Difference> Differences = new TIList<Difference>();

            /// <summary>
            /// Byte1 and Byte2 come from Data1 and Data2, null where that side has no data; Summary
            /// is the text ToString returns.
            /// </summary>
            public class Difference
            {
                public uint Address;

                public Nullable<byte> Byte1;
                public Nullable<byte> Byte2;

                public string Summary;

                public override string ToString()
                {
                    return this.Summary;
                }
            }
        }
        #endregion

        // if you specify this fill_with_byte value, you can still overwrite the individual byte entries with a specific value
        public static EepromData Create_Sample1(uint start_address, uint end_address, byte fill_with_byte)
        {
            // The initializer calls the three-argument Add, giving one block from start_address to
            // end_address filled with fill_with_byte.
            EepromData data = new EepromData
            {
                { start_address, end_address, fill_with_byte }
            };

            return data;
        }

        public static EepromData Create_Sample2(uint start_addr, uint end_addr)
        {
            // Starts from an 0xFF-filled block, then writes a counting pattern where slot i holds
            // i modulo 256, so index 257 holds 0x01.
            EepromData data = EepromData.Create_Sample1(start_addr, end_addr, 0xFF);

            for (int i = 0; i < data[0].Length; i++)
                data[0][i] = (byte)(i % 256);

            return data;
        }

        #region Private Implementation
        private void Run_Cat_OnStderr(CommandRunner Sender, string Line)
        {
            // Adds a newline after each line so Wrap_Exception can show the whole output.
            Stderr.Append(Line + Environment.NewLine);
        }

        private void Run_Cat_OnStdout(CommandRunner Sender, string Line)
        {
            // yes I know this seems pointless, but we have to do this or else the default event handler prints to console stdout
        }

        private void Construct(string infile, Format? format, Parser parser)
        {
            // Called by the file constructors. At most one of format and parser may be given; with
            // neither, the format is detected from the file.
            if (!File.Exists(infile))
                throw new TIException("file '{}' does not exist", infile);

            if (format != null && parser != null)
                throw new Exception("you must define only one of format or parser; you passed both");

            if (format == null && parser == null)
            {
                // format and parser were both unspecified, so determine them from the input file

                StreamReader reader = null;

                try
                {
                    reader = File.OpenText(infile);

                    string first_line = reader.ReadLine();

                    if (first_line == null)
                        throw new TIException("your input file is empty", infile);

                    // Detection checks the first line's prefix in this order: "S0" for SREC, "%4"
                    // for the broken Tektronix form, ":0" for Intel; only if none match does a
                    // name containing ".bin" select Bin, so a text prefix takes precedence over
                    // the name.
                    if (first_line.StartsWith("S0"))
                        format = Format.SREC;
                    else if (first_line.StartsWith("%4"))
                        format = Format.TektronixExtendedBroken;
                    else if (first_line.StartsWith(":0"))
                        format = Format.Intel;
                    else if (infile.Contains(".bin"))
                        format = Format.Bin;
                    else
                        throw new TIException("could not determine what EEPROM data format the input file is in; does not appear to be an S-Record, Intel Hex, or Tektronix Extended file");
                }
                catch (Exception ex)
                {
                    // Every detection failure, including the two thrown above, is rethrown here
                    // with the file name and the inner message.
                    throw new TIException("error reading file '{}': {}", infile, ex.Message);
                }
                finally
                {
                    if (reader != null)
                        reader.Close();
                }
            }

            // Records the resolved format; it stays null when a parser was passed in.
            this.Format_If_Read = format;

            StreamReader stream_reader = null;

            try
            {
                string file_to_use = infile;

                bool rewrote_file = false;

                // The parsers and the Bin reader all fill this cache, and Populate then turns it
                // into blocks.
                ReadCache read_cache = new ReadCache();

                switch (format)
                {
                    // A null format means a supplied parser, which runs over the raw file.
                    case null:
                        break;

                    // These two formats are parsed straight from the file without running the
                    // tool.
                    case Format.TektronixExtendedBroken:
                        parser = new TektronixExtendedBrokenParser();
                        break;

                    case Format.Cosmac:
                        parser = new CosmacParser();
                        break;

                    // Raw bytes are loaded as 32-byte chunks at addresses counting from 0, then
                    // one tail chunk. Example: a 70-byte file gives chunks at 0 and 32 and a
                    // 6-byte tail at 64; since the test is <, a 64-byte file's second chunk comes
                    // through the tail branch. Populate joins them into one block from 0 up.
                    case Format.Bin:
                        byte[] battery_data = File.ReadAllBytes(infile);
                        if(battery_data != null)
                        {
                            const int row_size = 32;
                            int i;
                            for(i = 0;(i + row_size) < battery_data.Length; i += row_size)
                            {
                                byte[] bat_ptr = new byte[row_size];
                                Array.Copy(battery_data, i, bat_ptr, 0, row_size);
                                read_cache.Add(i, bat_ptr);
                            }

                            if(i < battery_data.Length)
                            {
                                int remaining = battery_data.Length - i;
                                byte[] bat_ptr = new byte[remaining];
                                Array.Copy(battery_data, i, bat_ptr, 0, remaining);
                                read_cache.Add(i, bat_ptr);
                            }

                            read_cache.Populate(this);
                        }
                        // Returns early, skipping the parse loop; the finally block still runs
                        // with no reader to close. An empty file adds no blocks and, unlike the
                        // text paths, does not throw.
                        return;

                    // Every remaining format (SREC, UCD9125SREC, Intel, TektronixExtended,
                    // HexDump) is converted by the tool into a Cosmac temp file and parsed with
                    // CosmacParser.
                    default:
                        parser = new CosmacParser();
                        rewrote_file = true;
                        break;
                }

                if (rewrote_file)
                {
                    file_to_use = Path.GetTempFileName();

                    // format.Value is safe here because only the default case sets rewrote_file. A
                    // UCD9125 SREC file is read as the SREC it is, as Write makes it.
                    Run_Cat(infile, "-" + Format2Arg(format == Format.UCD9125SREC ? Format.SREC : format.Value), "-Output", file_to_use, "-Cosmac");
                    
                    // An empty conversion result is treated as failure even when the tool exited
                    // with 0.
                    if ((new FileInfo(file_to_use)).Length == 0)
                        throw new Exception("temporary file containing converted EEPROM data was empty?!?");
                }

                // Reads the converted temp file, or the original when no conversion ran.
                stream_reader = File.OpenText(file_to_use);

                int line_num = 0;

                while (true)
                {
                    string segment_line = stream_reader.ReadLine();

                    try
                    {
                        if (segment_line == null)
                            break;

                        line_num++;

                        // A parse error is rethrown with the line number, file and line text, then
                        // wrapped again by the outer catch with the format or parser name.
                        parser.Parse(segment_line, line_num, read_cache);
                    }
                    catch (Exception ex)
                    {
                        throw new TIException("error parsing line {} in {}: {}; line was '{}'", line_num, file_to_use, MiscUtils.Concat_Exceptions(ex), segment_line);
                    }
                }

                // A file that parsed without storing any byte is rejected.
                if (read_cache.Data.Count == 0)
                    throw new Exception("there were no data entries in the input file");

                read_cache.Populate(this);
            }
            catch (Exception ex)
            {
                string format_clause;

                // Names the format when one was used, otherwise the parser's type.
                if (format != null)
                    format_clause = "format " + format.ToString();
                else
                    format_clause = "parser " + parser.GetType().ToString();

                this.Wrap_Exception(ex, "error reading binary data file {} using {}", infile, format_clause);
            }
            finally
            {
                if (stream_reader != null)
                {
                    stream_reader.Close();
                    stream_reader.Dispose();
                }
            }
        }

        /// <summary>
        /// Maps a Format to the name the tool takes after "-"; Write(string) compares its argument
        /// against these strings. Both Tektronix values share one name, so the difference between
        /// them matters only when reading; Bin has no name and throws.
        /// </summary>
        private static string Format2Arg(Format format)
        {
            switch (format)
            {
                case Format.HexDump:
                    return "HEX_Dump";

                case Format.Intel:
                    return "Intel";

                case Format.SREC:
                    return "Motorola";

                case Format.UCD9125SREC:
                    return "Motorola2";

                case Format.TektronixExtended:
                    return "Tektronix_Extended";

                case Format.TektronixExtendedBroken:
                    return "Tektronix_Extended";

                case Format.Cosmac:
                    return "Cosmac";

                default:
                    throw new TIException("unknown Format type '{}'", format);
            }
        }

        private void Run_Cat(params string[] args)
        {
            // Defaults Tools_Dir to the entry assembly's folder when it is empty; being static,
            // the value then holds for every instance.
            if (string.IsNullOrEmpty(Tools_Dir))
                Tools_Dir = Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location);

            // A fresh buffer per run, so stderr from an earlier run does not appear in a later
            // error.
            Stderr = new TIStringBuilder();

            CommandRunner runner = new CommandRunner();
            runner.OnStderr += Run_Cat_OnStderr;
            runner.OnStdout += Run_Cat_OnStdout;

            // Runs the tool in the foreground, joining Tools_Dir and Cat_EXE with "/".
            runner.Run(Tools_Dir + "/" + Cat_EXE, args, CommandRunner.RunMode.Foreground);

            // A non-zero exit code throws with the full argument list; the caller's catch then
            // adds the captured stderr through Wrap_Exception.
            if (runner.Exit_Code != 0)
                throw new TIException("error running {} {}", Cat_EXE, string.Join(" ", args));
        }

        /// <summary>
        /// Always throws: the message is the caller's formatted context, then the inner exception
        /// chain, then any stderr text from the latest tool run.
        /// </summary>
        private void Wrap_Exception(Exception ex, string format, params object[] args)
        {
            TIStringBuilder tsb = new TIStringBuilder();
            tsb.Append(MiscUtils.Concat_Exceptions(ex));

            if (Stderr != null && Stderr.Length > 0)
                tsb.Append("; output from binary conversion tool was '{}'", Stderr);

            throw new TIException("{}: {}", StringUtils.Format(format, args), tsb);
        }

        /// <summary>
        /// A contiguous address range from Starting_Address with one nullable slot per address; a
        /// null slot means no data at an address that still lies inside the range. CompareTo orders
        /// blocks by start address.
        /// </summary>
        public class Block : IComparable<Block>
        {
            public uint Starting_Address;

            public Nullable<byte>[] Data;

            public uint Ending_Address
            {
                // Inclusive end: a block at 0x200 with 8 slots ends at 0x207.
                get { return (uint)(Starting_Address + Length - 1); }
            }

            /// <summary>
            /// A null slot counts as not 0xFF.
            /// </summary>
            public bool Is_All_FFs
            {
                get
                {
                    foreach (Nullable<byte> b in Data)
                        if (b != 0xFF)
                            return false;

                    return true;
                }
            }

            /// <summary>
            /// Like Is_All_FFs, except that null slots pass.
            /// </summary>
            public bool Is_All_FFs_Or_Null
            {
                get
                {
                    foreach (Nullable<byte> b in Data)
                        if (b != 0xFF && b != null)
                            return false;

                    return true;
                }
            }

            public bool Is_All_Nulls
            {
                get
                {
                    foreach (Nullable<byte> b in Data)
                        if (b != null)
                            return false;

                    return true;
                }
            }

            /// <summary>
            /// Both indexers take a position in Data, not an address; Byte_At_Address does the
            /// address-to-position step.
            /// </summary>
            public Nullable<byte> this[uint i]
            {
                get { return Data[i]; }
                set { Data[i] = value; }
            }

            public Nullable<byte> this[int i]
            {
                get { return Data[i]; }
                set { Data[i] = value; }
            }

            public int Length
            {
                get { return Data.Length; }
            }

            public Block()
            {
            }

            public Block(uint address, byte[] data)
                : this(address, data, (uint)data.Length)
            {
            }

            /// <summary>
            /// Copies the first length bytes into a new nullable array, so later changes to data do
            /// not reach the block.
            /// </summary>
            public Block(uint address, byte[] data, uint length)
            {
                if (length > data.Length)
                    throw new TIArgumentException("length {} is greater than data.Length {}", length, data.Length);

                Starting_Address = address;
                Data = new Nullable<byte>[length];

                for (int i = 0; i < length; i++)
                    Data[i] = data[i];
            }

            public Block(uint address, Nullable<byte>[] data, uint length)
            {
                if (length > data.Length)
                    throw new TIArgumentException("length {} is greater than data.Length {}", length, data.Length);

                Starting_Address = address;
                Data = new Nullable<byte>[length];

                for (int i = 0; i < length; i++)
                    Data[i] = data[i];
            }

            public Block(Block block)
                : this(block, block.Length)
            {
            }

            /// <summary>
            /// Copies another block, optionally cut to its first length slots; null slots stay
            /// null.
            /// </summary>
            public Block(Block block, int length)
                : this(block.Starting_Address, block.Data, (uint)length)
            {
            }

            public Block(uint start_address, uint end_address, byte fill_with_byte)
            {
                Starting_Address = start_address;
                Data = new Nullable<byte>[end_address - start_address + 1];

                for (int i = 0; i < Data.Length; i++)
                    Data[i] = fill_with_byte;
            }

            public Nullable<byte> Byte_At_Address(uint address)
            {
                // Addresses outside the range give null, the same as a null slot inside it.
                if (address < Starting_Address || address > Ending_Address)
                    return null;

                return Data[address - Starting_Address];
            }

            public Nullable<byte> Byte_At_Address(int address)
            {
                return Byte_At_Address((uint)address);
            }

            public void Update(uint address, byte data)
            {
                // Throws for addresses outside the block and for null slots alike, so Update never
                // fills a gap.
                if (Byte_At_Address(address) == null)
                    throw new TIException("there is no data at address 0x{:X}", address);

                Data[address - Starting_Address] = data;
            }

            /// <summary>
            /// Copies length slots by position from start_i; positions past the end throw from the
            /// array.
            /// </summary>
            public Nullable<byte>[] Segment(int start_i, int length)
            {
                Nullable<byte>[] ret = new Nullable<byte>[length];

                for (int i = 0; i < length; i++)
                    ret[i] = this[i + start_i];

                return ret;
            }

            /// <summary>
            /// Same copy, with null slots replaced by null_replacement_byte.
            /// </summary>
            public byte[] Segment(int start_i, int length, byte null_replacement_byte)
            {
                byte[] ret = new byte[length];

                for (int i = 0; i < length; i++)
                    ret[i] = this[i + start_i].GetValueOrDefault(null_replacement_byte);

                return ret;
            }

            /// <summary>
            /// Looks up each of length addresses from start_addr, so addresses outside the block
            /// give null instead of throwing.
            /// </summary>
            public Nullable<byte>[] Segment2(uint start_addr, int length)
            {
                Nullable<byte>[] ret = new Nullable<byte>[length];

                for (int i = 0; i < length; i++)
                    ret[i] = Byte_At_Address((uint)(start_addr + i));

                return ret;
            }

            /// <summary>
            /// Same lookup with nulls and out-of-range addresses replaced; Write uses this through
            /// Segment3 to turn nulls into 0xFF.
            /// </summary>
            public byte[] Segment2(uint start_addr, int length, byte null_replacement_byte)
            {
                byte[] ret = new byte[length];

                for (int i = 0; i < length; i++)
                    ret[i] = Byte_At_Address((uint)(start_addr + i)).GetValueOrDefault(null_replacement_byte);

                return ret;
            }

            public Nullable<byte>[] Segment3(uint start_addr, uint end_addr)
            {
                // Inclusive end: 0x100 to 0x10F gives length 16.
                return Segment2(start_addr, (int)(end_addr - start_addr) + 1);
            }

            public byte[] Segment3(uint start_addr, uint end_addr, byte null_replacement_byte)
            {
                return Segment2(start_addr, (int)(end_addr - start_addr) + 1, null_replacement_byte);
            }

            public void Relocate(long address_delta)
            {
                // The check runs in long arithmetic, so a negative result is caught before the
                // cast back to uint.
                if (Starting_Address + address_delta < 0)
                    throw new TIException("Relocate({}) is not valid, because with the blocks current starting address of {}, the new address would be negative", address_delta, Starting_Address);

                Starting_Address = (uint)(Starting_Address + address_delta);
            }

            public int CompareTo(Block other)
            {
                // Orders by start address only; the Sort in Write depends on this.
                return Starting_Address.CompareTo(other.Starting_Address);
            }

            public ulong Sum_Words(byte missing_byte_value)
            {
                // Passes 0 and Data.Length to sum whole 4-byte words over the block; for an empty
                // block both are 0 and the call falls back to Sum_Bytes.
                return Sum_Words(missing_byte_value, 0, Data.Length);
            }

            public ulong Sum_Bytes(byte missing_byte_value)
            {
                ulong sum = 0;

                foreach (Nullable<byte> b in Data)
                    sum += b.GetValueOrDefault(missing_byte_value);

                return sum;
            }

            /// <summary>
            /// With both indexes 0 it sums the whole block; otherwise the range is half-open, start
            /// included and end excluded.
            /// </summary>
            public ulong Sum_Bytes(byte missing_byte_value, int starting_index_to_start_from, int end_index_to_end_at)
            {
                if (starting_index_to_start_from == 0 && end_index_to_end_at == 0)
                    return Sum_Bytes(missing_byte_value);

                ulong sum = 0;

                for (int i = starting_index_to_start_from; i < end_index_to_end_at; i++)
                    sum += Data[i].GetValueOrDefault(missing_byte_value);

                return sum;
            }

            /// <summary>
            /// Reads big-endian 32-bit words: bytes 01 02 03 04 form 0x01020304. Only complete
            /// words inside the range count, so a fifth byte 05 is left out. With both indexes 0 it
            /// returns the plain byte sum, not a word sum.
            /// </summary>
            public ulong Sum_Words(byte missing_byte_value, int starting_index_to_start_from, int end_index_to_end_at)
            {
                if (starting_index_to_start_from == 0 && end_index_to_end_at == 0)
                    return Sum_Bytes(missing_byte_value);

                ulong sum = 0;

                for (int i = starting_index_to_start_from; i + 3 < end_index_to_end_at; i += 4)
                {
                    ulong b0 = (uint)(Data[i].GetValueOrDefault(missing_byte_value) << 24);
                    ulong b1 = (uint)(Data[i + 1].GetValueOrDefault(missing_byte_value) << 16);
                    ulong b2 = (uint)(Data[i + 2].GetValueOrDefault(missing_byte_value) << 8);
                    ulong b3 = Data[i + 3].GetValueOrDefault(missing_byte_value);

                    sum += b0 | b1 | b2 | b3;
                }

                return sum;
            }

            /// <summary>
            /// Supports widths 4 and 8 only; any other value falls out of the switch and throws.
            /// With both indexes 0 it returns the all-ones value of the chosen width instead of a
            /// sum.
            /// </summary>
            public ulong Sum_Words(bool reverse_bytes, uint num_checksum_byte, byte missing_byte_value, int starting_index_to_start_from, int end_index_to_end_at)
            {
                switch (num_checksum_byte)
                {
                    case 4:
                    case 8:
                        if (starting_index_to_start_from == 0 && end_index_to_end_at == 0)
                        {
                            if (num_checksum_byte != 4)
                                return ulong.MaxValue;

                            return uint.MaxValue;
                        }

                        uint sum32 = 0;
                        ulong sum64 = 0;

                        for (int i = starting_index_to_start_from; i + 3 < end_index_to_end_at; i += 4)
                        {
                            Nullable<byte> b0 = Data[i];
                            Nullable<byte> b1 = Data[i + 1];
                            Nullable<byte> b2 = Data[i + 2];
                            Nullable<byte> b3 = Data[i + 3];

                            uint word;

                            // reverse_bytes reads each word little-endian, so 01 02 03 04 becomes
                            // 0x04030201; otherwise it becomes 0x01020304.
                            if (reverse_bytes)
                            {
                                word = b0.GetValueOrDefault(missing_byte_value)
                                     | ((uint)b1.GetValueOrDefault(missing_byte_value) << 8)
                                     | ((uint)b2.GetValueOrDefault(missing_byte_value) << 16)
                                     | ((uint)b3.GetValueOrDefault(missing_byte_value) << 24);
                            }
                            else
                            {
                                word = ((uint)b0.GetValueOrDefault(missing_byte_value) << 24)
                                     | ((uint)b1.GetValueOrDefault(missing_byte_value) << 16)
                                     | ((uint)b2.GetValueOrDefault(missing_byte_value) << 8)
                                     | b3.GetValueOrDefault(missing_byte_value);
                            }

                            // Both totals are kept; sum32 is a uint, so the 4-byte result holds
                            // only 32 bits, while sum64 keeps the carries for the 8-byte result.
                            sum32 += word;
                            sum64 += word;
                        }

                        if (num_checksum_byte == 4)
                            return sum32;

                        return sum64;
                }

                throw new Exception(StringUtils.Format("Does not support number of bytes = {} for checksum", num_checksum_byte));
            }

            public override string ToString()
            {
                return StringUtils.Format("0x{:X}: {}", Starting_Address, BitUtils.Format_Hex(Data));
            }
        }

        /// <summary>
        /// Collects parsed bytes in a map from address to byte, tracking the lowest and highest
        /// address seen and where the last Add ended, until Populate turns them into blocks.
        /// </summary>
        public class ReadCache
        {
            /// <summary>
            /// Starts at long.MaxValue so the first Add always lowers it; Highest_Addr starts at 0.
            /// </summary>
            public long Lowest_Addr = long.MaxValue;
            public long Highest_Addr;
            /// <summary>
            /// One past the end of the last Add; Add(hex_data) continues from here for rows that
            /// carry no address.
            /// </summary>
            public long Next_Addr;

            public TIDictionary<long, byte> Data = new TIDictionary<long, byte>();

            public ReadCache()
            {
            }

            public void Add(string hex_data)
            {
                // Formats Next_Addr as hex so an address-less row takes the same path as a row
                // with an address.
                this.Add(Next_Addr.ToString("X"), hex_data);
            }

            public void Add(string hex_addr, string hex_data)
            {
                // Example: Add("10", "AABB") stores 0xAA at 0x10 and 0xBB at 0x11, sets Next_Addr
                // to 0x12, and raises Highest_Addr to 0x11 if it was lower.
                long addr = BitUtils.To_UInt32(hex_addr);
                byte[] data = BitUtils.Parse_Hex_Bytes(hex_data, false, false);

                if (addr < Lowest_Addr)
                    Lowest_Addr = addr;

                Next_Addr = addr + data.Length;

                long high_addr = Next_Addr - 1;

                if (high_addr > Highest_Addr)
                    Highest_Addr = high_addr;

                for (int i = 0; i < data.Length; i++)
                    Data[addr + i] = data[i];
            }

            /// <summary>
            /// Same bookkeeping as the hex overload, for bytes already decoded; Construct uses it
            /// for Bin files.
            /// </summary>
            public void Add(long start_addr, byte[] data)
            {
                if (start_addr < Lowest_Addr)
                    Lowest_Addr = start_addr;

                Next_Addr = start_addr + data.Length;

                long high_addr = Next_Addr - 1;

                if (high_addr > Highest_Addr)
                    Highest_Addr = high_addr;

                for (int i = 0; i < data.Length; i++)
                    Data[start_addr + i] = data[i];
            }

            public void Populate(EepromData eeprom)
            {
                // Walks every address from lowest to highest, so the cost grows with the span,
                // gaps included. With no data Lowest_Addr stays above Highest_Addr and nothing is
                // added.
                long curr_addr = Lowest_Addr;

                while (curr_addr <= Highest_Addr)
                {
                    if (!Data.ContainsKey(curr_addr))
                    {
                        curr_addr++;
                        continue;
                    }

                    // find the next grouping of data from curr_addr
                    long next_addr = curr_addr;
                    int length = 0;
                    // Each run of consecutive addresses becomes one block, added in ascending
                    // order: keys 0x10, 0x11, 0x12 and 0x20 give a 3-byte block at 0x10 and a
                    // 1-byte block at 0x20.
                    while (next_addr <= Highest_Addr && this.Data.ContainsKey(next_addr))
                    {
                        length++;
                        next_addr++;
                    }

                    // copy out the data from data
                    byte[] block = new byte[length];
                    for (int i = 0; i < length; i++)
                        block[i] = this.Data[curr_addr + i];

                    eeprom.Add((uint)curr_addr, block);

                    // advance curr_addr
                    curr_addr += length;
                }
            }
        }

        /// <summary>
        /// Construct calls Parse once per line in file order, with a 1-based line number and the
        /// shared ReadCache; an implementation may keep state between lines.
        /// </summary>
        public abstract class Parser
        {
            public abstract void Parse(string line, int line_num, ReadCache read_cache);
        }

        // e.g.:
        //  !M 0000 0B6F 0FA4 2F30 0FD1 2F6E FFFF FF3E 0128 0113 0FD1 2F6B FFFF FF33 0128 0123 ;
        //0010 0B6F 0FA4 2F30 0FD1 2F6E FFFF FF3E 0128 0113 0FD1 2F6B FFFF FF33 0128 0123 ;
        //0020 0B6F 0FA4 2F30 0FD1 2F6E FFFF FF3E 0128 0113 0FD1 FF19 FF13 8C4C BC91 2140 ;
        public class CosmacParser : Parser
        {
            private bool Next_Line_Has_Address = true;

            private const string Hex_Digits = @"[A-Fa-f0-9]+";

            public override void Parse(string line, int line_num, ReadCache read_cache)
            {
                if (line_num == 1)
                {
                    Match m = Regex.Match(line, @"!M\s*([A-Fa-f0-9]+)\s+([A-Fa-f0-9]+)");

                    if (!m.Success)
                    {
                        if (Regex.Match(line, @"!M\s*([A-Fa-f0-9]+)\s+;").Success)
                        {
                            // this configuration is ok, it's an empty line, and we assume the next line has the address
                        }
                        else
                            throw new Exception("did not find expected !M sequence");
                    }
                    else
                    {
                        // this is an odd special case; it says it looks like:
                        // !M AAABBBB CCDD
                        // where AAA is the Cosmac address (which is 3 hex chars - straight from the doc) and BBBB are the first four data characters
                        // however, I only see this in their sample file, for the address AFFF, so this is a little odd, but we handle it anyway.
                        read_cache.Add(m.Result("$1"), m.Result("$2"));
                    }
                }
                else if (this.Next_Line_Has_Address)
                {
                    // After a line ending in ";" the row starts with an address; the address and
                    // its first data run go to the cache.
                    Match m = Regex.Match(line, @"([A-Fa-f0-9]+)+\s+([A-Fa-f0-9]+)");

                    if (!m.Success)
                        throw new Exception("did not find expected address data sequence");

                    read_cache.Add(m.Result("$1"), m.Result("$2"));
                }
                else
                {
                    // normal data row, just 32 bytes (a data physical row)
                    Match m = Regex.Match(line, Hex_Digits);

                    if (!m.Success)
                        throw new Exception("did not find expected hex data");

                    // A row with no address: its first hex run is stored at Next_Addr, right after
                    // the previous row's data.
                    read_cache.Add(m.Result("$&"));
                }

                // we have to do this because some rows don't have a trailing address (e.g. Battery EEPROM 0 1 and 2, at least)
                this.Next_Line_Has_Address = Regex.IsMatch(line, @";\s*$");
            }
        }

        // see PET pg 189, section 7-10.4
        // this seems to be common amoung Renesas "R8C" family chips, and it's the "screwed-up format" I've seen in a chipset's flash memory file
        // note that this one is "%41600800..." and NOT "%4166080A...". The other one is non-broken and should work with SREC. This is probably a legacy thing.
        public class TektronixExtendedBrokenParser : Parser
        {
            private const string Hex_Digits = @"[A-Fa-f0-9]";

            public override void Parse(string line, int line_num, ReadCache read_cache)
            {
                // '8' is a start-of-address marker in this broken scheme.
                Match m = Regex.Match(line, "^%[A-Fa-f0-9]{2}6[A-Fa-f0-9]{2}8([A-Fa-f0-9]{8})([A-Fa-f0-9]+)");

                // Lines that do not match the pattern are skipped without error; a match stores
                // the eight-digit group in $1 as the address and the remaining hex digits in $2 as
                // data.
                if (m.Success)
                    read_cache.Add(m.Result("$1"), m.Result("$2"));
            }
        }
        #endregion
    }
}
