using System;
using System.IO;
using CALTERIX;
using CALTERIX.Memory;
using Xunit;

namespace CALTERIX.Tests
{
    public class Device : MemoryDriverHelper
    {
        public readonly IMemoryDriver Memory;
        public string Log = "";
        public Device(IMemoryDriver memory) { Memory = memory; }
        byte[] R(uint a, uint n) { Log += "R" + n + "@" + a.ToString("X") + " "; return Memory.Read(a, n); }
        void W(uint a, byte[] d) { Log += "W" + d.Length + "@" + a.ToString("X") + " "; Memory.Write(a, d); }
        protected override void _Write_Byte(uint address, byte data) { W(address, new[] { data }); }
        protected override void _Write_2_Bytes(uint address, byte[] data) { W(address, data); }
        protected override void _Write_4_Bytes(uint address, byte[] data) { W(address, data); }
        protected override void _Write_8_Bytes(uint address, byte[] data) { W(address, data); }
        protected override void _Write_16_Bytes(uint address, byte[] data) { W(address, data); }
        protected override byte _Read_Byte(uint address) { return R(address, 1)[0]; }
        protected override byte[] _Read_2_Bytes(uint address) { return R(address, 2); }
        protected override byte[] _Read_4_Bytes(uint address) { return R(address, 4); }
        protected override byte[] _Read_8_Bytes(uint address) { return R(address, 8); }
        protected override byte[] _Read_16_Bytes(uint address) { return R(address, 16); }
    }

    public class MemoryTests
    {
        static EepromData Sample()
        {
            var data = EepromData.Create_Sample2(0x100, 0x12F);
            data.Add(0x200, new byte[] { 0xDE, 0xAD });
            return data;
        }

