// Stands in for the test bench around the factory host: which instrument sits at which GPIB address,
// and the values the bench presents to the instruments (the rail a load and a meter are wired to,
// the resistance a supply feeds). Plain settings, set by the program or test that uses the stand-in.
using System;
using System.Collections.Generic;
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

        /// <summary>Moves the meter probe to a rail: the bench's voltage and current become the rail's.</summary>
        public static void Probe_Rail(int rail)
        {
            if (Rail_Voltage_V != null) Voltage_V = Rail_Voltage_V(rail);
            if (Rail_Current_A != null) Current_A = Rail_Current_A(rail);
        }

        /// <summary>
        /// Wires a simulated PMBus device into the bench: its rails feed the load's channels (rail n
        /// on channel n) and the meter probe, the supply feeds its input and the bench temperature is its ambient.
        /// </summary>
        public static void Connect(PMBusDevice device)
        {
            Func<int, int> page = rail => Math.Max(rail, 1) - 1;
            device.Simulation.Load_Current_A = p =>
            {
                Voltage_V = device.Simulation.Vout(p);
                var load = Instruments.Values.OfType<SimulatedChromaLoad>().FirstOrDefault();
                SimulatedChromaLoad.Load_Channel channel;
                return load != null && load.Channels.TryGetValue(p + 1, out channel) ? channel.Sink_Current_A() : 0;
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
