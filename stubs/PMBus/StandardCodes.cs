// Stands in for the PMBus library's command tables (CALTERIX.PMBus.Standard): the command code of
// each command ID, the PMBus 1.2 codes for standard commands and the codes the UCD parts use for
// their manufacturer commands (008's Manufacturing names the ones it can override).
using System.Collections.Generic;

namespace CALTERIX.PMBus.Standard
{
    public static class StandardCodes
    {
        public static readonly Dictionary<CommandID, byte> Codes = new Dictionary<CommandID, byte>
        {
            { CommandID.PAGE, 0x00 }, { CommandID.OPERATION, 0x01 }, { CommandID.ON_OFF_CONFIG, 0x02 }, { CommandID.CLEAR_FAULTS, 0x03 },
            { CommandID.STORE_DEFAULT_ALL, 0x11 }, { CommandID.RESTORE_DEFAULT_ALL, 0x12 },
            { CommandID.VOUT_COMMAND, 0x21 }, { CommandID.VOUT_TRIM, 0x22 }, { CommandID.VOUT_CAL_OFFSET, 0x23 },
            { CommandID.VOUT_MARGIN_HIGH, 0x25 }, { CommandID.VOUT_MARGIN_LOW, 0x26 }, { CommandID.VOUT_SCALE_LOOP, 0x29 },
            { CommandID.VOUT_SCALE_MONITOR, 0x2A }, { CommandID.IOUT_CAL_GAIN, 0x38 }, { CommandID.IOUT_CAL_OFFSET, 0x39 },
            { CommandID.FAN_CONFIG_1_2, 0x3A }, { CommandID.FAN_COMMAND_1, 0x3B }, { CommandID.FAN_COMMAND_2, 0x3C },
            { CommandID.VOUT_OV_FAULT_LIMIT, 0x40 }, { CommandID.VOUT_OV_WARN_LIMIT, 0x42 }, { CommandID.VOUT_UV_WARN_LIMIT, 0x43 },
            { CommandID.VOUT_UV_FAULT_LIMIT, 0x44 }, { CommandID.IOUT_OC_FAULT_LIMIT, 0x46 }, { CommandID.IOUT_OC_FAULT_RESPONSE, 0x47 },
            { CommandID.IOUT_UC_FAULT_RESPONSE, 0x4C }, { CommandID.TON_RISE, 0x61 },
            { CommandID.STATUS_BYTE, 0x78 }, { CommandID.STATUS_WORD, 0x79 }, { CommandID.STATUS_VOUT, 0x7A }, { CommandID.STATUS_IOUT, 0x7B },
            { CommandID.STATUS_INPUT, 0x7C }, { CommandID.STATUS_TEMPERATURE, 0x7D }, { CommandID.STATUS_CML, 0x7E },
            { CommandID.STATUS_OTHER, 0x7F }, { CommandID.STATUS_MFR_SPECIFIC, 0x80 }, { CommandID.STATUS_FANS_1_2, 0x81 },
            { CommandID.STATUS_FANS_3_4, 0x82 }, { CommandID.READ_VIN, 0x88 }, { CommandID.READ_VOUT, 0x8B }, { CommandID.READ_IOUT, 0x8C },
            { CommandID.READ_TEMPERATURE_1, 0x8D }, { CommandID.READ_TEMPERATURE_2, 0x8E }, { CommandID.READ_FAN_SPEED_1, 0x90 },
            { CommandID.READ_FAN_SPEED_2, 0x91 }, { CommandID.MFR_ID, 0x99 }, { CommandID.MFR_MODEL, 0x9A }, { CommandID.MFR_REVISION, 0x9B },
            { CommandID.MFR_LOCATION, 0x9C }, { CommandID.MFR_DATE, 0x9D }, { CommandID.MFR_SERIAL, 0x9E },
            { CommandID.VIN_SCALE, 0xC0 }, { CommandID.VOUT_CAL_MONITOR, 0xC1 }, { CommandID.TEMPERATURE_CAL_OFFSET, 0xC2 },
            { CommandID.REMOTE_TEMP_CAL, 0xC3 }, { CommandID.READ_IOUT_ALL, 0xC4 }, { CommandID.PHASE_INFO, 0xC5 },
            { CommandID.SECURITY_BIT_MASK, 0xC6 },
            { CommandID.CONFIGURE_MODE_SWITCHING, 0xD1 }, { CommandID.LIGHT_LOAD_CONFIGURATION, 0xD2 }, { CommandID.FILTER_7, 0xD3 },
            { CommandID.FILTER_SELECT, 0xD5 }, { CommandID.ENABLE_ROM_MODE, 0xD9 }, { CommandID.PARM_INFO, 0xE2 },
            { CommandID.PARM_VALUE, 0xE3 }, { CommandID.CMDS_DCDC_PAGED, 0xE4 }, { CommandID.CMDS_DCDC_NONPAGED, 0xE5 },
            { CommandID.CMDS_PFC, 0xE6 }, { CommandID.SETUP_ID, 0xE7 }, { CommandID.DEADBAND_CONFIG, 0xEA },
            { CommandID.CONSTANT_POWER_CONSTANT_CURRENT, 0xF4 }, { CommandID.CURRENT_SHARE, 0xF7 }, { CommandID.ENABLE_ROM_MODE_2, 0xF9 },
            { CommandID.SR_ON, 0xFC }, { CommandID.DEVICE_ID, 0xFD },
        };

        /// <summary>The code a device uses for a command: an override set through PMBusAPI wins over the table.</summary>
        public static byte Code_Of(CommandID id)
        {
            byte code;
            return PMBusAPI.Override_Command_Dictionary.TryGetValue(id, out code) ? code : Codes[id];
        }
    }
}
