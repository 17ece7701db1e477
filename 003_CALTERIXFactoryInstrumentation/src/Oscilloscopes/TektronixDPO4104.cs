using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;

namespace CALTERIX.Factory.Instrumentation.Oscilloscopes
{
    /// <summary>
    /// Bus device with no commands of its own yet; everything it offers comes from the base class.
    /// </summary>
    public class TektronixDPO4104 : GPIBVisaInstrumentationDevice
    {
        /// <summary>
        /// default constructor for instantiating a Tektronix DPO 4104 oscilloscope.
        /// 
        /// Oscilliscope can measure 6 bus signals, 4 input channels, and up to 10 math functions.
        /// 
        /// </summary>
        public TektronixDPO4104()
        {
            
        }
    }
}
