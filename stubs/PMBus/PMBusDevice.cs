// Stands in for the PMBus library's device (CALTERIX.PMBus.PMBusDevice) and the devices on the bus:
// a simulated PMBus power controller. It keeps each command's value per page and phase (RAM) and a
// stored copy (data flash) that STORE_DEFAULT_ALL writes and a reset restores; telemetry and status
// come from SimulatedHardware; it has pages and phases, part identity, firmware, security, a
// program/ROM mode, and the discovery of the devices on the simulated bus.
using System;
using System.Collections.Generic;
using System.Linq;
using CALTERIX.PMBus.CommandSets;
using CALTERIX.PMBus.Commands;
using CALTERIX.PMBus.Commands.DataTypes;
using CALTERIX.PMBus.ImportExport;
using CALTERIX.PMBus.Parts;
using CALTERIX.PMBus.Parts.UCD3000;
using CALTERIX.PMBus.Parts.UCD91XX.Commands;
using CALTERIX.PMBus.Standard;
using CALTERIX.PMBus.Standard.Commands;
using CALTERIX.SAA;

namespace CALTERIX.PMBus
{
    public class PageInfo
    {
        public int Index;
        public int Number { get { return Index + 1; } }
        public int Num_Phases;
        public bool Is_Configured { get { return Num_Phases > 0; } }
    }

    /// <summary>The page that commands without a page argument address.</summary>
    public class DefaultPageSelect
    {
        public readonly int Page;
        private DefaultPageSelect(int page) { Page = page; }
        public static DefaultPageSelect Specific_Page(int page_index) { return new DefaultPageSelect(page_index); }
        public override string ToString() { return "page " + (Page + 1); }
    }

    public class FirmwareInfo
    {
        public Version Version;
        public override string ToString() { return Version.ToString(); }
    }

    /// <summary>Device security: while enabled, commands whose bit is set in SECURITY_BIT_MASK refuse writes.</summary>
    public class DeviceSecurity
    {
        public const int PASSWORD_LENGTH = 6;
        public SecurityState State { get; internal set; }
        internal string Password;

        public bool Setup(string password)
        {
            if (password == null || password.Length != PASSWORD_LENGTH) return false;
            Password = password;
            State = SecurityState.Enabled;
            return true;
        }

        /// <summary>Unlocks until the next reset.</summary>
        public bool Login(string password)
        {
            if (State == SecurityState.Disabled || password != Password) return false;
            State = SecurityState.Unlocked;
            return true;
        }

        public bool Deactivate(string password)
        {
            if (State != SecurityState.Disabled && password != Password) return false;
            Password = null;
            State = SecurityState.Disabled;
            return true;
        }

        public bool Change_Passwd(string current_password, string new_password)
        {
            if (current_password != Password || new_password == null || new_password.Length != PASSWORD_LENGTH) return false;
            Password = new_password;
            return true;
        }
    }

    /// <summary>The devices the simulated SMBus holds, by address.</summary>
    public static class SimulatedBus
    {
        public static readonly List<PMBusDevice> Devices = new List<PMBusDevice>();

        /// <summary>The devices answer at their addresses on the SAA adapter's bus, and see its CONTROL line (line 1).</summary>
        static SimulatedBus()
        {
            var adapter = Hid.Simulation.SimulatedHidDevice.SAA_Adapter;
            adapter.Bus_Device = address => Devices.FirstOrDefault(d => d.Address == address);
            adapter.Control_Lines_Set += lines => Devices.ForEach(d => d.Control_Line = (lines & 1) != 0);
        }

        public static PMBusDevice Attach(PartID part, byte address)
        {
            Devices.RemoveAll(d => d.Address == address);
            var device = part == PartID.UCD3138 ? new UCD3000PMBusDevice(part, address) : new PMBusDevice(part, address);
            Devices.Add(device);
            return device;
        }
    }

    public partial class PMBusDevice
    {
        public const byte ROM_ADDRESS = 11;

        public enum RecreateChecksumMode { StoreAllAndTrimIfRequired }

        public class RecreateChecksumResult
        {
            public bool Checksum_Was_Written;
        }

        public class DiscoverOptions
        {
            public byte[] Addresses_To_Scan;
            public byte[] Addresses_To_Skip;
            public bool Send_Devices_To_Program_Mode = true;
        }

