// Stands in for the PMBus library's part catalogue (CALTERIX.PMBus.Part, .IC, CALTERIX.PMBus.Parts*):
// the simulated parts with their pages, phases, command set, firmware and ROM abilities.
using System;
using System.Collections.Generic;
using CALTERIX.PMBus.CommandSets;
using CALTERIX.PMBus.CommandSets.TI.PowerConverters.STP40XXX;
using CALTERIX.PMBus.CommandSets.TI.PowerConverters.UCD91XX;
using CALTERIX.PMBus.Parts.UCD3000;
using CALTERIX.PMBus.Parts.UCD9XXX;

namespace CALTERIX.PMBus
{
    /// <summary>The chip behind a part: what its ROM boot loader can do.</summary>
    public class IC
    {
        public PartID ID;
        public bool Has_Firmware_Download;
        public bool Supports_Boot_Flash;
        public bool Is_Multi_Program_Flash;
    }

    public class Part
    {
        public PartID ID;
        public IC IC;
        public int[] Phases_Per_Page;
        public CommandSet Command_Set;
        public Version Firmware_Version;
        public bool Has_Security;

        public bool Is_UCD92XX { get { return ID.ToString().StartsWith("UCD92"); } }
        public bool Is_UCD90XX { get { return ID.ToString().StartsWith("UCD90"); } }
        public bool Is_UCD91XX { get { return ID.ToString().StartsWith("UCD91"); } }

        private static Part Make(PartID id, int[] phases, CommandSet set, string firmware, bool download, bool boot = false, bool multi = false, bool security = false)
        {
            return new Part
            {
                ID = id, Phases_Per_Page = phases, Command_Set = set, Firmware_Version = new Version(firmware), Has_Security = security,
                IC = new IC { ID = id, Has_Firmware_Download = download, Supports_Boot_Flash = boot, Is_Multi_Program_Flash = multi }
            };
        }

        public static readonly Dictionary<PartID, Part> Catalogue = new Dictionary<PartID, Part>
        {
            { PartID.UCD9240, Make(PartID.UCD9240, new[] { 2, 2, 1, 1 }, UCD9XXXParts.UCD92XX, "5.8.0", true) },
            { PartID.UCD9248, Make(PartID.UCD9248, new[] { 1, 1, 1, 1 }, UCD9XXXParts.UCD92XX, "5.8.0", true) },
            { PartID.UCD9220, Make(PartID.UCD9220, new[] { 2, 2 }, UCD9XXXParts.UCD92XX, "5.8.0", true) },
            { PartID.UCD9090, Make(PartID.UCD9090, new[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1 }, UCD9XXXParts.UCD90XX, "2.3.4", true) },
            { PartID.UCD9111, Make(PartID.UCD9111, new[] { 1 }, UCD91XXCommandSet.Set, "1.2.0", true) },
            { PartID.UCD3138, Make(PartID.UCD3138, new[] { 1, 1 }, UCD3000Parts.UCD3XXX, "1.0.0.0", true, true, true, true) },
            { PartID.TPS40400, Make(PartID.TPS40400, new[] { 1 }, TPS40XXXCommandSet.Set, "1.0.0", false) },
        };

        /// <summary>A part ID that names one real chip rather than None.</summary>
        public static bool Is_Actual_Part(PartID id)
        {
            return id != PartID.None && Catalogue.ContainsKey(id);
        }

        public override string ToString() { return ID.ToString(); }
    }
}

namespace CALTERIX.PMBus.Parts.UCD9XXX
{
    public static class UCD9XXXParts
    {
        public static readonly CommandSet UCD92XX = new CommandSet(CommandSet.Standard, CommandID.VOUT_CAL_OFFSET, CommandID.VOUT_SCALE_LOOP,
            CommandID.VOUT_SCALE_MONITOR, CommandID.VOUT_CAL_MONITOR, CommandID.IOUT_CAL_GAIN, CommandID.IOUT_CAL_OFFSET,
            CommandID.TEMPERATURE_CAL_OFFSET, CommandID.READ_TEMPERATURE_2, CommandID.PHASE_INFO, CommandID.FAN_CONFIG_1_2,
            CommandID.FAN_COMMAND_1, CommandID.READ_FAN_SPEED_1, CommandID.FAN_COMMAND_2, CommandID.READ_FAN_SPEED_2,
            CommandID.STATUS_FANS_1_2, CommandID.STATUS_FANS_3_4, CommandID.VIN_SCALE, CommandID.ENABLE_ROM_MODE);

        public static readonly CommandSet UCD90XX = new CommandSet(CommandSet.Standard, CommandID.READ_TEMPERATURE_2,
            CommandID.FAN_CONFIG_1_2, CommandID.FAN_COMMAND_1, CommandID.READ_FAN_SPEED_1, CommandID.ENABLE_ROM_MODE);
    }
}

namespace CALTERIX.PMBus.Parts.UCD3000
{
    public static class UCD3000Parts
    {
        public static readonly CommandSet UCD3XXX = new CommandSet(CommandSet.Standard, CommandID.VOUT_CAL_OFFSET, CommandID.VOUT_SCALE_LOOP,
            CommandID.IOUT_CAL_GAIN, CommandID.IOUT_CAL_OFFSET, CommandID.READ_TEMPERATURE_2, CommandID.TEMPERATURE_CAL_OFFSET,
            CommandID.SECURITY_BIT_MASK, CommandID.PARM_INFO, CommandID.PARM_VALUE, CommandID.ENABLE_ROM_MODE, CommandID.ENABLE_ROM_MODE_2,
            CommandID.CMDS_DCDC_PAGED, CommandID.CMDS_DCDC_NONPAGED, CommandID.SETUP_ID, CommandID.DEADBAND_CONFIG,
            CommandID.FILTER_SELECT, CommandID.SR_ON);
    }

    /// <summary>A UCD3000-family device: it can report the checksum of its program flash.</summary>
    public class UCD3000PMBusDevice : PMBusDevice
    {
        public UCD3000PMBusDevice(PartID part_id, byte address) : base(part_id, address) { }

        public ulong Read_Program_Flash_Checksum(ProgramFlashBlockSelection block)
        {
            return Program_Flash_Checksum;
        }
    }
}
