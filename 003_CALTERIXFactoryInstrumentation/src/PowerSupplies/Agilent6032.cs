/*
 * Controls a SCPI-programmable DC power supply over GPIB/VISA: it sets voltage and current, reads
 * measured voltage and current, and switches the output. After each setpoint write and each
 * measurement, Power_Supply_Error_Check sends the error query and throws
 * FactoryInstrumentationException unless the returned code is zero, so a rejected command surfaces
 * at the call that sent it. Turn_Output_On queries the output state first and writes only when the
 * reported state differs from the requested one. Another supply class in this document derives
 * from this one and reuses its measurements and public error check.
 */
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;

namespace CALTERIX.Factory.Instrumentation.PowerSupplies
{
    public class Agilent6032 : DCsource
    {
        /// <summary>
        /// default constructor for instantiating an Agilent 6032 DC supply.
        /// 
        /// command set can be found here: http://cp.literature.agilent.com/litweb/pdf/5968-8682EN.pdf
        /// programming guide can be found here: http://cp.literature.agilent.com/litweb/pdf/5968-4584E.pdf
        /// </summary>
        [EquipmentAttribute(EquipmentAttribute.EquipmentType.Power_Supply, 
                            "1.0.1", 
                            "Added new command for tasks Turn_Output_On/Off, which will be used in the shutdown.")]
        public Agilent6032()
        {
        }
        public override void Set_Power(double input_voltage_V, double input_current_A)
        {
            Plugin.Log_Instrumentation("writing input current to power supply: " + input_current_A);
            // Current is written and checked before voltage. Each write is followed by the error
            // check and then a one-second pause, so a call takes at least two seconds.
            GPIBVISA_Device.Write(SCPI.CURR + " " + input_current_A);
            Power_Supply_Error_Check();
            System.Threading.Thread.Sleep(1000);
            Plugin.Log_Instrumentation("writing input_voltage to power supply: " + input_voltage_V);
            GPIBVISA_Device.Write(SCPI.VOLTAGE + " " + input_voltage_V);
            Power_Supply_Error_Check();
            System.Threading.Thread.Sleep(1000);
        }
        public void Power_Supply_Error_Check()
        {
            GPIBVISA_Device.Write(SCPI.SYST + SCPI.COLON + SCPI.ERR + SCPI.QUESTION);
            string reply_error = GPIBVISA_Device.ReadString();
            try
            {
                // The code is the text before the first comma, e.g. reply "0,\"No error\"" gives 0
                // and returns, while "-222,\"Data out of range\"" gives -222 and falls through to
                // the throw below. A reply with no comma makes IndexOf return -1 and Substring
                // throw; a non-numeric prefix makes Parse throw. Both land in the catch.
                double error_code = double.Parse(reply_error.Substring(0, reply_error.IndexOf(',')));
                if (error_code == 0)
                {
                    return;
                }
            }
            catch (System.Exception e)
            {
                // Parse failures are rethrown with the reply text and a hint to check SCPI mode,
                // keeping the original exception as the inner exception.
                throw new FactoryInstrumentationException("Power supply programming error: " + reply_error + "\n make sure Device is in SCPI mode.", e);
            }
            throw new FactoryInstrumentationException("Power supply programming error: " + reply_error);
        }

        public override double Measure_Voltage()
        {
            GPIBVISA_Device.Write(SCPI.MEASURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.QUESTION);
            // The reading is parsed before the error check, so the measurement reply is consumed
            // before the error query is written. A FormatException from a bad reply skips the
            // error check.
            double voltage = double.Parse(GPIBVISA_Device.ReadString());
            Power_Supply_Error_Check();
            return voltage;
        }

        public override double Measure_Current()
        {

            GPIBVISA_Device.Write(SCPI.MEASURE + SCPI.COLON + SCPI.CURR + SCPI.QUESTION);
            double current = double.Parse(GPIBVISA_Device.ReadString());
            Power_Supply_Error_Check();
            return current;
        }
        
        public override void Turn_Output_On(bool turn_on)
        {
            // The reply has "OUT" removed, whitespace trimmed and case lowered, so replies such as
            // "1", "ON" or "OUT 1" all compare as on. Any reply not recognised as the requested
            // state leads to the write, so an unexpected reply still results in the command being
            // sent.
            GPIBVISA_Device.Write(SCPI.OUTPSTAT + SCPI.QUESTION);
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
                    GPIBVISA_Device.Write(SCPI.OUTPSTAT + " " + SCPI.ON);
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
                    GPIBVISA_Device.Write(SCPI.OUTPSTAT + " " + SCPI.OFF);
                }
            }  
        }
    }
}