        public static readonly List<PMBusDevice> Devices = new List<PMBusDevice>();
        /// <summary>Whether an adapter error (a NACK, a bad status) throws: the adapter's own switch.</summary>
        public static bool Exceptions_On_SAA_Error
        {
            get { return SMBusAdapter.Exceptions_On_Error; }
            set { SMBusAdapter.Exceptions_On_Error = value; }
        }

        public readonly byte Address;
        public readonly Part Part;
        public readonly DeviceCommands Commands;
        public readonly List<PageInfo> Pages;
        public readonly FirmwareInfo Firmware;
        public readonly DeviceSecurity Security;
        public readonly SimulatedHardware Simulation;
        public DeviceMode Mode = DeviceMode.Program;
        public DefaultPageSelect Default_Page_Selection = DefaultPageSelect.Specific_Page(0);
        public ValidateWrites Validate_Writes_With_Readback = ValidateWrites.Always;
        /// <summary>The CONTROL line the device sees (asserted high).</summary>
        public bool Control_Line = true;
        public ulong Program_Flash_Checksum = 0x5A5A1234;
        public bool Program_Flash_Checksum_Valid = true;
        /// <summary>Which of the 64 data-flash pages hold downloaded data.</summary>
        public readonly bool[] Data_Flash_Pages = Enumerable.Repeat(true, 64).ToArray();
        public readonly List<string> Logged_Faults = new List<string>();
        public int Store_Count;
        public bool Config_Imported;

        private Dictionary<string, object> ram = new Dictionary<string, object>();
        private Dictionary<string, object> flash = new Dictionary<string, object>();
        private readonly Dictionary<string, int> latched = new Dictionary<string, int>();
        private readonly int[] enabled_phases;
        private readonly bool[] vid_mode, vid_saved;
        private byte?[] discrete_saved;

        public PMBusDevice(PartID part_id, byte address)
        {
            Part = Part.Catalogue[part_id];
            Address = address;
            Commands = new DeviceCommands(this);
            Pages = Part.Phases_Per_Page.Select((n, i) => new PageInfo { Index = i, Num_Phases = n }).ToList();
            enabled_phases = Part.Phases_Per_Page.Select(n => (1 << n) - 1).ToArray();
            vid_mode = new bool[Pages.Count];
            vid_saved = new bool[Pages.Count];
            Firmware = new FirmwareInfo { Version = Part.Firmware_Version };
            Security = Part.Has_Security ? new DeviceSecurity() : null;
            Simulation = new SimulatedHardware(this);
        }

        public PartID Part_ID { get { return Part.ID; } }
        public string Part_Name { get { return Part.ID.ToString(); } }
        public int Num_Outputs { get { return Pages.Count; } }
        public SMBusAdapter Adapter { get { return SMBusAdapter.Adapter; } }

        private static string Key(CommandID id, int page, int phase)
        {
            return id + "/" + (CommandSet.Is_Paged(id) ? page : 0) + "/" + (CommandSet.Is_Phased(id) ? phase : 0);
        }

        private static object Copy(object value)
        {
            if (value is ICloneable && !(value is string)) return ((ICloneable)value).Clone();
            return value;
        }

        internal double Number(CommandID id, int page, int phase = 0)
        {
            return (double)Read_Value(id, page, phase, false);
        }

        internal object Read_Value(CommandID id, int page, int phase, bool immediate)
        {
            if (Mode == DeviceMode.ROM) throw new InvalidOperationException(this + " is in ROM mode and does not answer " + id);
            if (id == CommandID.DEVICE_ID) return Part_Name + "|" + Firmware.Version + "|" + Address;
            if (id == CommandID.PHASE_INFO) return new PhaseInfo(Part.Phases_Per_Page);
            string key = Key(id, page, phase);
            object value;
            if (CommandSet.Is_Telemetry(id))
            {
                if (immediate || !ram.TryGetValue(key, out value)) ram[key] = value = Measure(id, page, phase);
                return value;
            }
            if (!ram.TryGetValue(key, out value)) ram[key] = value = Default_Value(id, page);
            return Copy(value);
        }

