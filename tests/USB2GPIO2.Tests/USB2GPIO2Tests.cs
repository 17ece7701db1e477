using System;
using System.IO;
using System.Threading;
using CALTERIX.USB2GPIO2;
using Xunit;

namespace USB2GPIO2.Tests
{
    /// <summary>
    /// Each menu group of the console program, through its own command classes, against the board
    /// stand-in (stubs/usb2gpio, loaded as libUSB2GPIOv2.so). One class: the board is one device.
    /// </summary>
    public class USB2GPIO2Tests
    {
        static USB2GPIO2Tests()
        {
            // DriverLoader names its temp folder after the entry assembly, which the test host
            // lacks; the stand-in binds from next to the test assembly as it does for the program.
            DriverLoader.Loaded = true;
        }

        static string Run(Action action)
        {
            TextWriter old = Console.Out;
            StringWriter sw = new StringWriter();
            Console.SetOut(sw);
            try { action(); } finally { Console.SetOut(old); }
            return sw.ToString();
        }

        static void Connect()
        {
            Assert.Equal(0, Communication.FindPAMBoards());
            Assert.True(Communication.Connectdevice(1));
        }

        [Fact]
        public void FindConnectClose()
        {
            string output = Run(() =>
            {
                Connect();
                Communication.DisconnectDevice();
                Connect();
            });
            Assert.Contains("1. USB2GPIO2 board", output);
            Assert.Contains("Old device doesn't exists.", output);
            Assert.Contains("Device Opened Successfully", output);
            Assert.True(Communication.handle > 0);
        }

        [Fact]
        public void SystemNamePullUpsAndFlash()
        {
            int pullups = 0;
            string output = Run(() =>
            {
                Connect();
                Communication.SetBoardName("Läb 1");
                Communication.GetBoardName();
                Communication.SetPullupResistorConfig(0xF7, 0x93);
                Communication.GetPullupResistorConfig(0x0F, out pullups);
                Communication.SaveConfigurationsToFlash();
                Communication.GetConfigfromFlash();
            });
            Assert.Contains("Board Name: Läb 1", output);
            Assert.Equal(0x03, pullups);
            Assert.Contains("Resistor Condifuguration:0x93", output);
        }

        [Fact]
        public void SMBusWritesReadBack()
        {
            int word = 0;
            byte[] block = null, shortBlock = null;
            string output = Run(() =>
            {
                Connect();
                SMBus_Commands.SMBusWriteDataWord(0x50, 0x10, 0x1234);
                SMBus_Commands.SMBusReadWord(0x50, 0x10, out word);
                SMBus_Commands.SMBusWrite64(0x50, 0x11, 0x0123456789ABCDEF);
                SMBus_Commands.SMBusRead64(0x50, 0x11);
                SMBus_Commands.SMBusWriteBlock(0x50, 0x12, "A1B2C3", 3);
                SMBus_Commands.SMBusReadBlock(0x50, 0x12, out block);
                // a count above the bytes typed sends only those bytes
                SMBus_Commands.SMBusWriteBlock(0x50, 0x13, "D4E5", 4);
                SMBus_Commands.SMBusReadBlock(0x50, 0x13, out shortBlock);
            });
            Assert.Equal(new byte[] { 0xE5, 0xD4 }, shortBlock);
            Assert.Equal(0x1234, word);
            Assert.Contains("Received Word: 0x0123456789ABCDEF", output);
            Assert.Equal(new byte[] { 0xC3, 0xB2, 0xA1 }, block);
        }

        [Fact]
        public void PMBusGroupCommandAlertsAndZoneRead()
        {
            int data = 0;
            // two records: write byte 0x80 to STATUS_BYTE of 0x20, write word 0x0190 to 0x21 of 0x21
            byte[] group = { 2, 0x0A, 0x20, 0x78, 0x80, 0x0C, 0x21, 0x21, 0x90, 0x01 };
            string output = Run(() =>
            {
                Connect();
                PMBus_Commands.PMBusGroupCommand(group, group.Length);
                PMBus_Commands.PMBusGetAllARA();
                PMBus_Commands.PMBusZoneReadWord(0x28, 0x00, 0x21);
                PMBus_Commands.PMBusExtendedWriteDataByte(0x20, 0xFE, 0x01, 0x5A);
                PMBus_Commands.PMBusExtendedReadDataByte(0x20, 0xFE, 0x01, out data);
            });
            Assert.Contains("Last Executed Slave Address: 0x21", output);
            Assert.Contains("Slave Address: 0x20\nAlert Pin status: High", output.Replace("\r", ""));
            Assert.Contains("Slave Address :0x\n42Data :0x\n9001", output.Replace("\r", ""));
            Assert.Equal(0x5A, data);
        }

