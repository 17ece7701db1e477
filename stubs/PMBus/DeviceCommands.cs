// Stands in for the PMBus library's per-device command table (PMBusDevice.Commands): one accessor
// per command 008 uses, taking the page (and phase) it addresses; an accessor gives null when the
// device's part lacks the command.
using System;
using System.Collections.Generic;
using CALTERIX.PMBus.ParameterControl.Base;
using CALTERIX.PMBus.Parts;
using CALTERIX.PMBus.Parts.UCD91XX.Commands;
using CALTERIX.PMBus.Standard.Commands;

namespace CALTERIX.PMBus.Commands
{
    public class DeviceCommands
    {
        /// <summary>Phase number that addresses every phase of a page at once.</summary>
        public const int ALL_PHASES = 255;

        private readonly PMBusDevice device;
        private readonly Dictionary<string, PMBusParameter> made = new Dictionary<string, PMBusParameter>();

        public DeviceCommands(PMBusDevice device) { this.device = device; }

        public bool Has_Command(CommandID id) { return device.Part.Command_Set.Commands.Contains(id); }

        private TCommand Get<TCommand>(CommandID id, int page, int phase, Func<int, int, TCommand> make) where TCommand : PMBusParameter
        {
            if (!Has_Command(id)) return null;
            if (page < 0) page = device.Default_Page_Selection.Page;
            if (page >= device.Num_Outputs) throw new ArgumentOutOfRangeException("page", device + " has " + device.Num_Outputs + " pages; page index " + page + " does not exist");
            string key = id + "/" + page + "/" + phase;
            PMBusParameter command;
            if (!made.TryGetValue(key, out command)) made[key] = command = make(page, phase);
            return (TCommand)command;
        }

        private PMBusCommand<double?> Number(CommandID id, int page = -1, int phase = 0)
        {
            return Get(id, page, phase, (p, f) => new PMBusCommand<double?>(device, id, p, f));
        }

        private PMBusCommand<byte?> Byte(CommandID id, int page = -1)
        {
            return Get(id, page, 0, (p, f) => new PMBusCommand<byte?>(device, id, p, f));
        }

        private PMBusCommand<string> Text(CommandID id) { return Get(id, 0, 0, (p, f) => new PMBusCommand<string>(device, id, p, f)); }

        private PMBusCommand<byte[]> Block(CommandID id) { return Get(id, 0, 0, (p, f) => new PMBusCommand<byte[]>(device, id, p, f)); }

        private PMBusStatusCommand<StatusRegister> Status(CommandID id, int page = 0)
        {
            return Get(id, page, 0, (p, f) => new PMBusStatusCommand<StatusRegister>(device, id, p));
        }

        public PMBusCommand<byte?> OPERATION(int page = -1) { return Byte(CommandID.OPERATION, page); }
        public PMBusCommand<byte?> ON_OFF_CONFIG(int page = -1) { return Byte(CommandID.ON_OFF_CONFIG, page); }
        public PMBusCommand<byte?> IOUT_OC_FAULT_RESPONSE(int page = -1) { return Byte(CommandID.IOUT_OC_FAULT_RESPONSE, page); }
        public PMBusCommand<byte?> IOUT_UC_FAULT_RESPONSE(int page = -1) { return Byte(CommandID.IOUT_UC_FAULT_RESPONSE, page); }
        public PMBusCommand<object> CLEAR_FAULTS() { return Get(CommandID.CLEAR_FAULTS, 0, 0, (p, f) => new PMBusCommand<object>(device, CommandID.CLEAR_FAULTS, p, f)); }

