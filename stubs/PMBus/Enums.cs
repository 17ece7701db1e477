// Stands in for the PMBus device library's identifiers (CALTERIX.PMBus): part and command IDs and
// the option enums of the device, firmware and ROM calls that 008 names.
namespace CALTERIX.PMBus
{
    public enum PartID { None, UCD9240, UCD9220, UCD9248, UCD9111, UCD9090, UCD3138, TPS40400 }

    public enum CommandID
    {
        PAGE, OPERATION, ON_OFF_CONFIG, CLEAR_FAULTS, STORE_DEFAULT_ALL, RESTORE_DEFAULT_ALL,
        VOUT_COMMAND, VOUT_TRIM, VOUT_CAL_OFFSET, VOUT_MARGIN_HIGH, VOUT_MARGIN_LOW, VOUT_SCALE_LOOP, VOUT_SCALE_MONITOR,
        VIN_SCALE, FAN_CONFIG_1_2, FAN_COMMAND_1, FAN_COMMAND_2,
        VOUT_OV_FAULT_LIMIT, VOUT_OV_WARN_LIMIT, VOUT_UV_WARN_LIMIT, VOUT_UV_FAULT_LIMIT,
        IOUT_OC_FAULT_LIMIT, IOUT_OC_FAULT_RESPONSE, IOUT_UC_FAULT_RESPONSE, TON_RISE,
        STATUS_BYTE, STATUS_WORD, STATUS_VOUT, STATUS_IOUT, STATUS_INPUT, STATUS_TEMPERATURE, STATUS_CML, STATUS_OTHER,
        STATUS_MFR_SPECIFIC, STATUS_FANS_1_2, STATUS_FANS_3_4,
        READ_VIN, READ_VOUT, READ_IOUT, READ_TEMPERATURE_1, READ_TEMPERATURE_2, READ_FAN_SPEED_1, READ_FAN_SPEED_2,
        MFR_ID, MFR_MODEL, MFR_REVISION, MFR_LOCATION, MFR_DATE, MFR_SERIAL,
        IOUT_CAL_GAIN, IOUT_CAL_OFFSET, VOUT_CAL_MONITOR, TEMPERATURE_CAL_OFFSET, REMOTE_TEMP_CAL, READ_IOUT_ALL, PHASE_INFO,
        SECURITY_BIT_MASK, DEVICE_ID, ENABLE_ROM_MODE, ENABLE_ROM_MODE_2, PARM_INFO, PARM_VALUE,
        CMDS_DCDC_PAGED, CMDS_DCDC_NONPAGED, CMDS_PFC, SETUP_ID, CONFIGURE_MODE_SWITCHING, LIGHT_LOAD_CONFIGURATION,
        FILTER_7, FILTER_SELECT, DEADBAND_CONFIG, CONSTANT_POWER_CONSTANT_CURRENT, CURRENT_SHARE, SR_ON
    }

    public enum ValidateWrites { Always, Never }

    public enum ProgramFlashBlockSelection { ACTIVE, FirmwareDefault }

    public enum ProgramFlashChecksumCalculation { ONLY_APPLICATION_FLASH, ChecksumUpdatedAfterMassErase }

    public enum ProgramChecksumMode { ONE_BUNDLE, Auto, Keep_Default }

    public enum ProgramFlashMode { All_blocks_With_Code_Programming }

    public enum SecurityState { Disabled, Enabled, Unlocked }

    public enum CustomerFeatureMode { None, Custom }

    public enum DeviceFormat { Short, Medium }

    /// <summary>Which mode a device answers in: its firmware (program) or its ROM boot loader at address 11.</summary>
    public enum DeviceMode { Program, ROM }
}