        internal bool Write_Value(CommandID id, int page, int phase, object value, bool force)
        {
            if (Mode == DeviceMode.ROM) throw new InvalidOperationException(this + " is in ROM mode and does not answer " + id);
            if (CommandSet.Is_Telemetry(id) || id == CommandID.DEVICE_ID || id == CommandID.PHASE_INFO)
                throw new InvalidOperationException(id + " is read-only");
            if (Security != null && Security.State == SecurityState.Enabled && Is_Write_Protected(id))
            {
                Latch(CommandID.STATUS_CML, 0, 1 << 6);
                return false;
            }
            object current = Read_Value(id, page, phase, false);
            if (!force && Same(current, value)) return true;
            ram[Key(id, page, phase)] = Copy(value);
            if (Validate_Writes_With_Readback == ValidateWrites.Always && !Same(Read_Value(id, page, phase, false), value))
                throw new InvalidOperationException("Read-back of " + id + " differs from the value written");
            return true;
        }

        private static bool Same(object a, object b)
        {
            if (a is byte[] && b is byte[]) return ((byte[])a).SequenceEqual((byte[])b);
            if (a is IEncodedValue && b is IEncodedValue) return ((IEncodedValue)a).Encode().SequenceEqual(((IEncodedValue)b).Encode());
            return Equals(a, b);
        }

        private bool Is_Write_Protected(CommandID id)
        {
            byte[] mask = (byte[])Read_Value(CommandID.SECURITY_BIT_MASK, 0, 0, false);
            int code = StandardCodes.Code_Of(id);
            return (mask[code / 8] & (1 << (code % 8))) != 0;
        }

        /// <summary>Factory configuration of a fresh part.</summary>
        private object Default_Value(CommandID id, int page)
        {
            double vout = new[] { 1.0, 1.2, 1.8, 3.3 }[page % 4];
            double phases = Math.Max(1, Part.Phases_Per_Page[page]);
            switch (id)
            {
                case CommandID.PAGE: return (byte?)0;
                case CommandID.OPERATION: return (byte?)0x80;
                case CommandID.ON_OFF_CONFIG: return (byte?)0x1A;
                case CommandID.IOUT_OC_FAULT_RESPONSE: case CommandID.IOUT_UC_FAULT_RESPONSE: return (byte?)0xC0;
                case CommandID.VOUT_COMMAND: return vout;
                case CommandID.VOUT_MARGIN_HIGH: return vout * 1.05;
                case CommandID.VOUT_MARGIN_LOW: return vout * 0.95;
                case CommandID.VOUT_OV_FAULT_LIMIT: return vout * 1.15;
                case CommandID.VOUT_OV_WARN_LIMIT: return vout * 1.10;
                case CommandID.VOUT_UV_WARN_LIMIT: return vout * 0.90;
                case CommandID.VOUT_UV_FAULT_LIMIT: return vout * 0.85;
                case CommandID.VOUT_SCALE_LOOP: case CommandID.VOUT_SCALE_MONITOR: return vout <= 1.6 ? 1.0 : 0.5;
                case CommandID.IOUT_OC_FAULT_LIMIT: return 20.0 * phases;
                case CommandID.IOUT_CAL_GAIN: return 2.0;
                case CommandID.VIN_SCALE: return 0.1;
                case CommandID.TON_RISE: return 10.0;
                case CommandID.FAN_COMMAND_1: case CommandID.FAN_COMMAND_2: return 100.0;
                case CommandID.MFR_ID: return "CALTERIX";
                case CommandID.MFR_MODEL: return Part_Name;
                case CommandID.MFR_REVISION: return "A";
                case CommandID.MFR_LOCATION: case CommandID.MFR_DATE: case CommandID.MFR_SERIAL: return "";
                case CommandID.SECURITY_BIT_MASK: return new byte[32];
                case CommandID.FAN_CONFIG_1_2: var fans = new FansConfig(); fans[0].Installed = true; fans[1].Installed = Commands.Has_Command(CommandID.FAN_COMMAND_2); return fans;
                case CommandID.REMOTE_TEMP_CAL: return new UCD91XXRemoteTemperatureCalibration();
            }
            return CommandSet.Data_Type(id) == CommandDataType.Block ? (object)new byte[4] : 0.0;
        }

