using System;
using System.IO;
using CALTERIX;
using CALTERIX.Memory;

namespace CALTERIXExample
{
    /// <summary>
    /// A device whose memory is a SimulatedMemoryDriver reached in 1, 2, 4, 8 and 16 byte transfers.
    /// </summary>
    public class SimulatedDevice : MemoryDriverHelper
    {
        public readonly IMemoryDriver Memory;
        public SimulatedDevice(IMemoryDriver memory) { Memory = memory; }

        protected override void _Write_Byte(uint address, byte data) { Memory.Write(address, new[] { data }); }
        protected override void _Write_2_Bytes(uint address, byte[] data) { Memory.Write(address, data); }
        protected override void _Write_4_Bytes(uint address, byte[] data) { Memory.Write(address, data); }
        protected override void _Write_8_Bytes(uint address, byte[] data) { Memory.Write(address, data); }
        protected override void _Write_16_Bytes(uint address, byte[] data) { Memory.Write(address, data); }
        protected override byte _Read_Byte(uint address) { return Memory.Read(address, 1)[0]; }
        protected override byte[] _Read_2_Bytes(uint address) { return Memory.Read(address, 2); }
        protected override byte[] _Read_4_Bytes(uint address) { return Memory.Read(address, 4); }
        protected override byte[] _Read_8_Bytes(uint address) { return Memory.Read(address, 8); }
        protected override byte[] _Read_16_Bytes(uint address) { return Memory.Read(address, 16); }
    }

    static partial class Program
    {
        static partial void Register_Memory_Jobs()
        {
            Add_Job("eeprom", "<image file or 'sample'> [out folder] [srec_cat folder]  convert an EEPROM image between formats (srec_cat)", Eeprom_Job);
            Add_Job("memory", "<hex address> <hex bytes>  simulated device memory: read modes, block write/read", Memory_Job);
        }

        static void Eeprom_Job(string[] args)
        {
            string input = Arg(args, 0, "sample");
            string outdir = Arg(args, 1, Path.Combine(Path.GetTempPath(), "calterix-eeprom"));
            // srec_cat comes from Debian's srecord package, without the Windows ".exe".
            EepromData.Tools_Dir = Arg(args, 2, "/usr/bin");
            EepromData.Cat_EXE = "srec_cat";
            Directory.CreateDirectory(outdir);

            EepromData data;
            if (input == "sample")
            {
                data = EepromData.Create_Sample2(0x100, 0x12F);
                data.Add(0x200, BitUtils.Parse_Hex_Bytes("DE AD BE EF", false, false));
                Console.WriteLine("made sample image: 0x100-0x12F counting pattern, 0x200: DE AD BE EF");
            }
            else
            {
                data = new EepromData(input);
                Console.WriteLine("read {0} as {1}", input, data.Format_If_Read);
            }
            Console.WriteLine(data.ToLongString(EepromData.StringMode.Summary));
            Console.WriteLine("bytes={0} range=0x{1:X}-0x{2:X} sum=0x{3:X}", data.Num_Bytes, data.Starting_Address, data.Ending_Address, data.Sum_Bytes(0xFF));

            foreach (EepromData.Format format in new[] { EepromData.Format.SREC, EepromData.Format.UCD9125SREC, EepromData.Format.Intel,
                EepromData.Format.TektronixExtended, EepromData.Format.HexDump, EepromData.Format.Cosmac })
            {
                string file = Path.Combine(outdir, "image." + format.ToString().ToLower());
                data.Write(format, file);
                string first = File.ReadAllLines(file)[0];
                string result;
                if (format == EepromData.Format.HexDump)
                    result = "(write only)";
                else
                {
                    var back = new EepromData(format, file);
                    var cmp = data.Compare(back, false);
                    result = cmp.Are_Equal ? "read back equal" : "read back DIFFERENT: " + string.Join("; ", cmp.Error_Summary);
                }
                Console.WriteLine("{0,-18} {1,-40} {2}", format, first.Length > 40 ? first.Substring(0, 40) : first, result);
            }

            string bin = Path.Combine(outdir, "image.bin");
            File.WriteAllBytes(bin, data.Block_Range(data.Starting_Address, data.Starting_Address + 0x2F, 0xFF));
            var from_bin = new EepromData(EepromData.Format.Bin, bin);
            Console.WriteLine("Bin: read {0} bytes from {1}, first 4: {2}", from_bin.Num_Bytes, bin, BitUtils.Format_Hex(from_bin.Block_Range(0, 3, null)));

            uint start = data.Starting_Address, end = data.Ending_Address;
            Console.WriteLine("block 0x{0:X}-0x{1:X}: {2}", start, start + 7, BitUtils.Format_Hex(data.Block_Range(start, start + 7, null)));
            Console.WriteLine("block 0x{0:X}-0x{1:X} (missing bytes as FF): {2}", end - 1, end + 2, BitUtils.Format_Hex(data.Block_Range(end - 1, end + 2, 0xFF)));
            var moved = new EepromData(Path.Combine(outdir, "image.srec"));
            moved.Relocate(0x1000);
            Console.WriteLine("relocated by 0x1000: starts 0x{0:X}, compare with original: {1} address mismatches", moved.Starting_Address, data.Compare(moved, false).Num_Address_Mismatch);
            byte[] word = data.Block_Range(data.Starting_Address, data.Starting_Address + 1, 0xFF);
            Console.WriteLine("PEC for write-word to 0x5A cmd 0x21 data {0}: 0x{1:X2}", BitUtils.Format_Hex(word), EepromData.PEC_Byte(0x5A, 0x21, false, word));
        }

        static void Memory_Job(string[] args)
        {
            uint address = BitUtils.To_UInt32(Arg(args, 0, "0x13"));
            byte[] data = BitUtils.Parse_Hex_Bytes(args.Length > 1 ? string.Join(" ", args, 1, args.Length - 1) : "00 11 22 33 44 55 66 77 88 99", false, false);

            foreach (SimulatedMemoryDriver.ReadMode mode in Enum.GetValues(typeof(SimulatedMemoryDriver.ReadMode)))
            {
                IMemoryDriver sim = new SimulatedMemoryDriver(mode, 0x00, 0xFFFF, 0xA5);
                string first = BitUtils.Format_Hex(sim.Read(address, 4));
                string second = BitUtils.Format_Hex(sim.Read(address, 4));
                Console.WriteLine("{0,-38} first read {1}, second read {2}", mode, first, second);
            }

            var driver = new SimulatedMemoryDriver(SimulatedMemoryDriver.ReadMode.DefaultOrLastReadOrWrite, 0x00, 0xFFFF, 0xFF);
            var device = new SimulatedDevice(driver);
            device.WroteMemory += (s, e) => Console.WriteLine("  " + e.Message);
            device.ReadMemory += (s, e) => Console.WriteLine("  " + e.Message);
            Console.WriteLine("write {0} byte(s) at 0x{1:X} through MemoryDriverHelper:", data.Length, address);
            device.Write(address, data, 0, data.Length);
            Console.WriteLine("read them back:");
            byte[] back = device.Read(address, data.Length);
            Console.WriteLine("read back {0}: {1}", BitUtils.Format_Hex(back), BitUtils.Are_Equal(back, data) ? "equal" : "DIFFERENT");
            try { driver.Read(0xFFFE, 4); }
            catch (TIException e) { Console.WriteLine("outside the range: " + e.Message); }
        }
    }
}
