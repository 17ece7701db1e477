// Stands in for the factory host SDK's DC source base class
// (CALTERIX.Factory.Core.Instrumentation.DCsource).
namespace CALTERIX.Factory.Core.Instrumentation
{
    public abstract class DCsource : GPIBVisaInstrumentationDevice
    {
        public abstract void Set_Power(double input_voltage_V, double input_current_A);
        public abstract double Measure_Voltage();
        public abstract double Measure_Current();
        public abstract void Turn_Output_On(bool turn_on);
    }
}