        /// <summary>Reads a measured value or a status register now.</summary>
        private object Measure(CommandID id, int page, int phase)
        {
            switch (id)
            {
                case CommandID.READ_VOUT: return Simulation.Reported_Vout(page);
                case CommandID.READ_IOUT: case CommandID.READ_IOUT_ALL: return Simulation.Reported_Iout(page, phase);
                case CommandID.READ_TEMPERATURE_1: return Simulation.Reported_Temperature_1();
                case CommandID.READ_TEMPERATURE_2: return Simulation.Reported_Temperature_2(page, phase);
                case CommandID.READ_VIN: return Simulation.Reported_Vin();
                case CommandID.READ_FAN_SPEED_1: return Simulation.Fan_Speed_RPM(0);
                case CommandID.READ_FAN_SPEED_2: return Simulation.Fan_Speed_RPM(1);
            }
            int bits = Status_Bits(id, page);
            if (id == CommandID.STATUS_BYTE) return new StatusByte(bits);
            if (id == CommandID.STATUS_IOUT) return new StatusIout(bits);
            if (id == CommandID.STATUS_VOUT) return new StatusVout(bits);
            return new StatusRegister(bits);
        }

        private void Latch(CommandID status, int page, int bits)
        {
            if (bits == 0) return;
            string key = status + "/" + page;
            int old;
            latched.TryGetValue(key, out old);
            if ((old | bits) != old) Logged_Faults.Add(status + " page " + (page + 1) + ": 0x" + (old | bits).ToString("X2"));
            latched[key] = old | bits;
        }

        private int Latched(CommandID status, int page)
        {
            int bits;
            return latched.TryGetValue(status + "/" + page, out bits) ? bits : 0;
        }

        /// <summary>Checks the conditions now, latches any fault, and gives the register with what is latched.</summary>
        private int Status_Bits(CommandID id, int page)
        {
            switch (id)
            {
                case CommandID.STATUS_VOUT:
                    if (Is_Configured_To_Regulate(page))
                    {
                        double v = Simulation.Vout(page);
                        Latch(id, page, (v >= Number(CommandID.VOUT_OV_FAULT_LIMIT, page) ? 0x80 : 0) | (v >= Number(CommandID.VOUT_OV_WARN_LIMIT, page) ? 0x40 : 0)
                                      | (v <= Number(CommandID.VOUT_UV_WARN_LIMIT, page) ? 0x20 : 0) | (v <= Number(CommandID.VOUT_UV_FAULT_LIMIT, page) ? 0x10 : 0));
                    }
                    break;
                case CommandID.STATUS_IOUT:
                    Latch(id, page, Simulation.Load_Current(page) >= Number(CommandID.IOUT_OC_FAULT_LIMIT, page) ? 0x80 : 0);
                    break;
                case CommandID.STATUS_BYTE:
                case CommandID.STATUS_WORD:
                    int vout = Status_Bits(CommandID.STATUS_VOUT, page), iout = Status_Bits(CommandID.STATUS_IOUT, page), cml = Status_Bits(CommandID.STATUS_CML, 0);
                    int b = (Is_Configured_To_Regulate(page) ? 0 : 0x40) | ((vout & 0x80) != 0 ? 0x20 : 0) | ((iout & 0x80) != 0 ? 0x10 : 0) | (cml != 0 ? 0x02 : 0);
                    return id == CommandID.STATUS_BYTE ? b : b | (vout != 0 ? 0x8000 : 0) | (iout != 0 ? 0x4000 : 0);
                case CommandID.STATUS_CML: case CommandID.STATUS_INPUT: case CommandID.STATUS_OTHER: case CommandID.STATUS_MFR_SPECIFIC:
                case CommandID.STATUS_FANS_1_2: case CommandID.STATUS_FANS_3_4:
                    page = 0;
                    break;
            }
            return Latched(id, page);
        }

        internal void Send(CommandID id)
        {
            if (id == CommandID.CLEAR_FAULTS) latched.Clear();
            else if (id == CommandID.STORE_DEFAULT_ALL) Store_Default(null, null);
            else if (id == CommandID.RESTORE_DEFAULT_ALL) ram = new Dictionary<string, object>(flash);
        }

        public bool Is_Configured_To_Regulate(int page)
        {
            byte on_off = (byte)Read_Value(CommandID.ON_OFF_CONFIG, page, 0, false);
            byte operation = (byte)Read_Value(CommandID.OPERATION, page, 0, false);
            if ((on_off & 0x10) == 0) return true;
            bool by_operation = (on_off & 0x08) == 0 || (operation & 0x80) != 0;
            bool by_control = (on_off & 0x04) == 0 || Control_Line == ((on_off & 0x02) != 0);
            return by_operation && by_control;
        }