        public PMBusCommand<double?> VOUT_COMMAND(int page = -1) { return Number(CommandID.VOUT_COMMAND, page); }
        public PMBusCommand<double?> VOUT_TRIM(int page = -1) { return Number(CommandID.VOUT_TRIM, page); }
        public PMBusCommand<double?> VOUT_CAL_OFFSET(int page = -1) { return Number(CommandID.VOUT_CAL_OFFSET, page); }
        public PMBusCommand<double?> VOUT_MARGIN_HIGH(int page = -1) { return Number(CommandID.VOUT_MARGIN_HIGH, page); }
        public PMBusCommand<double?> VOUT_MARGIN_LOW(int page = -1) { return Number(CommandID.VOUT_MARGIN_LOW, page); }
        public PMBusCommand<double?> VOUT_SCALE_LOOP(int page = -1) { return Number(CommandID.VOUT_SCALE_LOOP, page); }
        public PMBusCommand<double?> VOUT_SCALE_MONITOR(int page = -1) { return Number(CommandID.VOUT_SCALE_MONITOR, page); }
        public PMBusCommand<double?> VOUT_CAL_MONITOR(int page = -1) { return Number(CommandID.VOUT_CAL_MONITOR, page); }
        public PMBusCommand<double?> VOUT_OV_FAULT_LIMIT(int page = -1) { return Number(CommandID.VOUT_OV_FAULT_LIMIT, page); }
        public PMBusCommand<double?> VOUT_OV_WARN_LIMIT(int page = -1) { return Number(CommandID.VOUT_OV_WARN_LIMIT, page); }
        public PMBusCommand<double?> VOUT_UV_WARN_LIMIT(int page = -1) { return Number(CommandID.VOUT_UV_WARN_LIMIT, page); }
        public PMBusCommand<double?> VOUT_UV_FAULT_LIMIT(int page = -1) { return Number(CommandID.VOUT_UV_FAULT_LIMIT, page); }
        public PMBusCommand<double?> IOUT_OC_FAULT_LIMIT(int page = -1) { return Number(CommandID.IOUT_OC_FAULT_LIMIT, page); }
        public PMBusCommand<double?> TON_RISE(int page = -1) { return Number(CommandID.TON_RISE, page); }
        public PMBusCommand<double?> IOUT_CAL_GAIN(int page, int phase) { return Number(CommandID.IOUT_CAL_GAIN, page, phase); }
        public PMBusCommand<double?> IOUT_CAL_OFFSET(int page, int phase) { return Number(CommandID.IOUT_CAL_OFFSET, page, phase); }
        public PMBusCommand<double?> TEMPERATURE_CAL_OFFSET(int page, int phase) { return Number(CommandID.TEMPERATURE_CAL_OFFSET, page, phase); }
        public PMBusCommand<double?> VIN_SCALE() { return Number(CommandID.VIN_SCALE, 0); }
        public PMBusCommand<double?> FAN_COMMAND_1() { return Number(CommandID.FAN_COMMAND_1, 0); }
        /// <summary>FAN_COMMAND_1 or FAN_COMMAND_2 by fan number (1-based).</summary>
        public PMBusCommand<double?> FAN_COMMAND(int fan_num) { return Number(fan_num == 2 ? CommandID.FAN_COMMAND_2 : CommandID.FAN_COMMAND_1, 0); }

        public PMBusCommand<double?> READ_VIN() { return Number(CommandID.READ_VIN, 0); }
        public PMBusCommand<double?> READ_VOUT(int page = -1) { return Number(CommandID.READ_VOUT, page); }
        public PMBusCommand<double?> READ_IOUT(int page = -1, int phase = ALL_PHASES) { return Number(CommandID.READ_IOUT, page, phase); }
        public PMBusCommand<double?> READ_IOUT_ALL(int page = -1) { return Number(CommandID.READ_IOUT_ALL, page, ALL_PHASES); }
        public PMBusCommand<double?> READ_TEMPERATURE_1() { return Number(CommandID.READ_TEMPERATURE_1, 0); }
        public PMBusCommand<double?> READ_TEMPERATURE_2(int page = -1, int phase = ALL_PHASES) { return Number(CommandID.READ_TEMPERATURE_2, page, phase); }
        public PMBusCommand<double?> READ_FAN_SPEED_1() { return Number(CommandID.READ_FAN_SPEED_1, 0); }
        public PMBusCommand<double?> READ_FAN_SPEED(int fan_num) { return Number(fan_num == 2 ? CommandID.READ_FAN_SPEED_2 : CommandID.READ_FAN_SPEED_1, 0); }

