/*
 * Controls a DC power supply through a command set held in the ARPS constants rather than the SCPI
 * ones, over the same GPIB/VISA device. Each setpoint write and each measurement is followed by a
 * private error check that reads a number following an optional ERR tag and throws
 * FactoryInstrumentationException unless it is zero. Measurement replies may start with a name
 * tag, which is stripped before parsing. Turn_Output_On reads the output state first and writes
 * only when it differs from the requested state.
 */
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;

namespace CALTERIX.Factory.Instrumentation.PowerSupplies
{
    public class Agilent6032ARPS : DCsource
    {
        /// <summary>
        /// default constructor for instantiating an Agilent 6032 DC supply.
        /// 
        /// command set can be found here: http://cp.literature.agilent.com/litweb/pdf/5968-8682EN.pdf
        /// programming guide can be found here: http://cp.literature.agilent.com/litweb/pdf/5968-4584E.pdf
        /// </summary>
        [EquipmentAttribute(EquipmentAttribute.EquipmentType.Power_Supply, "1.0.3", "Added new command for tasks Turn_Output_On/Off, which will be used in the shutdown.")]
        public Agilent6032ARPS()
        {
        }

        /// <summary>
        /// Returns the runtime type name, so a subclass would report its own class name rather than
        /// this one.
        /// </summary>
        public override string Instrument_Name()
        {
            return this.GetType().Name;
        }
        public override double Measure_Current()
        {
            GPIBVISA_Device.Write(ARPS.ARPS_IOUT_MEASURE);
            string returned_str = GPIBVISA_Device.ReadString();
            // Strips the "IOUT" tag when the reply starts with it, e.g. "IOUT 1.25" becomes "
            // 1.25", and double.Parse accepts the leading space. A reply without the tag is parsed
            // as is.
            if (returned_str.StartsWith("IOUT"))
            {
                returned_str = returned_str.Replace("IOUT", string.Empty);
            }
            double current = double.Parse(returned_str);
            Power_Supply_Error_Check();
            return current;
        }

        public override double Measure_Voltage()
        {
            GPIBVISA_Device.Write(ARPS.ARPS_VOUT_MEASURE);
            string return_string = GPIBVISA_Device.ReadString();
            // Same handling for the voltage reply and its "VOUT" tag. The value is read before the
            // error query is written, so the two replies are read in the order they were
            // requested.
            if (return_string.StartsWith("VOUT"))
            {
                return_string = return_string.Replace("VOUT", string.Empty);
            }
            double voltage = double.Parse(return_string);
            Power_Supply_Error_Check();
            return voltage;
        }

        

        public override void Set_Power(double input_voltage_V, double input_current_A)
        {
            Plugin.Log_Instrumentation("writing input_voltage to power supply: " + input_voltage_V);
            // Voltage is written before current here. Each pause comes before its error check, so
            // the check runs a second after the write, and a call takes at least two seconds.
            GPIBVISA_Device.Write(ARPS.ARPS_VSET + " " + input_voltage_V);
            System.Threading.Thread.Sleep(1000);
            Power_Supply_Error_Check();
            Plugin.Log_Instrumentation("writing input current to power supply: " + input_current_A);
            GPIBVISA_Device.Write(ARPS.ARPS_ISET + " " + input_current_A);
            System.Threading.Thread.Sleep(1000);
            Power_Supply_Error_Check();
        }
        public override void Turn_Output_On(bool turn_on)
        {
            // Same query-then-write pattern as the SCPI supply, using the ARPS output command.
            // After removing "OUT", trimming and lowering, "1" or "on" counts as on and "0" or
            // "off" as off; any other reply leads to the command being written.
            GPIBVISA_Device.Write(ARPS.OUT + SCPI.QUESTION);
            string outputstat = GPIBVISA_Device.ReadString();
            outputstat = outputstat.Replace("OUT", "").Trim().ToLower();

            if (turn_on)
            {
                if (outputstat == "1" || outputstat == "on")
                {
                    Plugin.Log_Instrumentation("The output is already on.");
                }
                else
                {
                    Plugin.Log_Instrumentation("Setting the output to on.");
                    GPIBVISA_Device.Write(ARPS.OUT + " " + ARPS.ON);
                }
            }
            else
            {
                if (outputstat == "0" || outputstat == "off")
                {
                    Plugin.Log_Instrumentation("The output is already off.");
                }
                else
                {
                    Plugin.Log_Instrumentation("Setting the output to off.");
                    GPIBVISA_Device.Write(ARPS.OUT + " " + ARPS.OFF);
                }
            }
        }

        /// <summary>
        /// Private here, so only this class's methods run it. "ERR" is removed anywhere in the
        /// reply before trimming, e.g. "ERR 0" gives 0 and returns, while "ERR 3" reaches the final
        /// throw. A reply that is still not a number lands in the catch, which wraps it with a hint
        /// to check ARPS mode.
        /// </summary>
        private void Power_Supply_Error_Check()
        {
            GPIBVISA_Device.Write(ARPS.ARPS_ERR_CHECK);
            string reply_error = GPIBVISA_Device.ReadString();
            try
            {
                double error_code = double.Parse(reply_error.Replace("ERR", string.Empty).Trim());
                if (error_code == 0)
                {
                    return;
                }
            }
            catch (System.Exception e)
            {
                throw new FactoryInstrumentationException("Power supply programming error: " + reply_error + "\n make sure Device is in ARPS mode.", e);
            }
            throw new FactoryInstrumentationException("Power supply programming error: " + reply_error);
        }
    }
}
