/*
 * Contract for reading and writing byte arrays at 32-bit addresses, raising read and write events.
 */
using System;

namespace CALTERIX.Memory {
	public interface IMemoryDriver {
		
		event EventHandler<ReadMemoryEventArgs> ReadMemory;
		event EventHandler<WroteMemoryEventArgs> WroteMemory;

		void Write(UInt32 address, Byte[] data);

		Byte[] Read(UInt32 address, UInt32 count);
	}
}
