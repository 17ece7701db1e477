using System;
using System.IO;
using System.Linq;
using CALTERIX;
using CALTERIX.SAA;
using Hid.Simulation;

namespace CALTERIXExample
{
    /// <summary>
    /// SMBus/PMBus adapter jobs: SMBusAdapter, TIBusAdapters, SMBusI2CCommand, the offline adapters
    /// and SAADriver. Addresses, commands and data are hex; the adapter is its number from Discover
    /// (1 the SAA adapter, 2 the USB-TO-GPIO2 board, with the stand-ins).
    /// </summary>
    static partial class Program
    {
        static partial void Register_SAA_Jobs()
        {
            Add_Job("adapters", "list the adapters Discover finds", a => Adapters());
            Add_Job("smbus", "[adapter addr cmd hexdata] write byte/word/block, read back, send/receive byte, process calls", Smbus);
            Add_Job("i2c", "[adapter addr cmd hexdata] I2C write and read back", I2c);
            Add_Job("pageplus", "[adapter addr cmd page hexword] PAGE_PLUS write and read of a word", PagePlus);
            Add_Job("lines", "[adapter line level addr] set and read a control line; SMBALERT# with the device's STATUS_BYTE set and clear", Lines);
            Add_Job("settings", "[adapter speedkHz pec name timeoutms] pull-ups, bus speed, PEC, board name, clock timeout, save", Settings);
            Add_Job("facade", "[adapter addr cmd hexword] TIBusAdapters by adapter number, with its events", Facade);
            Add_Job("script", "[file] run a script: lines '<request> <adapter> <addr> <cmd> [hexdata]' or 'Pause <ms>'", Script);
            Add_Job("offline", "[addr cmd hexword] the offline adapters' answers", Offline);
            Add_Job("unplug", "[adapter] unplug and plug in a simulated adapter", Unplug);
            Add_Job("saa", "version, serial number and test program of the SAA adapter", a => Saa_Info());
            Add_Job("saafw", "[version] download firmware to the SAA adapter and verify it", Saa_Firmware);
            Add_Job("saaeeprom", "[address hexdata] EEPROM block write and read on the SAA adapter", Saa_Eeprom);
        }

        static byte Hex(string[] args, int i, string fallback)
        {
            return BitUtils.Parse_Hex_Byte(Arg(args, i, fallback));
        }

        /// <summary>
        /// Discovers, selects the adapter by number and returns it.
        /// </summary>
        static SMBusAdapter Select(string number)
        {
            var found = SMBusAdapter.Discover();
            Console.WriteLine("Discover found {0} adapter(s)", found);
            SMBusAdapter.Default_Adapter_Num = int.Parse(number);
            if (SMBusAdapter.Adapter == null || SMBusAdapter.Adapter.Number != SMBusAdapter.Default_Adapter_Num)
                throw new Exception("no adapter #" + number);
            Console.WriteLine("Using {0}, firmware {1}", SMBusAdapter.Adapter, SMBusAdapter.Adapter.Version);
            return SMBusAdapter.Adapter;
        }

        static void Show(string what, object result)
        {
            Console.WriteLine("{0,-28} {1}", what, result);
        }

        static void Adapters()
        {
            Console.WriteLine("Discover found {0} adapter(s)", SMBusAdapter.Discover());
            foreach (var adapter in SMBusAdapter.Adapters)
                Console.WriteLine("#{0} {1}, firmware {2}, attached {3}", adapter.Number, adapter.ToString(true), adapter.Version, adapter.Is_Attached);
        }

