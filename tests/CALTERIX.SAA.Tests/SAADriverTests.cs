using System;
using System.Collections.Generic;
using System.Linq;
using CALTERIX.SAA;
using Hid.Simulation;
using Xunit;

namespace CALTERIX.SAA.Tests
{
    /// <summary>
    /// SMBusAdapter through SAADriver and the SAADriver jobs, against the simulated SAA adapter of
    /// the HID stand-in (stubs/Hid).
    /// </summary>
    public class SAADriverTests : IDisposable
    {
        const byte Dev = 0x58;
        readonly SMBusAdapter Saa = SMBusAdapterTests.Discover(a => a.Driver_SAA != null);

        public void Dispose()
        {
            SimulatedHidDevice.SAA_Adapter.Attach();
            Saa.Set_Pull_Ups(SMBusAdapter.ResistorValue.Ohm22k, SMBusAdapter.ResistorValue.Ohm22k, SMBusAdapter.ResistorValue.Ohm22k);
        }

        [Fact]
        public void Discover_finds_the_SAA_adapter_first()
        {
            Assert.Equal(1, Saa.Number);
            Assert.Equal(new Version(1, 0, 11), Saa.Version);
            Assert.Equal("SAA00001", Saa.Driver_SAA.Serial_Number);
            Assert.False(Saa.Firmware_Upgrade_Required);
        }

        [Fact]
        public void Bus_requests_read_back_through_the_SAA_adapter()
        {
            Assert.Equal(SAAStatus.Success, Saa.Write_Byte(Dev, 0x01, 0x5A));
            Assert.Equal(0x5A, Saa.Read_Byte(Dev, 0x01).Byte);
            Assert.Equal(SAAStatus.Success, Saa.Write_Word(Dev, 0x21, 0x12, 0x34));
            Assert.Equal(0x1234, Saa.Read_Word(Dev, 0x21).Word.To_Uint16());
            Assert.Equal(SAAStatus.Success, Saa.Write_Block(Dev, 0x9A, "A1B2C3"));
            Assert.Equal("0xA1B2C3", Saa.Read_Block(Dev, 0x9A).Block.Hex);
            Saa.Send_Byte(Dev, 0x01);
            Assert.Equal(0x5A, Saa.Receive_Byte(Dev).Byte);
            Assert.Equal(0xBEEF, Saa.Process_Call(Dev, 0x22, 0xBE, 0xEF).Word.To_Uint16());
            Assert.Equal(SAAStatus.Success, Saa.I2C_Write(Dev, 0x40, 7, 8, 9));
            Assert.Equal(new byte[] { 7, 8 }, Saa.I2C_Read(Dev, 0x40, 2).Bytes);
            Assert.Equal(SAAStatus.Success, Saa.Set_Control(2, true));
            Assert.Equal(LogicLevel.High, Saa.Get_Control(2).Level);
            Assert.Equal(LogicLevel.High, Saa.Get_SMBus_Alert().Level);
            // With PEC on, the MSP430 word write is a raw frame whose byte count is 2.
            Saa.Set_PEC_Enabled(true);
            Assert.Equal(SAAStatus.Success, Saa.Write_Word_MSP430(Dev, 0x45, 0x12, 0x34));
            Saa.Set_PEC_Enabled(false);
            Assert.Equal(2, Saa.Read_Byte(Dev, 0x45).Byte);
        }

        [Fact]
        public void Page_plus_writes_and_reads_one_page()
        {
            Assert.Equal(SAAStatus.Success, Saa.Page_Plus_Write_Word(Dev, 0x21, 1, 0x0A, 0x0B));
            Assert.Equal(SAAStatus.Success, Saa.Page_Plus_Write_Byte(Dev, 0x01, 2, 0x80));
            Assert.Equal(0x0A0B, Saa.Page_Plus_Read_Word(Dev, 0x21, 1).Word.To_Uint16());
            Assert.Equal(0x80, Saa.Page_Plus_Read_Byte(Dev, 0x01, 2).Byte);
            Saa.Write_Byte(Dev, 0x00, 1);   // PAGE 1
            Assert.Equal(0x0A0B, Saa.Read_Word(Dev, 0x21).Word.To_Uint16());
            Saa.Write_Byte(Dev, 0x00, 0);
            Assert.Equal(SAAStatus.InvalidLength, Saa.Page_Plus_Read_Byte(Dev, 0x21, 1).SAA_Status);
        }