        public int Num_Rails_Configured_To_Regulate { get { return Pages.Count(p => Is_Configured_To_Regulate(p.Index)); } }

        public void Start_Conversion() { foreach (var p in Pages) Start_Conversion(p.Index); }
        public void Start_Conversion(int page) { Commands.OPERATION(page).Write_Force(0x80); }
        public void Stop_Conversion(int page) { Commands.OPERATION(page).Write_Force(0x00); }

        public void Set_Operation_Via_Page_FF(byte operation) { foreach (var p in Pages) Commands.OPERATION(p.Index).Write_Force(operation); }
        public void Set_Vout_Command_Via_Page_FF(double vout) { foreach (var p in Pages) Commands.VOUT_COMMAND(p.Index).Write_Force(vout); }

        /// <summary>Makes every rail follow OPERATION alone (no CONTROL line, no sequencing); the undo puts ON_OFF_CONFIG back.</summary>
        public void Configure_Discrete_Operation_Mode()
        {
            discrete_saved = Pages.Select(p => Commands.ON_OFF_CONFIG(p.Index).Latest).ToArray();
            foreach (var p in Pages) Commands.ON_OFF_CONFIG(p.Index).Write_Force(0x1A);
        }

        public void Undo_Configure_Discrete_Operation_Mode()
        {
            if (discrete_saved == null) throw new InvalidOperationException("Configure_Discrete_Operation_Mode was not run on " + this);
            foreach (var p in Pages) Commands.ON_OFF_CONFIG(p.Index).Write_Force(discrete_saved[p.Index]);
            discrete_saved = null;
        }

        public void Enable_Single_Phase(byte phase) { Enable_Single_Phase(Default_Page_Selection.Page, phase); }
        public void Enable_Single_Phase(int page, int phase) { enabled_phases[page] = 1 << phase; }
        public void Enable_All_Phases(int page) { enabled_phases[page] = (1 << Pages[page].Num_Phases) - 1; }
        internal bool Is_Phase_Enabled(int page, int phase) { return (enabled_phases[page] & (1 << phase)) != 0; }
        internal int Num_Enabled_Phases(int page) { return Enumerable.Range(0, Pages[page].Num_Phases).Count(f => Is_Phase_Enabled(page, f)); }

        public bool Is_VID_Mode(int page) { return vid_mode[page]; }
        public void Disable_VID_Mode(int page) { vid_saved[page] = vid_mode[page]; vid_mode[page] = false; }
        public void Restore_VID_Mode(int page) { vid_mode[page] = vid_saved[page]; }

        public string Status_Register_Summary(bool include_all)
        {
            var parts = new List<string>();
            foreach (var p in Pages)
                foreach (var id in new[] { CommandID.STATUS_WORD, CommandID.STATUS_VOUT, CommandID.STATUS_IOUT, CommandID.STATUS_TEMPERATURE })
                {
                    int bits = Status_Bits(id, p.Index);
                    if (bits != 0 || include_all) parts.Add(id + "[page " + p.Number + "]=0x" + bits.ToString("X2"));
                }
            foreach (var id in new[] { CommandID.STATUS_INPUT, CommandID.STATUS_CML, CommandID.STATUS_OTHER, CommandID.STATUS_MFR_SPECIFIC })
            {
                int bits = Status_Bits(id, 0);
                if (bits != 0 || include_all) parts.Add(id + "=0x" + bits.ToString("X2"));
            }
            return "Status of " + this + ": " + (parts.Count == 0 ? "no status bits set" : string.Join(", ", parts));
        }

        public void Refresh_Status_Registers(bool include_all)
        {
            foreach (var id in ram.Keys.Where(k => k.StartsWith("STATUS_")).ToList()) ram.Remove(id);
            foreach (var p in Pages) { Status_Bits(CommandID.STATUS_VOUT, p.Index); Status_Bits(CommandID.STATUS_IOUT, p.Index); }
        }

