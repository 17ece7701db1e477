// Stands in for a programmable DC power supply on the bench (the output side; the command sets
// are in SimulatedScpiSupply and SimulatedArpsSupply): it keeps the set voltage, the current limit
// and the output state, and its output feeds SimulatedBench.Supply_Load_Ohm, going from constant
// voltage to constant current when the load would draw more than the limit.
namespace CALTERIX.Factory.Core.Instrumentation.Simulation
{
    public abstract class SimulatedSupply : SimulatedInstrument
    {
        public double Max_Voltage_V { get; }
        public double Max_Current_A { get; }
        public double Set_Voltage_V { get; protected set; }
        public double Current_Limit_A { get; protected set; }
        public bool Output_On { get; protected set; }

        protected SimulatedSupply(string identity, double max_voltage_V, double max_current_A) : base(identity)
        {
            Max_Voltage_V = max_voltage_V;
            Max_Current_A = max_current_A;
        }

        public double Output_Current_A()
        {
            if (!Output_On) return 0;
            double drawn = Set_Voltage_V / SimulatedBench.Supply_Load_Ohm;
            return drawn > Current_Limit_A ? Current_Limit_A : drawn;
        }

        public double Output_Voltage_V()
        {
            if (!Output_On) return 0;
            return Output_Current_A() < Set_Voltage_V / SimulatedBench.Supply_Load_Ohm
                ? Current_Limit_A * SimulatedBench.Supply_Load_Ohm : Set_Voltage_V;
        }
    }
}