        static string Dir()
        {
            EepromData.Tools_Dir = "/usr/bin";
            EepromData.Cat_EXE = "srec_cat";
            string dir = Path.Combine(Path.GetTempPath(), "calterix-eeprom-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Theory]
        [InlineData(EepromData.Format.SREC, "S0")]
        [InlineData(EepromData.Format.UCD9125SREC, "S0")]
        [InlineData(EepromData.Format.Intel, ":02")]
        [InlineData(EepromData.Format.TektronixExtended, "%")]
        [InlineData(EepromData.Format.Cosmac, "!M")]
        public void Eeprom_image_written_by_srec_cat_reads_back_equal(EepromData.Format format, string start)
        {
            var data = Sample();
            string file = Path.Combine(Dir(), "image");
            data.Write(format, file);
            Assert.StartsWith(start, File.ReadAllText(file));
            var back = new EepromData(format, file);
            var cmp = data.Compare(back, false);
            Assert.True(cmp.Are_Equal, string.Join("; ", cmp.Error_Summary));
            Assert.Equal(0x32, back.Num_Bytes);
        }

        [Fact]
        public void Eeprom_formats_detected_binary_and_hexdump()
        {
            string dir = Dir();
            var data = Sample();
            data.Write(EepromData.Format.HexDump, Path.Combine(dir, "dump"));
            Assert.StartsWith("00000100: 00 01 02 03", File.ReadAllText(Path.Combine(dir, "dump")));
            Assert.Contains("100 AB ", new EepromData(0x100, new byte[] { 0xAB }).ToLongString(EepromData.StringMode.HexDump));
            data.Write("Intel", Path.Combine(dir, "i.hex"));
            Assert.Equal(EepromData.Format.Intel, new EepromData(Path.Combine(dir, "i.hex")).Format_If_Read);
            File.WriteAllBytes(Path.Combine(dir, "x.bin"), new byte[40]);
            var bin = new EepromData(Path.Combine(dir, "x.bin"));
            Assert.Equal(40, bin.Num_Bytes);
            Assert.Equal(EepromData.Format.Intel, EepromData.Parse_Format_Arg("hex"));
            Assert.Throws<TIException>(() => EepromData.Parse_Format_Arg("zip"));
            File.WriteAllText(Path.Combine(dir, "t.txt"), "hello");
            Assert.Throws<TIException>(() => new EepromData(Path.Combine(dir, "t.txt")));
            EepromData.Tools_Dir = dir;
            Assert.Throws<TIException>(() => data.Write(EepromData.Format.SREC, Path.Combine(dir, "none.srec")));
            EepromData.Tools_Dir = "/usr/bin";
        }

        [Fact]
        public void Eeprom_blocks_sums_relocation_compare_and_pec()
        {
            var data = Sample();
            Assert.Equal(new byte[] { 0x2E, 0x2F, 0xFF, 0xFF }, data.Block_Range(0x12E, 0x131, 0xFF));
            Assert.Throws<TIException>(() => data.Block_Range(0x12E, 0x131, null));
            Assert.Equal(0x468UL + 0xDE + 0xAD, data.Sum_Bytes(0));
            var moved = Sample();
            moved.Relocate(0x10);
            Assert.Equal(0x110u, moved.Starting_Address);
            var cmp = data.Compare(moved, true);
            Assert.False(cmp.Are_Equal);
            Assert.True(cmp.Num_Match_Address_But_Not_Data > 0);
            var same = Sample();
            same.Update(0x105, 0x99);
            Assert.Single(data.Compare(same, false).Differences);
            Assert.Throws<TIException>(() => same.Update(0x150, 1));
            // PEC of a write-word to address 0x5A: CRC-8 over B4 21 00 01
            Assert.Equal(BitUtils.SMBus_CRC8(new byte[] { 0xB4, 0x21, 0x00, 0x01 }), EepromData.PEC_Byte(0x5A, 0x21, false, new byte[] { 0, 1 }));
            Assert.Equal(BitUtils.SMBus_CRC8(new byte[] { 0xB4, 0x21, 0x02, 0x00, 0x01 }), EepromData.PEC_Byte(0x5A, 0x21, true, new byte[] { 0, 1 }));
        }

        [Fact]
        public void Simulated_memory_read_modes()
        {
            IMemoryDriver keep = new SimulatedMemoryDriver(SimulatedMemoryDriver.ReadMode.DefaultOrLastReadOrWrite, 0xA5);
            Assert.Equal(new byte[] { 0xA5, 0xA5 }, keep.Read(0x10, 2));
            keep.Write(0x11, new byte[] { 7 });
            Assert.Equal(new byte[] { 0xA5, 7 }, keep.Read(0x10, 2));

            IMemoryDriver first = new SimulatedMemoryDriver(SimulatedMemoryDriver.ReadMode.RandomDataForFirstReadOnly, 0);
            Assert.Equal(first.Read(0, 64), first.Read(0, 64));
            IMemoryDriver power = new SimulatedMemoryDriver(SimulatedMemoryDriver.ReadMode.RandomDataWithConstantPowerOnDefault, 0xA5);
            Assert.Equal(new byte[] { 0xA5, 0xA5 }, power.Read(0, 2));
            IMemoryDriver always = new SimulatedMemoryDriver(SimulatedMemoryDriver.ReadMode.RandomDataAlways, 0);
            Assert.NotEqual(always.Read(0, 64), always.Read(0, 64));

            IMemoryDriver bounded = new SimulatedMemoryDriver(SimulatedMemoryDriver.ReadMode.DefaultOrLastReadOrWrite, 0x100, 0x1FF, 0);
            Assert.Throws<TIException>(() => bounded.Read(0x1FE, 4));
            Assert.Throws<TIException>(() => bounded.Write(0xFF, new byte[1]));
        }

        [Fact]
        public void Memory_helper_splits_blocks_into_aligned_transfers()
        {
            var device = new Device(new SimulatedMemoryDriver(SimulatedMemoryDriver.ReadMode.DefaultOrLastReadOrWrite, 0xFF));
            byte[] data = BitUtils.Parse_Hex_Bytes("00 11 22 33 44 55 66 77 88 99", false, false);
            device.Write(0x13, data, 0, data.Length);
            Assert.Equal("W1@13 W4@14 W4@18 W1@1C ", device.Log);
            device.Log = "";
            Assert.Equal(data, device.Read(0x13, data.Length));
            Assert.Equal("R1@13 R4@14 R4@18 R1@1C ", device.Log);
            device.Log = "";
            device.Read(0x20, 18);
            Assert.Equal("R16@20 R2@30 ", device.Log);
            Assert.Throws<TIException>(() => device.Read(0x22, 8));
            Assert.Throws<TIException>(() => device.Read(0x20, 0));
        }

        [Fact]
        public void Memory_map_input_checksum_reads_a_map_file_open_for_reading()
        {
            string map = Path.Combine(Dir(), "app.map");
            File.WriteAllText(map, "abc");
            string checksum = MemoryMapInput.From_Files(map).MD5_Checksum();
            using (new FileStream(map, FileMode.Open, FileAccess.Read, FileShare.Read))
                Assert.Equal(checksum, MemoryMapInput.From_Files(map).MD5_Checksum());
        }
    }
}