        static void Smbus(string[] args)
        {
            var adapter = Select(Arg(args, 0, "1"));
            byte addr = Hex(args, 1, "58"), cmd = Hex(args, 2, "21");
            var data = BitUtils.Parse_Hex_Bytes(Arg(args, 3, "1234"), false, false);
            adapter.Clear_Statistics();
            if (data.Length == 1)
            {
                Show("Write_Byte", SAA.Status(adapter.Write_Byte(addr, cmd, data[0])));
                Show("Read_Byte", adapter.Read_Byte(addr, cmd));
            }
            else if (data.Length == 2)
            {
                Show("Write_Word", SAA.Status(adapter.Write_Word(addr, cmd, data)));
                Show("Read_Word", adapter.Read_Word(addr, cmd));
                Show("Process_Call", adapter.Process_Call(addr, cmd, data[0], data[1]));
            }
            else
            {
                Show("Write_Block", SAA.Status(adapter.Write_Block(addr, cmd, data)));
                Show("Read_Block", adapter.Read_Block(addr, cmd));
            }
            Show("Send_Byte", SAA.Status(adapter.Send_Byte(addr, cmd)));
            Show("Receive_Byte", adapter.Receive_Byte(addr));
            Show("Block_Write_Block_Read", adapter.Block_Write_Block_Read_Process_Call(addr, cmd, data));
            Show("Requests counted", adapter.Statistics.numWriteByte + adapter.Statistics.numWriteWord + adapter.Statistics.numWriteBlock
                 + adapter.Statistics.numReadByte + adapter.Statistics.numReadWord + adapter.Statistics.numReadBlock + adapter.Statistics.numSendByte
                 + adapter.Statistics.numReceiveByte + adapter.Statistics.numProcessCall + adapter.Statistics.numBlockWriteBlockReadProcessCall);
        }

        static void I2c(string[] args)
        {
            var adapter = Select(Arg(args, 0, "1"));
            byte addr = Hex(args, 1, "50"), cmd = Hex(args, 2, "10");
            var data = BitUtils.Parse_Hex_Bytes(Arg(args, 3, "C0FFEE"), false, false);
            Show("I2C_Write", SAA.Status(adapter.I2C_Write(addr, cmd, data)));
            Show("I2C_Read", adapter.I2C_Read(addr, cmd, data.Length));
        }

        static void PagePlus(string[] args)
        {
            var adapter = Select(Arg(args, 0, "1"));
            byte addr = Hex(args, 1, "58"), cmd = Hex(args, 2, "21"), page = Hex(args, 3, "01");
            var word = BitUtils.Parse_Hex_Bytes(Arg(args, 4, "0ABC"), false, false);
            Show("Page_Plus_Write_Word", SAA.Status(adapter.Page_Plus_Write_Word(addr, cmd, page, word)));
            Show("Page_Plus_Read_Word", adapter.Page_Plus_Read_Word(addr, cmd, page));
        }

        static void Lines(string[] args)
        {
            var adapter = Select(Arg(args, 0, "1"));
            int line = int.Parse(Arg(args, 1, "2"));
            var level = (LogicLevel)Enum.Parse(typeof(LogicLevel), Arg(args, 2, "High"), true);
            byte addr = Hex(args, 3, "58");
            SMBusAdapter.ControlLineUpdated += (s, e) => Console.WriteLine("  event: " + e.Msg);
            SMBusAdapter.SMBusAlertLineUpdated += (s, e) => Console.WriteLine("  event: " + e.Msg);
            Show("Set_Control", SAA.Status(adapter.Set_Control(line, level)));
            Show("Get_Control", adapter.Get_Control(line));
            Show("Get_SMBus_Alert", adapter.Get_SMBus_Alert());
            adapter.Write_Byte(addr, 0x78, 0x01);
            Show("STATUS_BYTE set", adapter.Get_SMBus_Alert());
            adapter.Write_Byte(addr, 0x78, 0x00);
            Show("STATUS_BYTE clear", adapter.Get_SMBus_Alert());
        }

