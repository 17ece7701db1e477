// Stands in for the factory host SDK's electronic load base class
// (CALTERIX.Factory.Core.Instrumentation.Load).
namespace CALTERIX.Factory.Core.Instrumentation
{
    public abstract class Load : GPIBVisaInstrumentationDevice
    {
        /// <summary>The load channel every operation applies to (channels count from 1).</summary>
        public int Channel { get; set; } = 1;

        public abstract double Measure_Voltage();
        public abstract double Measure_Current();
        public abstract void Activate_Load();
        public abstract void Deactivate_Load();
        public abstract void Set_Load_Current(bool level_low, double current);
        public abstract void Configure_Load(double CCLow, double CCHigh, double rise_time, double fall_time);
        public abstract void Configure_Load_Voltage(double voltage_on, bool voltage_range_high, bool voltage_latch_on);
        public abstract void Set_Load_Current_Mode(bool low, bool dynamic);
    }
}
