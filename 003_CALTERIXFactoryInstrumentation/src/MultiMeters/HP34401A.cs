using System.ComponentModel;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;

namespace CALTERIX.Factory.Instrumentation.MultiMeters
{
    /// <summary>
    /// Sends the range and resolution with every reading, so changing the properties takes effect
    /// on the next measurement.
    /// </summary>
    public class HP34401A : MultiMeter
    {
        [DefaultValue(10.0)]
        public double Voltage_Range_V
        {
            get { return _Voltage_Range_V; }
            set { _Voltage_Range_V = value; }
        } public double _Voltage_Range_V = 10.0;

        [DefaultValue(.00001)]
        public double Voltage_Resolution_V
        {
            get { return _Voltage_Resolution_V; }
            set { _Voltage_Resolution_V = value; }
        } public double _Voltage_Resolution_V = .00001;        

        /// <summary>
        /// The attribute says 1, but the field starts at 10.0, so a new instance reports 10 A and a
        /// grid shows it as changed from the default.
        /// </summary>
        [DefaultValue(1)]
        public double Current_Range_A
        {
            get { return _Current_Range_A; }
            set { _Current_Range_A = value; }
        } public double _Current_Range_A = 10.0;

        [DefaultValue(.00001)]
        public double Current_Resolution_A
        {
            get { return _Current_Resolution_A; }
            set { _Current_Resolution_A = value; }
        } public double _Current_Resolution_A = .00001;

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
        public HP34401A()
        {
            
        }

        public override double Measure_Voltage()
        {
            // MEAS: VOLT: DC ? MAX|MIN, 100E-3, .00001
            GPIBVISA_Device.Write(SCPI.MEASURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.COLON + SCPI.DC + SCPI.QUESTION + " " + Voltage_Range_V + ", " + Voltage_Resolution_V);
            // Logged text repeats the command by hand; if the written command changes, this line
            // must change with it.
            Plugin.Log_Instrumentation("MEAS:VOLT:DC? " + Voltage_Range_V + ", " + Voltage_Resolution_V);
            string returned_reading = GPIBVISA_Device.ReadString();
            Plugin.Log_Instrumentation("Measured voltage: " + returned_reading);
            return double.Parse(returned_reading);
        }

        public override double Measure_Current()
        {
            // MEAS:CURR:DC? 1 , 0.00001
            GPIBVISA_Device.Write(SCPI.MEASURE + SCPI.COLON + SCPI.CURR + SCPI.COLON + SCPI.DC + SCPI.QUESTION + " " + Current_Range_A + ", " + Current_Resolution_A);
            Plugin.Log_Instrumentation("MEAS:CURR:DC? " + Current_Range_A + ", " + Current_Resolution_A);
            string returned_reading = GPIBVISA_Device.ReadString();
            Plugin.Log_Instrumentation("Measured current: " + returned_reading);
            return double.Parse(returned_reading);
        }

        /// <summary>
        /// Always false and hidden from the grid, so temperature readings are never asked of this
        /// meter.
        /// </summary>
        [Browsable(false)]
        [DefaultValue(false)]
        public override bool Is_Measuring_Temperature { get { return false; } }
    }
}