        static void Settings(string[] args)
        {
            var adapter = Select(Arg(args, 0, "2"));
            var speed = (SMBusAdapter.BusSpeed)Enum.Parse(typeof(SMBusAdapter.BusSpeed), "Speed" + Arg(args, 1, "400") + "KHz");
            bool pec = bool.Parse(Arg(args, 2, "true"));
            SMBusAdapter.SettingUpdated += (s, e) => Console.WriteLine("  event: setting " + e.Msg);
            Show("Set_Pull_Ups", SAA.Status(adapter.Set_Pull_Ups(SMBusAdapter.ResistorValue.Ohm1k, SMBusAdapter.ResistorValue.Ohm668, SMBusAdapter.ResistorValue.Ohm22k)));
            Show("Get_Pull_Ups", adapter.Get_Pull_Ups());
            Show("Set_Bus_Speed", SAA.Status(adapter.Set_Bus_Speed(speed)));
            Show("Set_PEC_Enabled", SAA.Status(adapter.Set_PEC_Enabled(pec)));
            Show("Set_Board_Name", SAA.Status(adapter.Set_Board_Name(Arg(args, 3, "Bench 1"))));
            Show("Set_Clock_TimeOut", SAA.Status(adapter.Set_Clock_TimeOut(int.Parse(Arg(args, 4, "30")))));
            Show("Save_Setting_To_NVM", SAA.Status(adapter.Save_Setting_To_NVM()));
            var settings = adapter.Get_Major_Settings();
            Show("Major settings", "speed " + settings.Speed + ", PEC " + settings.PEC + ", mode " + settings.Mode);
        }

        static void Facade(string[] args)
        {
            int number = int.Parse(Arg(args, 0, "1"));
            byte addr = Hex(args, 1, "58"), cmd = Hex(args, 2, "21");
            string word = Arg(args, 3, "BEEF");
            using (var facade = new TIBusAdapters())
            {
                facade.RequestComplete += e => Console.WriteLine("  event: adapter {0}: {1}", e.Adapter_Number, e.Message);
                facade.Warning += e => Console.WriteLine("  warning: adapter {0}: {1}", e.Adapter_Number, e.Message);
                Show("Discover", facade.Discover());
                Show("Version", facade.Version(number));
                Show("Write_Word", facade.Write_Word(number, addr, cmd, word));
                Show("Read_Word", facade.Read_Word(number, addr, cmd));
                Show("Read_Byte at 0x7F", facade.Read_Byte(number, 0x7F, cmd));
            }
        }

        /// <summary>
        /// Parses the script lines into commands, prints and runs each, then runs a clone.
        /// </summary>
        static void Script(string[] args)
        {
            var lines = args.Length > 0 ? File.ReadAllLines(args[0])
                : new[] { "WriteWord 1 58 31 CAFE", "Pause 50", "ReadWord 1 58 31", "I2CWrite 2 50 00 0102", "I2CRead 2 50 00 0000" };
            SMBusAdapter.Discover();
            var script = new SMBusI2CCommandList();
            foreach (var line in lines.Select(l => l.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)).Where(w => w.Length > 0))
            {
                if (line[0] == "Pause")
                {
                    script.Add(new SMBusI2CCommand(int.Parse(line[1])));
                    continue;
                }
                var id = (SMBusAdapter.SAARequestID)Enum.Parse(typeof(SMBusAdapter.SAARequestID), line[0]);
                var adapter = SMBusAdapter.Adapters[int.Parse(line[1]) - 1];
                var data = line.Length > 4 ? BitUtils.Parse_Hex_Bytes(line[4], false, false) : null;
                script.Add(new SMBusI2CCommand(adapter, BitUtils.Parse_Hex_Byte(line[2]), id, BitUtils.Parse_Hex_Byte(line[3]), data));
            }
            foreach (var command in script)
            {
                var status = command.Execute();
                Console.WriteLine("{0,-50} {1}{2}", command, SAA.Status(status), command.Read_Data != null ? " read " + BitUtils.Format_Hex(command.Read_Data) : "");
            }
            var clone = script[0].Clone();
            Console.WriteLine("clone of the first: {0} -> {1}", clone, SAA.Status(clone.Execute()));
        }

