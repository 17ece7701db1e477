using System.ComponentModel;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;

namespace CALTERIX.Factory.Instrumentation.MultiMeters
{
    /// <summary>
    /// Multimeter driven by configurable query strings; each reply is logged raw before parsing, so
    /// a failed parse still leaves the text in the log.
    /// </summary>
    public class GenericGPIBMutliMeter : MultiMeter
    {
        [DefaultValue("MEAS:VOLT:DC?")]
        public string Measure_Voltage_V_Command
        {
            get { return _Measure_Voltage_V; }
            set { _Measure_Voltage_V = value; }
        } private string _Measure_Voltage_V;

        [DefaultValue("MEAS:CURR:DC?")]
        public string Measure_Current_A_Command
        {
            get { return _Measure_Current_A; }
            set { _Measure_Current_A = value; }
        } private string _Measure_Current_A;

        /// <summary>
        /// There is no temperature default; unless this is set, Measure_Temperature writes "N/A" to
        /// the meter and the parse of its reply will most likely fail.
        /// </summary>
        [DefaultValue("N/A")]
        public string Measure_Temperature_C_Command
        {
            get { return _Measure_Temperature_C; }
            set { _Measure_Temperature_C = value; }
        } private string _Measure_Temperature_C;

        /// <summary>
        /// These public fields are not read by any method in this class.
        /// </summary>
        public double _Voltage_Range_V = 10.0;
        public double _Voltage_Resolution_V = .00001;

        /// <summary>
        /// default constructor for instantiating a generic hp 34401a multimeter.  Is a GPIB (General Purpose Interface Bus) instrument.
        /// 
        /// Command set can be found http://qa.ee.kth.se/attachments/93/mt200_operation_1.pdf and is similar to SCPI (Standard Commands for 
        /// Programmable Instruments) compliant commands... ie should work with fluke 179 as well.
        /// 
        /// Note that multimeters require the amount of times to query them in order to measure values.
        /// Note that multimeters require ranges and resolution constraints in their commands when querying the unit 
        /// in order to make a measurement.
        /// 
        /// When connecting the GPIB-USB adapter for an HP multimeter, make sure the dip switches in the adapter
        /// are set to LLLL (4 low's) LLLH is for HP3631 ps
        /// 
        /// </summary>
        [Equipment(EquipmentAttribute.EquipmentType.MultiMeter, "1.0.0", "")]
        public GenericGPIBMutliMeter()
        {
            
        }
        
        public override double Measure_Voltage()
        {
            GPIBVISA_Device.Write(Measure_Voltage_V_Command);
            Plugin.Log_Instrumentation(Measure_Voltage_V_Command);
            string returned_reading = GPIBVISA_Device.ReadString();
            Plugin.Log_Instrumentation("Measured voltage: " + returned_reading);
            return double.Parse(returned_reading);
        }

        public override double Measure_Current()
        {
            GPIBVISA_Device.Write(Measure_Current_A_Command);
            Plugin.Log_Instrumentation(Measure_Current_A_Command);
            string returned_reading = GPIBVISA_Device.ReadString();
            Plugin.Log_Instrumentation("Measured current: " + returned_reading);
            return double.Parse(returned_reading);
        }

        /// <summary>
        /// Fails on the parse when the meter returns no numeric reply to the configured command.
        /// </summary>
        public override double Measure_Temperature()
        {
            GPIBVISA_Device.Write(Measure_Temperature_C_Command);
            Plugin.Log_Instrumentation(Measure_Temperature_C_Command);
            string returned_reading = GPIBVISA_Device.ReadString();
            Plugin.Log_Instrumentation("Measured temperature: " + returned_reading);
            return double.Parse(returned_reading);
        }
    }
}