        /// <summary>STORE_DEFAULT_ALL: the configuration in RAM becomes the stored one.</summary>
        public void Store_Default(object options, object progress)
        {
            flash = ram.Where(kv => !CommandSet.Is_Telemetry((CommandID)Enum.Parse(typeof(CommandID), kv.Key.Split('/')[0])))
                       .ToDictionary(kv => kv.Key, kv => Copy(kv.Value));
            Store_Count++;
        }

        /// <summary>A reset: RAM takes the stored configuration; faults, phases, VID and security login start afresh.</summary>
        public void Reset_And_Wait(bool wait)
        {
            ram = flash.ToDictionary(kv => kv.Key, kv => Copy(kv.Value));
            latched.Clear();
            for (int i = 0; i < Pages.Count; i++) Enable_All_Phases(i);
            if (Security != null && Security.State == SecurityState.Unlocked) Security.State = SecurityState.Enabled;
        }

        /// <summary>Erases the data flash: the stored configuration and the data pages go.</summary>
        public void Erase_Data_Flash(bool write_pflash_checksum, bool write_aa_pattern, bool reset_after, bool keep_trims)
        {
            flash.Clear();
            for (int i = 0; i < Data_Flash_Pages.Length; i++) Data_Flash_Pages[i] = false;
            Program_Flash_Checksum_Valid = write_pflash_checksum;
            if (reset_after) Reset_And_Wait(true);
        }

        public void Clear_Data_Flash_Logs()
        {
            Logged_Faults.Clear();
            latched.Clear();
        }

        /// <summary>Forgets the values read so far, so the next reads go to the device.</summary>
        public void Clear_Parameters()
        {
            foreach (var key in ram.Keys.Where(k => CommandSet.Is_Telemetry((CommandID)Enum.Parse(typeof(CommandID), k.Split('/')[0]))).ToList()) ram.Remove(key);
        }

        public ProjectDataParameterImport.ValidateResult Validate(ProjectData.DeviceData data) { return ProjectDataParameterImport.Validate(data, this); }

        public ProjectDataParameterImport.WriteStats Write(ProjectDataParameterImport.WriteOptions options) { return ProjectDataParameterImport.Write(options); }

        /// <summary>Told before a configuration import, so the device keeps the imported values without a reset.</summary>
        public void OnConfigImported(object sender, bool stored, object project = null) { Config_Imported = true; }

        public RecreateChecksumResult Recreate_Program_Flash_Checksum(RecreateChecksumMode mode, ProgramFlashBlockSelection block)
        {
            var result = new RecreateChecksumResult { Checksum_Was_Written = !Program_Flash_Checksum_Valid };
            if (result.Checksum_Was_Written)
            {
                Store_Default(null, null);
                Program_Flash_Checksum_Valid = true;
            }
            return result;
        }

        /// <summary>After a download the device restarts from its stored configuration.</summary>
        public void Execute_Post_Firmware_Download_Tasks() { Reset_And_Wait(true); }

        public string ToString(DeviceFormat format)
        {
            return format == DeviceFormat.Medium ? Part_Name + " @ address " + Address + " (firmware " + Firmware + ", " + Mode + " mode)" : ToString();
        }

        public override string ToString() { return Part_Name + " @ " + Address; }

        /// <summary>Finds the devices on the bus; those in ROM mode are found only when sent to program mode.</summary>
        public static int Discover(DiscoverOptions options)
        {
            Devices.Clear();
            foreach (var device in SimulatedBus.Devices.OrderBy(d => d.Address))
            {
                if (options.Addresses_To_Scan != null && !options.Addresses_To_Scan.Contains(device.Address)) continue;
                if (options.Addresses_To_Skip != null && options.Addresses_To_Skip.Contains(device.Address)) continue;
                if (device.Mode == DeviceMode.ROM)
                {
                    if (!options.Send_Devices_To_Program_Mode) continue;
                    device.Mode = DeviceMode.Program;
                }
                Devices.Add(device);
            }
            return Devices.Count;
        }

        public static void Send_All_To_Program_Mode()
        {
            foreach (var device in SimulatedBus.Devices) device.Mode = DeviceMode.Program;
        }

        /// <summary>Rebuilds the discovery device so the command codes in PMBusAPI.Override_Command_Dictionary take effect.</summary>
        public static void Recreate_Discovery_Device()
        {
            Discover(new DiscoverOptions { Send_Devices_To_Program_Mode = false });
        }
    }
}