        static void Offline(string[] args)
        {
            byte addr = Hex(args, 0, "58"), cmd = Hex(args, 1, "21");
            var word = BitUtils.Parse_Hex_Bytes(Arg(args, 2, "1234"), false, false);
            var offline = new SMBusOfflineAdapter();
            Show("Offline Write_Word", SAA.Status(offline.Write_Word(addr, cmd, word[0], word[1])));
            Show("Offline Read_Word", offline.Read_Word(addr, cmd));
            Show("Offline Get_Control", offline.Get_Control() == null ? "null" : "result");
            var offline2 = new SMBusOfflineAdapter2();
            offline2.RequestComplete += (s, e) => Console.WriteLine("  event: " + e.Message + ", data " + BitUtils.Format_Hex(e.SMBus_Data));
            Show("Offline2 Write_Word", SAA.Status(offline2.Write_Word(addr, cmd, word[0], word[1])));
            Show("Offline2 Read_Word", offline2.Read_Word(addr, cmd));
            Show("Offline2 Version", offline2.Version);
        }

        static void Unplug(string[] args)
        {
            var adapter = Select(Arg(args, 0, "1"));
            SMBusAdapter.USBDetached += (s, e) => Console.WriteLine("  event: " + e.Msg + " (#" + e.Adapter.Number + ")");
            SMBusAdapter.USBReattached += (s, e) => Console.WriteLine("  event: " + e.Msg + " (#" + e.Adapter.Number + ")");
            var device = adapter.Driver_SAA != null ? SimulatedHidDevice.SAA_Adapter : SimulatedHidDevice.USB2GPIO_Board;
            device.Detach();
            Show("Unplugged: Read_Byte", adapter.Read_Byte(0x58, 0x01));
            device.Attach();
            Show("Plugged in: Read_Byte", adapter.Read_Byte(0x58, 0x01));
        }

        static SAADriver Saa_Driver()
        {
            SMBusAdapter.Discover();
            var adapter = SMBusAdapter.Adapters.FirstOrDefault(a => a.Driver_SAA != null);
            if (adapter == null) throw new Exception("no SAA adapter found");
            Console.WriteLine("Using {0}, firmware {1}", adapter, adapter.Version);
            return adapter.Driver_SAA;
        }

        static void Saa_Info()
        {
            var driver = Saa_Driver();
            Version version;
            Show("Get_Version", SAA.Status(driver.Get_Version(out version)) + " " + version);
            Show("Serial_Number", driver.Serial_Number);
            Show("Firmware_Upgrade_Required", driver.Firmware_Upgrade_Required);
            Show("Upgrade recommended", driver.Firmware_Upgrade_Recommended);
            Show("runTestProgram", SAA.Status(driver.runTestProgram()));
        }

        static void Saa_Firmware(string[] args)
        {
            var driver = Saa_Driver();
            var version = new Version(Arg(args, 0, "1.0.14"));
            int download = -10, verify = -10;
            driver.FirmwareDownloadProgress += (s, e) => { if (e.Percent_Complete >= download + 10) Console.WriteLine("  download {0}%", download = e.Percent_Complete); };
            driver.FirmwareVerifyProgress += (s, e) => { if (e.Percent_Complete >= verify + 10) Console.WriteLine("  verify {0}%", verify = e.Percent_Complete); };
            driver.Download_Firmware(version, true);
            Console.WriteLine("Firmware {0} downloaded and verified", version);
        }

        static void Saa_Eeprom(string[] args)
        {
            var driver = Saa_Driver();
            int address = Convert.ToInt32(Arg(args, 0, "1F00"), 16);
            var data = BitUtils.Parse_Hex_Bytes(Arg(args, 1, "DEADBEEF"), false, false);
            Show("writeEeprom", SAA.Status(driver.writeEeprom(address, data.Length, data)));
            var read = new byte[data.Length];
            Show("readEeprom", SAA.Status(driver.readEeprom(address, data.Length, ref read)) + " " + BitUtils.Format_Hex(read));
        }
    }
}
