/*
 * Controls a SCPI-programmable DC supply by inheriting the measurement methods and the public
 * error check of the base supply class. It overrides setpoint writing to use source-prefixed
 * commands and output switching to use the configure-output commands. Setpoints keep the base
 * order: current, then voltage, with the error check after each write and a one-second pause after
 * each check.
 */
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;

namespace CALTERIX.Factory.Instrumentation.PowerSupplies
{
    public class Chroma62012p : Agilent6032
    {
        /// <summary>
        /// default constructor for instantiating a Chroma 62012P DC supply.
        /// 
        /// Chroma 62012P is SCPI programmable.  Command set manual can be downloaded at http://www.chroma.com/download/the-download-of-driver-and-sample.
        /// 
        /// </summary>
        [EquipmentAttribute(EquipmentAttribute.EquipmentType.Power_Supply, "1.0.1", "Added new commands to support turning the output on/off.")]
        public Chroma62012p()
        {
        }
        public override void Set_Power(double input_voltage_V, double input_current_A)
        {
            Plugin.Log_Instrumentation("writing input current to power supply: " + input_current_A);
            // Each success message is logged only after the inherited error check returns, because
            // that check throws on any nonzero or unparsable error reply. A log that stops after
            // "writing input current" therefore means the current write was rejected.
            GPIBVISA_Device.Write(SCPI.ChromaPowerSupply.SOUR + SCPI.COLON + SCPI.CURR + " " + input_current_A);
            Power_Supply_Error_Check();
            System.Threading.Thread.Sleep(1000);
            Plugin.Log_Instrumentation("writing input current to power supply was successful.");
            Plugin.Log_Instrumentation("writing input_voltage to power supply: " + input_voltage_V);
            GPIBVISA_Device.Write(SCPI.ChromaPowerSupply.SOUR + SCPI.COLON + SCPI.VOLTAGE + " " + input_voltage_V);
            Power_Supply_Error_Check();
            System.Threading.Thread.Sleep(1000);
            Plugin.Log_Instrumentation("writing input voltage to power supply was successful.");
        }
        public override void Turn_Output_On(bool turn_on)
        {
            // Query then write as in the base class, but through the configure-output command
            // rather than the output-state one. Replies are normalised by removing "OUT", trimming
            // and lowering, and anything other than the requested state's "1"/"on" or "0"/"off"
            // leads to the write.
            GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.OUTP + SCPI.QUESTION);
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
                    GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.OUTP + " " + SCPI.ON);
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
                    GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.OUTP + " " + SCPI.OFF);
                }
            }
        }
    }
}
