// Stands in for a multi-channel Chroma electronic load (6310/6360 series with CCL/CCH modes and
// L1/L2 levels, and the 630X with its A/B static levels and COND: voltage settings). Commands go to
// the channel chosen last with CHAN. A channel sinks its active level while it is on and its input
// (SimulatedBench.Voltage_V) is at or above its Von threshold: CCL sinks L1, CCH sinks L2, mode A or
// B sinks level A or B. Errors are read with SYST:ERR?.
using System.Collections.Generic;

namespace CALTERIX.Factory.Core.Instrumentation.Simulation
{
    public class SimulatedChromaLoad : SimulatedInstrument
    {
        public class Load_Channel
        {
            /// <summary>CCL, CCH, A or B.</summary>
            public string Mode = "CCL";
            /// <summary>Levels and slew rates, keyed "CCL:L1", "CCH:RISE", "A", "SLEW:FALL" and so on.</summary>
            public readonly Dictionary<string, double> Settings = new Dictionary<string, double>();
            public bool On;
            public double Von_V;
            /// <summary>Voltage range, L or H.</summary>
            public string Voltage_Range = "H";
            public bool Von_Latch;
            public double Current_Range_A;

            public double Sink_Current_A()
            {
                double level;
                if (!On || SimulatedBench.Voltage_V < Von_V) return 0;
                string key = Mode == "CCL" ? "CCL:L1" : Mode == "CCH" ? "CCH:L2" : Mode;
                return Settings.TryGetValue(key, out level) ? level : 0;
            }
        }

        public readonly Dictionary<int, Load_Channel> Channels = new Dictionary<int, Load_Channel>();
        private Load_Channel selected;

        public SimulatedChromaLoad(string identity, int channel_count) : base(identity)
        {
            for (int i = 1; i <= channel_count; i++) Channels[i] = new Load_Channel();
            selected = Channels[1];
        }

        protected override string Execute(string header, string argument)
        {
            if (header.StartsWith("CURR:STAT:"))
            {
                string level = header.Substring(10);
                if (level != "A" && level != "B") level = selected.Mode + ":" + level;
                selected.Settings[level] = Number(argument);
                return null;
            }
            switch (header)
            {
                case "CHAN":
                    int channel = (int)Number(argument);
                    if (!Channels.ContainsKey(channel)) throw Out_Of_Range();
                    selected = Channels[channel];
                    return null;
                case "MODE":
                    string mode = argument.ToUpperInvariant();
                    if (mode != "CCL" && mode != "CCH") throw Data_Type_Error();
                    selected.Mode = mode;
                    return null;
                case "MODE:CURR:A": selected.Mode = "A"; return null;
                case "MODE:CURR:B": selected.Mode = "B"; return null;
                case "CURR:SLEW:STAT:RISE": selected.Settings["SLEW:RISE"] = Number(argument); return null;
                case "CURR:SLEW:STAT:FALL": selected.Settings["SLEW:FALL"] = Number(argument); return null;
                case "CURR:RANG": selected.Current_Range_A = Number(argument); return null;
                case "LOAD": selected.On = Switch(argument); return null;
                case "CONF:VOLT:ON": case "COND:VOLT:ON": selected.Von_V = Number(argument); return null;
                case "CONF:VOLT:RANG": case "COND:VOLT:RANG":
                    string range = argument.ToUpperInvariant();
                    if (range != "L" && range != "H") throw Data_Type_Error();
                    selected.Voltage_Range = range;
                    return null;
                case "CONF:VOLT:LATC": selected.Von_Latch = Switch(argument); return null;
                case "MEAS:VOLT?": return Scpi_Number(SimulatedBench.Voltage_V);
                case "MEAS:CURR?": return Scpi_Number(selected.Sink_Current_A());
                case "SYST:ERR?": return Next_Scpi_Error();
            }
            return base.Execute(header, argument);
        }
    }
}
