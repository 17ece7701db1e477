// Stands in for a DC power supply in SCPI mode (e.g. an Agilent 6032A, or a Chroma 62012P with its
// SOUR: prefix and CONF:OUTP output switch). Errors are read with SYST:ERR?.
namespace CALTERIX.Factory.Core.Instrumentation.Simulation
{
    public class SimulatedScpiSupply : SimulatedSupply
    {
        public SimulatedScpiSupply(string identity, double max_voltage_V, double max_current_A)
            : base(identity, max_voltage_V, max_current_A) { }

        protected override string Execute(string header, string argument)
        {
            if (header.StartsWith("SOUR:")) header = header.Substring(5);
            switch (header)
            {
                case "VOLT": Set_Voltage_V = Number(argument, Max_Voltage_V); return null;
                case "CURR": Current_Limit_A = Number(argument, Max_Current_A); return null;
                case "VOLT?": return Scpi_Number(Set_Voltage_V);
                case "CURR?": return Scpi_Number(Current_Limit_A);
                case "MEAS:VOLT?": return Scpi_Number(Output_Voltage_V());
                case "MEAS:CURR?": return Scpi_Number(Output_Current_A());
                case "OUTP:STAT": case "OUTP": case "CONF:OUTP": Output_On = Switch(argument); return null;
                case "OUTP:STAT?": case "OUTP?": case "CONF:OUTP?": return Output_On ? "1" : "0";
                case "SYST:ERR?": return Next_Scpi_Error();
            }
            return base.Execute(header, argument);
        }
    }
}
