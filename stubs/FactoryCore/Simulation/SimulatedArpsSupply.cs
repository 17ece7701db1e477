// Stands in for a DC power supply in ARPS mode (the Agilent 6032A's older command language): VSET,
// ISET, OUT and the queries VOUT?, IOUT?, OUT?, ERR?, whose replies carry the header as a prefix
// ("VOUT 5.000", "ERR 0"). It has no *IDN?.
using System.Globalization;

namespace CALTERIX.Factory.Core.Instrumentation.Simulation
{
    public class SimulatedArpsSupply : SimulatedSupply
    {
        public SimulatedArpsSupply(string identity, double max_voltage_V, double max_current_A)
            : base(identity, max_voltage_V, max_current_A) { }

        protected override string Execute(string header, string argument)
        {
            switch (header)
            {
                case "VSET": Set_Voltage_V = Number(argument, Max_Voltage_V); return null;
                case "ISET": Current_Limit_A = Number(argument, Max_Current_A); return null;
                case "VOUT?": return "VOUT " + Arps_Number(Output_Voltage_V());
                case "IOUT?": return "IOUT " + Arps_Number(Output_Current_A());
                case "OUT": Output_On = Switch(argument); return null;
                case "OUT?": return "OUT " + (Output_On ? "1" : "0");
                case "ERR?": return "ERR " + (Errors.Count == 0 ? 0 : Errors.Dequeue().Arps_Code);
            }
            throw Undefined_Header();
        }

        private static string Arps_Number(double value)
        {
            return value.ToString("0.000", CultureInfo.InvariantCulture);
        }
    }
}
