// Stands in for the test bench around the factory host: which instrument sits at which GPIB address,
// and the values the bench presents to the instruments (the rail a load and a meter are wired to,
// the resistance a supply feeds). Plain settings, set by the program or test that uses the stand-in.
using System.Collections.Generic;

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
    }
}