        [Fact]
        public void Absent_device_NACKs_and_an_unplugged_adapter_times_out()
        {
            Assert.Equal(SAAStatus.InvalidResponse, Saa.Write_Byte(0x7A, 0x01, 0x00));
            Assert.Equal("NACK", Saa.Read_Word(0x05, 0x01).SAA_Status_String);
            SimulatedHidDevice.SAA_Adapter.Detach();
            Assert.Equal(SAAStatus.AdapterDetached, Saa.Read_Byte(Dev, 0x01).SAA_Status);
            // I2C requests skip the attach check and wait for a reply that never comes.
            Assert.Equal(SAAStatus.Timeout, Saa.I2C_Read(Dev, 0x40, 2).SAA_Status);
            Assert.Equal(1, Saa.Statistics.numI2cReadReadByteErrors);
        }

        [Fact]
        public void Firmware_too_old_for_a_feature_is_refused()
        {
            Assert.Equal(SAAStatus.SAAFirmwareDoesNotSupportParallelMode, Saa.Set_Parallel_Mode(true));
            // 58-byte blocks need firmware 1.0.13.
            Assert.Equal(SAAStatus.InvalidLength, Saa.Write_Block(Dev, 0x30, new byte[40]));
            Assert.Equal(SAAStatus.Success, Saa.Write_Block(Dev, 0x30, new byte[32]));
            Assert.Throws<Exception>(() => Saa.Driver_SAA.Download_Firmware(new Version(1, 0, 12), false));
            SimulatedHidDevice.SAA_Adapter.Firmware_Version = new Version(1, 0, 14);
            try
            {
                var newer = SMBusAdapterTests.Discover(a => a.Driver_SAA != null);
                Assert.Equal(SAAStatus.Success, newer.Write_Block(Dev, 0x30, new byte[40]));
            }
            finally { SimulatedHidDevice.SAA_Adapter.Firmware_Version = new Version(1, 0, 11); }
        }

        [Fact]
        public void EEPROM_blocks_write_read_and_check_their_range()
        {
            var driver = Saa.Driver_SAA;
            Assert.Equal(SAAStatus.Success, driver.writeEeprom(0x1FE0, 3, new byte[] { 1, 2, 3 }));
            var data = new byte[3];
            Assert.Equal(SAAStatus.Success, driver.readEeprom(0x1FE0, 3, ref data));
            Assert.Equal(new byte[] { 1, 2, 3 }, data);
            Assert.Equal(SAAStatus.InvalidAddress, driver.writeEeprom(0x2000, 1, new byte[1]));
            Assert.Equal(SAAStatus.InvalidLength, driver.readEeprom(0, 33, ref data));
            Assert.Equal(SAAStatus.InvalidLength, driver.readEeprom(0x1FFF, 2, ref data));
        }

        [Fact]
        public void Firmware_download_rewrites_the_EEPROM_and_verify_checks_it()
        {
            var driver = Saa.Driver_SAA;
            var progress = new List<int>();
            driver.FirmwareDownloadProgress += (s, e) => progress.Add(e.Percent_Complete);
            driver.writeEeprom(0x100, 2, new byte[] { 0x12, 0x34 });
            driver.Download_Firmware(new Version(1, 0, 13), true);
            Assert.Equal(0xFF, SimulatedHidDevice.SAA_Adapter.Eeprom[0x100]);
            Assert.Equal(Enumerable.Range(1, 98), progress.Distinct());
            driver.writeEeprom(0x100, 1, new byte[] { 0 });
            var ex = Assert.Throws<Exception>(() => driver.Verify_Firmware_On_SAA(Enumerable.Repeat((byte)0xFF, 8192).ToArray()));
            Assert.Contains("at address 256, offset 0 the EEPROM contained 0x00", ex.Message);
        }

        [Fact]
        public void Test_program_passes_only_with_the_bus_pulled_up()
        {
            Assert.Equal(SAAStatus.Success, Saa.Driver_SAA.runTestProgram());
            Saa.Set_Pull_Ups(SMBusAdapter.ResistorValue.OpenDrain, SMBusAdapter.ResistorValue.Ohm22k, SMBusAdapter.ResistorValue.Ohm22k);
            Assert.Equal(SAAStatus.InvalidResponse, Saa.Driver_SAA.runTestProgram());
        }
    }
}
