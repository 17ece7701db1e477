// Stands in for the PMBus library's value types of structured commands: status registers
// (CALTERIX.PMBus.Standard.Commands), FAN_CONFIG_1_2, PHASE_INFO (CALTERIX.PMBus.Parts) and the
// UCD91XX REMOTE_TEMP_CAL (CALTERIX.PMBus.Parts.UCD91XX.Commands).
using System;
using System.Collections.Generic;
using System.Linq;
using CALTERIX.PMBus.Commands;

namespace CALTERIX.PMBus.Standard.Commands
{
    /// <summary>A PMBus status register: a set of bits a device raises on a condition.</summary>
    public class StatusRegister
    {
        public readonly int Bits;
        private readonly Type names;

        public StatusRegister(int bits, Type bit_names = null) { Bits = bits; names = bit_names; }

        public bool this[int bit] { get { return (Bits & (1 << bit)) != 0; } }

        public int Num_On { get { int n = 0; for (int b = 0; b < 16; b++) if (this[b]) n++; return n; } }

        public override string ToString()
        {
            if (Bits == 0) return "(none)";
            var on = Enumerable.Range(0, 16).Where(b => this[b]).Select(b => names != null && Enum.IsDefined(names, b) ? Enum.GetName(names, b) : "bit" + b);
            return string.Join(", ", on);
        }
    }

    public class StatusByte : StatusRegister
    {
        public enum ID { None_Of_The_Above = 0, CML = 1, Temperature = 2, Vin_UV = 3, Iout_OC = 4, Vout_OV = 5, Is_Off = 6, Busy = 7 }
        public StatusByte(int bits) : base(bits, typeof(ID)) { }
        public bool this[ID id] { get { return this[(int)id]; } }
    }

    public class StatusIout : StatusRegister
    {
        public enum ID { POUT_OP_WARN = 0, POUT_OP_FAULT = 1, POWER_LIMITING = 2, CURRENT_SHARE_FAULT = 3, IOUT_UC_FAULT = 4, IOUT_OC_WARN = 5, IOUT_OC_LV_FAULT = 6, IOUT_OC_FAULT = 7 }
        public StatusIout(int bits) : base(bits, typeof(ID)) { }
        public bool this[ID id] { get { return this[(int)id]; } }
    }

    public class StatusVout : StatusRegister
    {
        public enum ID { TRACKING_ERROR = 0, TOFF_MAX_WARN = 1, TON_MAX_FAULT = 2, VOUT_MAX_WARN = 3, VOUT_UV_FAULT = 4, VOUT_UV_WARN = 5, VOUT_OV_WARN = 6, VOUT_OV_FAULT = 7 }
        public StatusVout(int bits) : base(bits, typeof(ID)) { }
    }

    /// <summary>One fan of FAN_CONFIG_1_2.</summary>
    public class FanConfig
    {
        public bool Installed;
        public bool Commanded_In_RPM;
        public int Pulses_Per_Revolution = 2;
    }

    /// <summary>FAN_CONFIG_1_2: fan 1 in the high nibble, fan 2 in the low nibble (bit 3 installed, bit 2 RPM, bits 1-0 pulses - 1).</summary>
    public class FansConfig : IEncodedValue, ICloneable
    {
        private readonly FanConfig[] fans = { new FanConfig(), new FanConfig() };

        public FanConfig this[int index] { get { return fans[index]; } }

        public byte[] Encode()
        {
            int b = 0;
            for (int i = 0; i < 2; i++)
            {
                int nibble = (fans[i].Installed ? 8 : 0) | (fans[i].Commanded_In_RPM ? 4 : 0) | ((fans[i].Pulses_Per_Revolution - 1) & 3);
                b |= nibble << (i == 0 ? 4 : 0);
            }
            return new[] { (byte)b };
        }

        public object Clone()
        {
            var c = new FansConfig();
            for (int i = 0; i < 2; i++) { c.fans[i].Installed = fans[i].Installed; c.fans[i].Commanded_In_RPM = fans[i].Commanded_In_RPM; c.fans[i].Pulses_Per_Revolution = fans[i].Pulses_Per_Revolution; }
            return c;
        }

        public override string ToString()
        {
            return string.Join("; ", fans.Select((f, i) => "Fan " + (i + 1) + (f.Installed ? " installed, " + (f.Commanded_In_RPM ? "RPM" : "duty cycle") : " not installed")));
        }
    }
}

namespace CALTERIX.PMBus.Parts
{
    /// <summary>PHASE_INFO: how many phases each page has; pages with none are not configured.</summary>
    public class PhaseInfo : IEncodedValue
    {
        public readonly int[] Phases_Per_Page;
        public PhaseInfo(int[] phases_per_page) { Phases_Per_Page = phases_per_page; }
        public int Num_Configured_Pages { get { return Phases_Per_Page.Count(p => p > 0); } }
        public byte[] Encode() { return Phases_Per_Page.Select(p => (byte)p).ToArray(); }
        public override string ToString() { return string.Join(",", Phases_Per_Page); }
    }
}

namespace CALTERIX.PMBus.Parts.UCD91XX.Commands
{
    /// <summary>REMOTE_TEMP_CAL of the UCD91XX: gain and offset of the remote temperature sensor.</summary>
    public class UCD91XXRemoteTemperatureCalibration : IEncodedValue, ICloneable
    {
        public double Gain = 1.0;
        public double Offset;

        public byte[] Encode()
        {
            short g = (short)Math.Round(Gain * 256), o = (short)Math.Round(Offset * 256);
            return new[] { (byte)(g >> 8), (byte)g, (byte)(o >> 8), (byte)o };
        }

        public object Clone() { return MemberwiseClone(); }

        public override string ToString() { return "gain " + Gain + ", offset " + Offset + " °C"; }
    }
}
