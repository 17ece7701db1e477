// Stands in for the NI-VISA / NI-488.2 message-based session the host opens on a GPIB address
// (VISA resource GPIB<board>::<address>::INSTR). Instead of a GPIB board it reaches the simulated
// instrument that SimulatedBench places at that address.
using System;
using System.IO;
using CALTERIX.Factory.Core.Instrumentation.Simulation;

namespace CALTERIX.Factory.Core.Instrumentation
{
    public class GPIBVisaSession
    {
        private readonly SimulatedInstrument instrument;

        public string Resource_Name { get; }

        public GPIBVisaSession(int board_address, int device_address)
        {
            Resource_Name = "GPIB" + board_address + "::" + device_address + "::INSTR";
            if (!SimulatedBench.Instruments.TryGetValue(device_address, out instrument))
                throw new IOException(Resource_Name + ": no instrument answers at this address.");
        }

        public void Write(string message)
        {
            if (message == null) throw new ArgumentNullException(nameof(message));
            instrument.Receive(message);
        }

        /// <summary>Reads the instrument's next reply; like a VISA read, it times out when none is pending.</summary>
        public string ReadString()
        {
            string reply = instrument.Next_Reply();
            if (reply == null) throw new TimeoutException(Resource_Name + ": read timed out, the instrument has nothing to send.");
            return reply;
        }
    }
}
