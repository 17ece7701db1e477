// Stands in for the PMBus library's command objects (CALTERIX.PMBus.Commands,
// CALTERIX.PMBus.ParameterControl.Base): one object per command, page and phase of a device, which
// reads (Latest: the last value known, Immediate: read now) and writes the value the device keeps,
// takes and restores snapshots, and shows the value formatted and encoded.
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using CALTERIX.PMBus.CommandSets;
using CALTERIX.PMBus.Commands;
using CALTERIX.PMBus.Commands.DataTypes;
using CALTERIX.PMBus.Standard.Commands;
using CALTERIX.SAA;

namespace CALTERIX.PMBus.ParameterControl.Base
{
    public abstract class PMBusParameter
    {
        public readonly PMBusDevice Device;
        public readonly CommandID ID;
        public readonly int Page, Phase;
        private object snapshot;
        private bool has_snapshot;

        protected PMBusParameter(PMBusDevice device, CommandID id, int page, int phase)
        {
            Device = device; ID = id; Page = page; Phase = phase;
        }

        protected CommandDataType Data_Type { get { return CommandSet.Data_Type(ID); } }

        /// <summary>Command name with its page and phase, e.g. IOUT_CAL_GAIN[page 1, phase 2].</summary>
        public string Combo_Name
        {
            get
            {
                if (!CommandSet.Is_Paged(ID)) return ID.ToString();
                return ID + "[page " + (Page + 1) + (CommandSet.Is_Phased(ID) ? ", phase " + (Phase + 1) : "") + "]";
            }
        }

        protected object Latest_Object { get { return Device.Read_Value(ID, Page, Phase, false); } }

        public string Latest_Formatted { get { return Format(Latest_Object); } }

        public string Latest_Formatted_Plus_Encoded
        {
            get { return Latest_Formatted + " (0x" + BitUtils.Format_Hex(Encode(Latest_Object)).Replace("0x", "") + ")"; }
        }

        public void Execute() { Device.Send(ID); }

        public void Take_Snapshot()
        {
            snapshot = Device.Read_Value(ID, Page, Phase, false);
            has_snapshot = true;
        }

        /// <summary>Puts the snapshot value back; write_if_different writes only when the device's value changed since.</summary>
        public bool Restore_Snapshot(bool write_if_different)
        {
            if (!has_snapshot) throw new InvalidOperationException("No snapshot was taken of " + Combo_Name);
            return Device.Write_Value(ID, Page, Phase, snapshot, !write_if_different);
        }

        /// <summary>Writes a raw value as the device encodes it (a byte, or a number in LINEAR16 with exponent -9).</summary>
        public bool Write_Encoded(long raw)
        {
            return Device.Write_Value(ID, Page, Phase, Decode(BitConverter.GetBytes(raw)), false);
        }

        public bool Write_Encoded_Force(PMBusBlock block)
        {
            return Device.Write_Value(ID, Page, Phase, Decode(block.Bytes), true);
        }

        public override string ToString() { return Combo_Name + " = " + Latest_Formatted; }

        protected string Format(object value)
        {
            if (value == null) return "N/A";
            if (value is double) return ((double)value).ToString("0.####", CultureInfo.InvariantCulture);
            if (value is byte) return "0x" + ((byte)value).ToString("X2");
            if (value is byte[]) return BitUtils.Format_Hex((byte[])value);
            return value.ToString();
        }

        internal byte[] Encode(object value)
        {
            if (value == null) return new byte[0];
            if (value is double) return BitConverter.GetBytes((short)Math.Round((double)value * 512)).Reverse().ToArray();
            if (value is byte) return new[] { (byte)value };
            if (value is string) return Encoding.ASCII.GetBytes((string)value);
            if (value is byte[]) return (byte[])value;
            if (value is StatusRegister) return new[] { (byte)((StatusRegister)value).Bits };
            if (value is IEncodedValue) return ((IEncodedValue)value).Encode();
            return new byte[0];
        }

        /// <summary>Bytes low first, as a long is laid out; blocks keep their order.</summary>
        internal object Decode(byte[] bytes)
        {
            switch (Data_Type)
            {
                case CommandDataType.Number: return (short)(bytes[0] | (bytes.Length > 1 ? bytes[1] << 8 : 0)) / 512.0;
                case CommandDataType.Byte: return bytes[0];
                case CommandDataType.Text: return Encoding.ASCII.GetString(bytes).TrimEnd('\0');
                case CommandDataType.Block: return (byte[])bytes.Clone();
            }
            throw new NotSupportedException(ID + " cannot be written encoded");
        }
    }

}

namespace CALTERIX.PMBus.Commands
{
    using CALTERIX.PMBus.ParameterControl.Base;

    public interface IPMBusStatusReadOnlyParameter
    {
        StatusRegister iLatest { get; }
        string Combo_Name { get; }
        string Latest_Formatted_Plus_Encoded { get; }
    }

    /// <summary>A value type that has its own encoding on the bus.</summary>
    public interface IEncodedValue
    {
        byte[] Encode();
    }

    public class PMBusCommand<T> : PMBusParameter
    {
        public PMBusCommand(PMBusDevice device, CommandID id, int page, int phase) : base(device, id, page, phase) { }

        public T Latest { get { return (T)Latest_Object; } }

        /// <summary>Reads the device now.</summary>
        public T Immediate { get { return (T)Device.Read_Value(ID, Page, Phase, true); } }

        /// <summary>Writes when the value differs from the device's; true when the device holds the value afterwards.</summary>
        public bool Write(T value) { return Device.Write_Value(ID, Page, Phase, value, false); }

        public bool Write_Force(T value) { return Device.Write_Value(ID, Page, Phase, value, true); }
    }

    public class PMBusStatusCommand<TStatus> : PMBusCommand<TStatus>, IPMBusStatusReadOnlyParameter where TStatus : StatusRegister
    {
        public PMBusStatusCommand(PMBusDevice device, CommandID id, int page) : base(device, id, page, 0) { }

        public StatusRegister iLatest { get { return Latest; } }
    }
}
