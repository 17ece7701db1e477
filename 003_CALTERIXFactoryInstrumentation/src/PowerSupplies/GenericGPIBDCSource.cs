/*
 * Drives a DC supply whose command strings are all settable properties, so one class can serve
 * instruments with different command sets. Set_Power and the measurements write those strings
 * directly and parse one reply per measurement, with no error-queue check, so a rejected command
 * is not reported here. Turn_Output_On builds its query and its on/off writes from the single
 * Configure_Output_Command string.
 */
using System.ComponentModel;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;

namespace CALTERIX.Factory.Instrumentation.PowerSupplies
{
    public class GenericGPIBDCSource : DCsource
    {
        /// <summary>
        /// [DefaultValue] only records a default for designers and serializers; the backing field
        /// starts as null. Every method here writes whatever string its property holds, so an unset
        /// command yields just the value text, e.g. " 1.5" from Set_Power.
        /// </summary>
        [DefaultValue("VOLT")]
        public string Set_Voltage_V_Command
        {
            get { return _Set_Voltage_V; }
            set { _Set_Voltage_V = value; }
        } private string _Set_Voltage_V;

        [DefaultValue("CURR")]
        public string Set_Current_A_Command
        {
            get { return _Set_Current_A; }
            set { _Set_Current_A = value; }
        } private string _Set_Current_A;

        [DefaultValue("MEAS:VOLT?")]
        public string Measure_Voltage_V_Command
        {
            get { return _Measure_Voltage_V; }
            set { _Measure_Voltage_V = value; }
        } private string _Measure_Voltage_V;

        [DefaultValue("MEAS:CURR?")]
        public string Measure_Current_A_Command
        {
            get { return _Measure_Current_A; }
            set { _Measure_Current_A = value; }
        } private string _Measure_Current_A;

        [DefaultValue("OUTP:STAT")]
        public string Configure_Output_Command
        {
            get { return _Configure_Output_Command; }
            set { _Configure_Output_Command = value; }
        } private string _Configure_Output_Command;

        /// <summary>
        /// default constructor for instantiating a generic GPIB power supply. 
        /// </summary>
        [EquipmentAttribute(EquipmentAttribute.EquipmentType.Power_Supply, "1.0.1", "Add support for customized output on/off.")]
        public GenericGPIBDCSource()
        {
            
        }

        public override void Set_Power(double input_voltage_V, double input_current_A)
        {
            Plugin.Log_Instrumentation("writing input current to power supply: " + input_current_A);
            // Current first, then voltage, each followed by a one-second pause, so a call takes at
            // least two seconds. Command and value are joined by a space, e.g. "CURR" and 0.5 give
            // "CURR 0.5".
            GPIBVISA_Device.Write(Set_Current_A_Command + " " + input_current_A);
            System.Threading.Thread.Sleep(1000);
            Plugin.Log_Instrumentation("writing input_voltage to power supply: " + input_voltage_V);
            GPIBVISA_Device.Write(Set_Voltage_V_Command + " " + input_voltage_V);
            System.Threading.Thread.Sleep(1000);
        }

        public override double Measure_Voltage()
        {
            GPIBVISA_Device.Write(Measure_Voltage_V_Command);
            // The whole reply is parsed, so the configured command must return a bare number; a
            // reply with a prefix or units makes double.Parse throw FormatException.
            return double.Parse(GPIBVISA_Device.ReadString());
        }

        public override double Measure_Current()
        {
            GPIBVISA_Device.Write(Measure_Current_A_Command);
            return double.Parse(GPIBVISA_Device.ReadString());
        }

        public override void Turn_Output_On(bool turn_on)
        {
            // With "OUTP:STAT" the query is that string plus the query suffix, and the writes are
            // that string, a space and the on or off constant. Replies are normalised by removing
            // "OUT", trimming and lowering. Only "1"/"on" or "0"/"off" count as a known state; any
            // other reply leads to the write.
            GPIBVISA_Device.Write(Configure_Output_Command + SCPI.QUESTION);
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
                    GPIBVISA_Device.Write(Configure_Output_Command + " " + SCPI.ON);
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
                    GPIBVISA_Device.Write(Configure_Output_Command + " " + SCPI.OFF);
                }
            }
        }
    }
}
