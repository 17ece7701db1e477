// Stands in for the PMBus library's command sets (CALTERIX.PMBus.CommandSets*, CALTERIX.PMBus.Commands.DataTypes):
// which commands a part family answers, how each command is addressed (per page, per phase) and
// what kind of value it carries.
using System.Collections.Generic;
using CALTERIX.PMBus.Commands.DataTypes;

namespace CALTERIX.PMBus.Commands.DataTypes
{
    public enum CommandDataType { Number, Byte, Text, Block, Status, Send, Fans_Config, Phase_Info, Remote_Temp_Cal }
}

namespace CALTERIX.PMBus.CommandSets
{
    public class CommandSet
    {
        public readonly HashSet<CommandID> Commands;

        public CommandSet(params CommandID[] commands) { Commands = new HashSet<CommandID>(commands); }

        public CommandSet(CommandSet basis, params CommandID[] more) : this(more) { Commands.UnionWith(basis.Commands); }

        /// <summary>The commands every simulated part answers.</summary>
        public static readonly CommandSet Standard = new CommandSet(
            CommandID.PAGE, CommandID.OPERATION, CommandID.ON_OFF_CONFIG, CommandID.CLEAR_FAULTS, CommandID.STORE_DEFAULT_ALL,
            CommandID.RESTORE_DEFAULT_ALL, CommandID.VOUT_COMMAND, CommandID.VOUT_MARGIN_HIGH, CommandID.VOUT_MARGIN_LOW,
            CommandID.VOUT_OV_FAULT_LIMIT, CommandID.VOUT_OV_WARN_LIMIT, CommandID.VOUT_UV_WARN_LIMIT, CommandID.VOUT_UV_FAULT_LIMIT,
            CommandID.IOUT_OC_FAULT_LIMIT, CommandID.IOUT_OC_FAULT_RESPONSE, CommandID.IOUT_UC_FAULT_RESPONSE, CommandID.TON_RISE,
            CommandID.STATUS_BYTE, CommandID.STATUS_WORD, CommandID.STATUS_VOUT, CommandID.STATUS_IOUT, CommandID.STATUS_INPUT,
            CommandID.STATUS_TEMPERATURE, CommandID.STATUS_CML, CommandID.STATUS_OTHER, CommandID.STATUS_MFR_SPECIFIC,
            CommandID.READ_VIN, CommandID.READ_VOUT, CommandID.READ_IOUT, CommandID.MFR_ID, CommandID.MFR_MODEL,
            CommandID.MFR_REVISION, CommandID.MFR_LOCATION, CommandID.MFR_DATE, CommandID.MFR_SERIAL, CommandID.DEVICE_ID);

        /// <summary>How a command is addressed and what it carries; commands not listed are per-page numbers.</summary>
        public static CommandDataType Data_Type(CommandID id)
        {
            switch (id)
            {
                case CommandID.OPERATION: case CommandID.ON_OFF_CONFIG: case CommandID.IOUT_OC_FAULT_RESPONSE:
                case CommandID.IOUT_UC_FAULT_RESPONSE: case CommandID.PAGE:
                    return CommandDataType.Byte;
                case CommandID.MFR_ID: case CommandID.MFR_MODEL: case CommandID.MFR_REVISION: case CommandID.MFR_LOCATION:
                case CommandID.MFR_DATE: case CommandID.MFR_SERIAL: case CommandID.DEVICE_ID:
                    return CommandDataType.Text;
                case CommandID.SECURITY_BIT_MASK: case CommandID.PARM_INFO: case CommandID.PARM_VALUE:
                    return CommandDataType.Block;
                case CommandID.CLEAR_FAULTS: case CommandID.STORE_DEFAULT_ALL: case CommandID.RESTORE_DEFAULT_ALL:
                    return CommandDataType.Send;
                case CommandID.FAN_CONFIG_1_2: return CommandDataType.Fans_Config;
                case CommandID.PHASE_INFO: return CommandDataType.Phase_Info;
                case CommandID.REMOTE_TEMP_CAL: return CommandDataType.Remote_Temp_Cal;
            }
            return id.ToString().StartsWith("STATUS_") ? CommandDataType.Status : CommandDataType.Number;
        }

        public static bool Is_Paged(CommandID id)
        {
            switch (id)
            {
                case CommandID.OPERATION: case CommandID.ON_OFF_CONFIG: case CommandID.VOUT_COMMAND: case CommandID.VOUT_TRIM:
                case CommandID.VOUT_CAL_OFFSET: case CommandID.VOUT_MARGIN_HIGH: case CommandID.VOUT_MARGIN_LOW:
                case CommandID.VOUT_SCALE_LOOP: case CommandID.VOUT_SCALE_MONITOR: case CommandID.VOUT_OV_FAULT_LIMIT:
                case CommandID.VOUT_OV_WARN_LIMIT: case CommandID.VOUT_UV_WARN_LIMIT: case CommandID.VOUT_UV_FAULT_LIMIT:
                case CommandID.IOUT_OC_FAULT_LIMIT: case CommandID.IOUT_OC_FAULT_RESPONSE: case CommandID.IOUT_UC_FAULT_RESPONSE:
                case CommandID.TON_RISE: case CommandID.STATUS_BYTE: case CommandID.STATUS_WORD: case CommandID.STATUS_VOUT:
                case CommandID.STATUS_IOUT: case CommandID.STATUS_TEMPERATURE: case CommandID.READ_VOUT: case CommandID.READ_IOUT:
                case CommandID.READ_IOUT_ALL: case CommandID.READ_TEMPERATURE_2: case CommandID.IOUT_CAL_GAIN:
                case CommandID.IOUT_CAL_OFFSET: case CommandID.VOUT_CAL_MONITOR: case CommandID.TEMPERATURE_CAL_OFFSET:
                    return true;
            }
            return false;
        }

        public static bool Is_Phased(CommandID id)
        {
            return id == CommandID.IOUT_CAL_GAIN || id == CommandID.IOUT_CAL_OFFSET || id == CommandID.TEMPERATURE_CAL_OFFSET
                || id == CommandID.READ_IOUT || id == CommandID.READ_TEMPERATURE_2;
        }

        /// <summary>Values the device measures rather than keeps: reads recompute them.</summary>
        public static bool Is_Telemetry(CommandID id)
        {
            return id.ToString().StartsWith("READ_") || Data_Type(id) == CommandDataType.Status;
        }
    }
}

namespace CALTERIX.PMBus.CommandSets.TI.PowerConverters.UCD91XX
{
    public static class UCD91XXCommandSet
    {
        public static readonly CommandSet Set = new CommandSet(CommandSet.Standard, CommandID.VOUT_TRIM, CommandID.VOUT_SCALE_MONITOR,
            CommandID.VIN_SCALE, CommandID.READ_TEMPERATURE_1, CommandID.REMOTE_TEMP_CAL, CommandID.IOUT_CAL_GAIN, CommandID.IOUT_CAL_OFFSET,
            CommandID.FAN_CONFIG_1_2, CommandID.FAN_COMMAND_1, CommandID.READ_FAN_SPEED_1, CommandID.STATUS_FANS_1_2,
            CommandID.ENABLE_ROM_MODE);
    }
}

namespace CALTERIX.PMBus.CommandSets.TI.PowerConverters.STP40XXX
{
    public static class TPS40XXXCommandSet
    {
        public static readonly CommandSet Set = new CommandSet(CommandSet.Standard, CommandID.VOUT_TRIM, CommandID.READ_TEMPERATURE_2);
    }
}
