using System;
using CALTERIX.Comm;

namespace CALTERIX.Memory
{
    /// <summary>
    /// A simulated device for building proof of concept demos and debugging
    /// SoftwareSuites.
    /// </summary>
    public class SimulatedDeviceMemory : DeviceMemory
    {
        /// <summary>
        /// See SimulatedMemoryDriver.ReadMode for details.
        /// </summary>
        /// <param name="valid_lower_address">SimulatedDeviceMemory.MemoryNode also checks
        /// for valid read/write. valid_lower_address makes the demo more realistic.</param>
        /// <param name="valid_upper_address">SimulatedDeviceMemory.MemoryNode also checks
        /// for valid read/write. valid_upper_address makes the demo more realistic.</param>
        public SimulatedDeviceMemory(SimulatedMemoryDriver.ReadMode read_mode,
            UInt32 valid_lower_address, UInt32 valid_upper_address,
            Byte power_on_default) : base(new SimulatedMemoryDriver(read_mode,
            valid_lower_address, valid_upper_address, power_on_default))
        {
        }

        /// <summary>
        /// See SimulatedMemoryDriver.ReadMode for details.
        /// </summary>
        public SimulatedDeviceMemory(SimulatedMemoryDriver.ReadMode read_mode,
            Byte power_on_default)
            : base(new SimulatedMemoryDriver(read_mode, power_on_default))
        {
        }
    }
}
