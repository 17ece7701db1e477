// Stands in for the factory host SDK's base class of GPIB/VISA instruments
// (CALTERIX.Factory.Core.Instrumentation.GPIBVisaInstrumentationDevice): opens the session on a
// board and address and names the instrument.
namespace CALTERIX.Factory.Core.Instrumentation
{
    public abstract class GPIBVisaInstrumentationDevice
    {
        protected GPIBVisaSession GPIBVISA_Device;

        public void Initialize_Device(int board_address, int device_address)
        {
            GPIBVISA_Device = new GPIBVisaSession(board_address, device_address);
        }

        /// <summary>The instrument's own identification (IEEE 488.2 *IDN?).</summary>
        public virtual string Instrument_Name()
        {
            GPIBVISA_Device.Write("*IDN?");
            return GPIBVISA_Device.ReadString();
        }
    }
}
