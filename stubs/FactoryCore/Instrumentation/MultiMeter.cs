// Stands in for the factory host SDK's multimeter base class
// (CALTERIX.Factory.Core.Instrumentation.MultiMeter).
namespace CALTERIX.Factory.Core.Instrumentation
{
    public abstract class MultiMeter : GPIBVisaInstrumentationDevice
    {
        public abstract double Measure_Voltage();
        public abstract double Measure_Current();

        /// <summary>Meters that measure temperature override this; the others say so when asked.</summary>
        public virtual double Measure_Temperature()
        {
            throw new FactoryInstrumentationException(GetType().Name + " does not measure temperature.");
        }

        public virtual bool Is_Measuring_Temperature { get { return true; } }
    }
}