        [Fact]
        public void ScriptWrittenReadBackAndRun()
        {
            string script = Path.GetTempFileName(), transfer = Path.GetTempFileName();
            File.WriteAllBytes(script, new byte[] { 1, 0x30, 2, 3, 0, 0, 2, 0x30, 1 });
            File.WriteAllBytes(transfer, new byte[] { 0x05, 0x77 });
            string output = Run(() =>
            {
                Connect();
                Script_Commands.ScriptResetBuffer(4);
                Script_Commands.ScriptBufferWrite("demo", 1, 0, script);
                Script_Commands.ScriptBufferWrite("demo", 2, 0, transfer);
                Script_Commands.ScriptReadBuffer(1, 0, 9, 100);
                Script_Commands.ScriptStartScriptExec();
                Script_Commands.ScriptGetScriptExecStatus();
                Script_Commands.ScriptResumeScriptExec();
                Script_Commands.ScriptInitiateReadReceiveFIFO(4);
                Script_Commands.ScriptGetDataReadFromReceiveFIFO(4);
            });
            Assert.Contains("Data: 01 30 02 03 00 00 02 30 01", output);
            Assert.Contains("Script Status: Paused", output);
            Assert.Contains("Number of Bytes Read: 1\nData: 77", output.Replace("\r", ""));
        }

        [Fact]
        public void I2CWriteThenWriteRead()
        {
            byte[] read = null, block = null;
            Run(() =>
            {
                Connect();
                I2C_Commands.I2CWrite(0x60, new byte[] { 0x10, 0xCA, 0xFE }, 3);
                I2C_Commands.I2CWriteRead(0x60, new byte[] { 0x10 }, 1, 2, out read);
                // a count above the bytes typed sends only those bytes
                I2C_Commands.I2CWrite(0x60, new byte[] { 0x20, 0xAB }, 4);
                SMBus_Commands.SMBusReadBlock(0x60, 0x20, out block);
            });
            Assert.Equal(new byte[] { 0xCA, 0xFE }, read);
            Assert.Equal(new byte[] { 0xAB }, block);
        }

        [Fact]
        public void BurstWriteThenRead()
        {
            string output = Run(() =>
            {
                Connect();
                BurstI2C_Commands.BurstI2CWrite(0x61, 2, 10, "BB22AA11", 4);
                BurstI2C_Commands.BurstI2CRead(0x61, 1, 3, 10);
            });
            Assert.Contains("Number of Bytes Written: 4", output);
            Assert.Contains("Received Word: 0xBBBBBB", output);
        }

        [Fact]
        public void BusMonitorRecordsTransfers()
        {
            File.Delete("I2CMonData.txt");
            Run(() =>
            {
                Connect();
                I2CBusMonitor_Commands.StartI2CBusMonitor(16, 1000);
                SMBus_Commands.SMBusWriteDataByte(0x52, 0x01, 0x7E);
                I2CBusMonitor_Commands.StopI2CBusMonitor();
            });
            I2CBusMonitor.thr.Join(1000);
            Assert.Equal("S 52 W 01 7E P\n", File.ReadAllText("I2CMonData.txt"));
        }

        [Fact]
        public void NoBoardFound()
        {
            Environment.SetEnvironmentVariable("USB2GPIO_BOARDS", "0");
            try
            {
                bool connected = true;
                string output = Run(() =>
                {
                    Assert.Equal(-1, Communication.FindPAMBoards());
                    connected = Communication.Connectdevice(1);
                });
                Assert.False(connected);
                Assert.Contains("Error: USB2GPIO board not found", output);
            }
            finally
            {
                Environment.SetEnvironmentVariable("USB2GPIO_BOARDS", null);
            }
        }

        [Fact]
        public void ErrorStatusText()
        {
            string output = Run(() =>
            {
                Connect();
                Communication.EraseFlash(0x1234);
                Assert.Equal("No Error Status", Communication.GetErrorStatus(12345));
            });
            Assert.Contains("Error erasing FLASH\nError: invalid erase key", output.Replace("\r", ""));
        }

        [Fact]
        public void BadHandle()
        {
            int status = 0;
            string output = Run(() =>
            {
                Connect();
                int good = Communication.handle;
                Communication.handle = good + 1000;
                status = SMBus_Commands.SMBusPecEnable();
                Communication.handle = good;
            });
            Assert.NotEqual(0, status);
            Assert.Contains("Error enabling PEC\nError: invalid device handle", output.Replace("\r", ""));
        }
    }
}
