// Stands in for a digital multimeter (e.g. an HP 34401A): MEAS:VOLT[:DC]?, MEAS:CURR[:DC]? and
// MEAS:TEMP? answer the bench's voltage, current and temperature (SimulatedBench); the optional
// range and resolution arguments must be numbers, MIN, MAX or DEF. Errors are read with SYST:ERR?.
namespace CALTERIX.Factory.Core.Instrumentation.Simulation
{
    public class SimulatedMeter : SimulatedInstrument
    {
        public SimulatedMeter(string identity) : base(identity) { }

        protected override string Execute(string header, string argument)
        {
            switch (header)
            {
                case "MEAS:VOLT?": case "MEAS:VOLT:DC?": Check_Range_And_Resolution(argument); return Scpi_Number(SimulatedBench.Voltage_V);
                case "MEAS:CURR?": case "MEAS:CURR:DC?": Check_Range_And_Resolution(argument); return Scpi_Number(SimulatedBench.Current_A);
                case "MEAS:TEMP?": return Scpi_Number(SimulatedBench.Temperature_C);
                case "SYST:ERR?": return Next_Scpi_Error();
            }
            return base.Execute(header, argument);
        }

        private static void Check_Range_And_Resolution(string argument)
        {
            if (argument.Length == 0) return;
            foreach (string part in argument.Split(','))
            {
                string value = part.Trim().ToUpperInvariant();
                if (value != "MIN" && value != "MAX" && value != "DEF") Number(value);
            }
        }
    }
}
