/*
 * Event data for a block of bytes read from or written to a device address range; the base keeps
 * the start, the inclusive end and the bytes, and each subclass only supplies its log message.
 */
using System;

namespace CALTERIX.Memory
{
	public abstract class MemoryDriverEventArgsBase : EventArgs
	{
		public uint    Start_Address;
		public uint    End_Address;
		public byte[]  Data;

		public abstract string Message
		{ get; }

		/// <summary>
		/// Computed from Data, so reassigning Data changes Length but leaves End_Address stale.
		/// </summary>
		public uint Length             { get { return (uint) Data.Length; } }

		public MemoryDriverEventArgsBase(uint start_address, byte[] data)
		{
			Start_Address = start_address;
			// The end is inclusive: start 0x1000 with 4 bytes gives 0x1003.
			End_Address   = (uint) (Start_Address + data.Length - 1);
			Data          = data;
		}
	}

	public class WroteMemoryEventArgs : MemoryDriverEventArgsBase
	{
		public override string Message { get { return StringUtils.Format("0x{:X8}: wrote {} byte(s) {}", Start_Address, Length, BitUtils.Format_Hex(Data));} }
		public WroteMemoryEventArgs(uint start_address, byte[] data) : base(start_address, data)
		{
		}
	}

	public class ReadMemoryEventArgs : MemoryDriverEventArgsBase
	{
		public override string Message { get { return StringUtils.Format("0x{:X8}: read  {} byte(s) {}", Start_Address, Length, BitUtils.Format_Hex(Data));} }
		public ReadMemoryEventArgs(uint start_address, byte[] data) : base(start_address, data)
		{
		}
	}
}