        public PMBusCommand<string> DEVICE_ID() { return Text(CommandID.DEVICE_ID); }
        public PMBusCommand<string> MFR_ID() { return Text(CommandID.MFR_ID); }
        public PMBusCommand<string> MFR_MODEL() { return Text(CommandID.MFR_MODEL); }
        public PMBusCommand<string> MFR_REVISION() { return Text(CommandID.MFR_REVISION); }
        public PMBusCommand<string> MFR_LOCATION() { return Text(CommandID.MFR_LOCATION); }
        public PMBusCommand<string> MFR_DATE() { return Text(CommandID.MFR_DATE); }
        public PMBusCommand<string> MFR_SERIAL() { return Text(CommandID.MFR_SERIAL); }

        public PMBusCommand<byte[]> SECURITY_BIT_MASK() { return Block(CommandID.SECURITY_BIT_MASK); }
        public PMBusCommand<byte[]> PARM_INFO() { return Block(CommandID.PARM_INFO); }
        public PMBusCommand<byte[]> PARM_VALUE() { return Block(CommandID.PARM_VALUE); }

        public PMBusCommand<FansConfig> FAN_CONFIG_1_2() { return Get(CommandID.FAN_CONFIG_1_2, 0, 0, (p, f) => new PMBusCommand<FansConfig>(device, CommandID.FAN_CONFIG_1_2, p, f)); }
        public PMBusCommand<PhaseInfo> PHASE_INFO() { return Get(CommandID.PHASE_INFO, 0, 0, (p, f) => new PMBusCommand<PhaseInfo>(device, CommandID.PHASE_INFO, p, f)); }
        public PMBusCommand<UCD91XXRemoteTemperatureCalibration> REMOTE_TEMP_CAL() { return Get(CommandID.REMOTE_TEMP_CAL, 0, 0, (p, f) => new PMBusCommand<UCD91XXRemoteTemperatureCalibration>(device, CommandID.REMOTE_TEMP_CAL, p, f)); }

        public PMBusStatusCommand<StatusByte> STATUS_BYTE(int page = -1) { return Get(CommandID.STATUS_BYTE, page, 0, (p, f) => new PMBusStatusCommand<StatusByte>(device, CommandID.STATUS_BYTE, p)); }
        public PMBusStatusCommand<StatusIout> STATUS_IOUT(int page = -1) { return Get(CommandID.STATUS_IOUT, page, 0, (p, f) => new PMBusStatusCommand<StatusIout>(device, CommandID.STATUS_IOUT, p)); }
        public PMBusStatusCommand<StatusVout> STATUS_VOUT(int page = -1) { return Get(CommandID.STATUS_VOUT, page, 0, (p, f) => new PMBusStatusCommand<StatusVout>(device, CommandID.STATUS_VOUT, p)); }
        public PMBusStatusCommand<StatusRegister> STATUS_WORD(int page = -1) { return Status(CommandID.STATUS_WORD, page); }
        public PMBusStatusCommand<StatusRegister> STATUS_TEMPERATURE(int page = -1) { return Status(CommandID.STATUS_TEMPERATURE, page); }
        public PMBusStatusCommand<StatusRegister> STATUS_INPUT() { return Status(CommandID.STATUS_INPUT); }
        public PMBusStatusCommand<StatusRegister> STATUS_CML() { return Status(CommandID.STATUS_CML); }
        public PMBusStatusCommand<StatusRegister> STATUS_OTHER() { return Status(CommandID.STATUS_OTHER); }
        public PMBusStatusCommand<StatusRegister> STATUS_MFR_SPECIFIC() { return Status(CommandID.STATUS_MFR_SPECIFIC); }
        public PMBusStatusCommand<StatusRegister> STATUS_FANS_1_2() { return Status(CommandID.STATUS_FANS_1_2); }
        public PMBusStatusCommand<StatusRegister> STATUS_FANS_3_4() { return Status(CommandID.STATUS_FANS_3_4); }
    }
}
