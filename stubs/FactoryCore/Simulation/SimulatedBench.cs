// Stands in for the test bench around the factory host: which instrument sits at which GPIB address,
// and the values the bench presents to the instruments (the rail a load and a meter are wired to,
// the resistance a supply feeds). Plain settings, set by the program or test that uses the stand-in.
// What the operator does by hand to a rail at a prompt (a load set on it, a short) lands here too.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using CALTERIX.PMBus;

namespace CALTERIX.Factory.Core.Instrumentation.Simulation
{
    public static class SimulatedBench
    {
        /// <summary>GPIB primary address to the simulated instrument listening there.</summary>
        public static readonly Dictionary<int, SimulatedInstrument> Instruments = new Dictionary<int, SimulatedInstrument>();

        /// <summary>Voltage of the rail the loads and meters are connected to.</summary>
        public static double Voltage_V = 5.0;
        /// <summary>Current flowing through a meter's current input.</summary>
        public static double Current_A = 0.25;
        public static double Temperature_C = 25.0;
        /// <summary>Resistance wired across a supply's output.</summary>
        public static double Supply_Load_Ohm = 10.0;

        /// <summary>Where the meter probe reads when moved to a rail (1-based): voltage and current.</summary>
        public static Func<int, double> Rail_Voltage_V, Rail_Current_A;

        /// <summary>Current the operator's own load draws from a rail (1-based), or a short's.</summary>
        public static readonly Dictionary<int, double> Manual_Load_A = new Dictionary<int, double>();
        /// <summary>What a shorted rail drives, past any OC fault limit.</summary>
        public const double Short_Circuit_A = 1000;

        /// <summary>
        /// The operator's hands, typed at a prompt before its answer: "load &lt;rail&gt; &lt;amps&gt;" sets a
        /// load by hand on a rail, "short &lt;rail&gt;" shorts it, "open &lt;rail&gt;" takes either off.
        /// True when the line was such an action.
        /// </summary>
        public static bool Operator_Action(string line)
        {
            var words = (line ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            int rail;
            double amps = Short_Circuit_A;
            if (words.Length < 2 || !int.TryParse(words[1], out rail)) return false;
            switch (words[0].ToLowerInvariant())
            {
                case "load":
                    if (words.Length < 3 || !double.TryParse(words[2], NumberStyles.Float, CultureInfo.InvariantCulture, out amps)) return false;
                    break;
                case "short": break;
                case "open": Manual_Load_A.Remove(rail); return true;
                default: return false;
            }
            Manual_Load_A[rail] = amps;
            return true;
        }

        /// <summary>Moves the meter probe to a rail: the bench's voltage and current become the rail's.</summary>
        public static void Probe_Rail(int rail)
        {
            if (Rail_Voltage_V != null) Voltage_V = Rail_Voltage_V(rail);
            if (Rail_Current_A != null) Current_A = Rail_Current_A(rail);
        }

        /// <summary>
        /// Wires a simulated PMBus device into the bench: its rails feed the load's channels (rail n
        /// on channel n) and the meter probe, beside what the operator puts on them by hand; the supply feeds its
        /// input and the bench temperature is its ambient.
        /// </summary>
        public static void Connect(PMBusDevice device)
        {
            Func<int, int> page = rail => Math.Max(rail, 1) - 1;
            device.Simulation.Load_Current_A = p =>
            {
                Voltage_V = device.Simulation.Vout(p);
                var load = Instruments.Values.OfType<SimulatedChromaLoad>().FirstOrDefault();
                SimulatedChromaLoad.Load_Channel channel;
                double manual;
                Manual_Load_A.TryGetValue(p + 1, out manual);
                return manual + (load != null && load.Channels.TryGetValue(p + 1, out channel) ? channel.Sink_Current_A() : 0);
            };
            device.Simulation.Input_Voltage_V = () =>
            {
                var supply = Instruments.Values.OfType<SimulatedSupply>().FirstOrDefault();
                return supply != null ? supply.Output_Voltage_V() : 12;
            };
            device.Simulation.Ambient_Temperature_C = () => Temperature_C;
            Rail_Voltage_V = rail => device.Simulation.Vout(page(rail));
            Rail_Current_A = rail => device.Simulation.Load_Current(page(rail));
        }
    }
}
