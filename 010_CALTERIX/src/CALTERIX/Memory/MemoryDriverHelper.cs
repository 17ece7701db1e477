/*
 * Splits a read or write of any length into 1-, 2-, 4-, 8- and 16-byte transfers, picking the
 * sizes by address alignment. Subclasses do the device work through the abstract _Read_* and
 * _Write_* hooks. Public Read and Write both go through the recursive Read_Or_Write, and each
 * transfer passes a protected wrapper that logs and raises ReadMemory or WroteMemory. Read pieces
 * gather in the Read_Data field, which Read creates before splitting and clears afterwards, so
 * concurrent Read calls on one instance would share it.
 */
using System;
using Com.Elbetec;

namespace CALTERIX.Memory {
	public abstract class MemoryDriverHelper {

		/// <summary>
		/// Static, so switching it on logs for every driver instance in the process.
		/// </summary>
		public static Boolean Enable_Logging = false;

		/// <summary>
		/// One logger for all instances; it receives Debug messages only while Enable_Logging is
		/// set.
		/// </summary>
		protected static Logger Log = new Logger();

		/// <summary>
		/// Collects the pieces of one Read call and is non-null only inside Read; the Do_Read_*
		/// methods dereference it and throw if it is null.
		/// </summary>
		private EepromData Read_Data;

		#region Abstract IMemoryDriver functions
		protected abstract void _Write_Byte (UInt32 address, byte data);
		protected abstract void _Write_2_Bytes (UInt32 address, byte[] data);
		protected abstract void _Write_4_Bytes (UInt32 address, byte[] data);
		protected abstract void _Write_8_Bytes (UInt32 address, byte[] data);
		protected abstract void _Write_16_Bytes (UInt32 address, byte[] data);


		protected abstract byte _Read_Byte (UInt32 address);
		protected abstract byte[] _Read_2_Bytes (UInt32 address);
		protected abstract byte[] _Read_4_Bytes (UInt32 address);
		protected abstract byte[] _Read_8_Bytes (UInt32 address);
		protected abstract byte[] _Read_16_Bytes (UInt32 address);
		#endregion

		#region Eventss
		public event EventHandler<ReadMemoryEventArgs> ReadMemory;
		public event EventHandler<WroteMemoryEventArgs> WroteMemory;
		#endregion


		/// <summary>
		/// Splits the request through Read_Or_Write, then cuts address through address + length - 1
		/// out of the collected pieces. Example: 6 bytes at 0x100 are read as 4 bytes at 0x100 and
		/// 2 at 0x104, then joined back into 6.
		/// </summary>
		public Byte[] Read (UInt32 address, Int32 length) {
			Read_Data = new EepromData();
			Read_Or_Write(Mode.Read, address, null, 0, length);
			Byte[] b = Read_Data.Block_Range(address, (UInt32) (address + length - 1), null);
			// Cleared so the collector does not outlive the call.
			Read_Data = null;
			return b;
		}

		/// <summary>
		/// Writes length bytes of data from start_i onward; data must hold start_i + length bytes
		/// or Read_Or_Write throws.
		/// </summary>
		public void Write (UInt32 address, byte[] data, Int32 start_i, Int32 length) {
			Read_Or_Write(Mode.Write, address, data, start_i, length);
		}

		#region Private functions
		/// <summary>
		/// Unlike the multi-byte writes, it tests WroteMemory itself; OnWroteMemory also checks for
		/// handlers, so this test only skips building the one-byte array.
		/// </summary>
		protected void Write_Byte (UInt32 address, byte data) {
			if (Enable_Logging)
				Log.Debug("Addr: 0x{:X} Write Byte 0x{:X2}", address, data);
			_Write_Byte(address, data);
			if (WroteMemory != null)
				OnWroteMemory(address, new Byte[] { data });
		}

		/// <summary>
		/// Direction for Read_Or_Write; in Read mode the data argument is never indexed and may be
		/// null.
		/// </summary>
		private enum Mode {
			Read,
			Write
		}

		/// <summary>
		/// Each multi-byte write throws unless the array has exactly its size, before logging or
		/// touching the device.
		/// </summary>
		protected void Write_2_Bytes (UInt32 address, byte[] data) {
			if (data.Length != 2)
				throw new Exception("must pass 2 bytes");

			Log_Write(address, data);
			_Write_2_Bytes(address, data);

			OnWroteMemory(address, data);
		}

		protected void Write_4_Bytes (UInt32 address, byte[] data) {
			if (data.Length != 4)
				throw new Exception("must pass 4 bytes");

			Log_Write(address, data);
			_Write_4_Bytes(address, data);

			OnWroteMemory(address, data);
		}

		protected void Write_8_Bytes (UInt32 address, byte[] data) {
			if (data.Length != 8)
				throw new Exception("must pass 8 bytes");

			Log_Write(address, data);
			_Write_8_Bytes(address, data);

			OnWroteMemory(address, data);
		}

		protected void Write_16_Bytes (UInt32 address, byte[] data) {
			if (data.Length != 16)
				throw new Exception("must pass 16 bytes");

			Log_Write(address, data);
			_Write_16_Bytes(address, data);

			OnWroteMemory(address, data);
		}

		/// <summary>
		/// No Post_Read here, because the hook returns a single byte rather than an array whose
		/// length could be wrong.
		/// </summary>
		protected byte Read_Byte (UInt32 address) {
			byte data = _Read_Byte(address);
			if (Enable_Logging)
				Log.Debug("Addr: 0x{:X} Read Byte returned 0x{:X2}", address, data);
			if (ReadMemory != null)
				OnReadMemory(address, new byte[] { data });
			return data;
		}

		/// <summary>
		/// Post_Read checks that the hook returned exactly the requested count before ReadMemory is
		/// raised.
		/// </summary>
		protected Byte[] Read_2_Bytes (UInt32 address) {
			Byte[] data = _Read_2_Bytes(address);
			Post_Read(address, 2, data);
			OnReadMemory(address, data);
			return data;
		}

		protected Byte[] Read_4_Bytes (UInt32 address) {
			Byte[] data = _Read_4_Bytes(address);
			Post_Read(address, 4, data);
			OnReadMemory(address, data);
			return data;
		}

		protected Byte[] Read_8_Bytes (UInt32 address) {
			Byte[] data = _Read_8_Bytes(address);
			Post_Read(address, 8, data);
			OnReadMemory(address, data);
			return data;
		}

		protected Byte[] Read_16_Bytes (UInt32 address) {
			Byte[] data = _Read_16_Bytes(address);
			Post_Read(address, 16, data);
			OnReadMemory(address, data);
			return data;
		}

		/// <summary>
		/// Stores the piece keyed by its start address so Read can put the pieces back together.
		/// </summary>
		private void Do_Read_Byte (UInt32 address) {
			Read_Data.Add(address, new Byte[] { Read_Byte(address) });
		}

		private void Do_Read_2_Bytes (UInt32 address) {
			Read_Data.Add(address, Read_2_Bytes(address));
		}

		private void Do_Read_4_Bytes (UInt32 address) {
			Read_Data.Add(address, Read_4_Bytes(address));
		}

		private void Do_Read_8_Bytes (UInt32 address) {
			Read_Data.Add(address, Read_8_Bytes(address));
		}

		private void Do_Read_16_Bytes (UInt32 address) {
			Read_Data.Add(address, Read_16_Bytes(address));
		}

		/// <summary>
		/// Uses everything from start_i to the end of data, so data must be non-null even in Read
		/// mode.
		/// </summary>
		private void Read_Or_Write (Mode mode, UInt32 address, byte[] data, Int32 start_i) {
			Read_Or_Write(mode, address, data, start_i, data.Length - start_i);
		}

		/// <summary>
		/// Recursive splitter. Lengths 1 and 3 go byte by byte, 2 uses one 2-byte transfer only at
		/// an even address, and exactly 8 needs 4-byte alignment. Any other length first moves
		/// single bytes up to the next 4-byte boundary, then uses 16-byte and 4-byte transfers and
		/// recurses on the remainder. So an unaligned 8-byte request throws while a 7- or 9-byte
		/// one is split.
		/// </summary>
		private void Read_Or_Write (Mode mode, UInt32 address, byte[] data, Int32 start_i, Int32 length) {

			if ((mode == Mode.Write) && (data == null))
				throw new Exception("can not write null block");

			// Recursion never passes zero for positive input: remainders are guarded by > tests,
			// and the alignment step runs only for lengths of at least 4, which exceed the at most
			// 3 bytes it moves.
			if (length == 0)
				throw new TIException("can not {} zero length data", mode.ToString().ToLower());

			// Bounds check for writes only, since reads never index data.
			if ((mode == Mode.Write) && (start_i + length > data.Length))
				throw new Exception("start_i + length > data.Length");

			if (length == 1) {
				if (mode == Mode.Write)
					Write_Byte(address, data[start_i]);
				else
					Do_Read_Byte(address);
			}

			else if (length == 2) {
				// Example: 2 bytes at 0x101 fall to single-byte transfers at 0x101 and 0x102.
				if (address % 2 == 0) {
					if (mode == Mode.Write) {
						Write_2_Bytes(address, new byte[] { data[start_i], data[start_i + 1] });
					}
					else
						Do_Read_2_Bytes(address);
				}
				else {
					if (mode == Mode.Write) {
						Write_Byte(address, data[start_i]);
						Write_Byte(address + 1, data[start_i + 1]);
					}
					else {
						Do_Read_Byte(address);
						Do_Read_Byte(address + 1);
					}
				}
			}

			else if (length == 3) {
				if (mode == Mode.Write) {
					Write_Byte(address, data[start_i]);
					Write_Byte(address + 1, data[start_i + 1]);
					Write_Byte(address + 2, data[start_i + 2]);
				}
				else {
					Do_Read_Byte(address);
					Do_Read_Byte(address + 1);
					Do_Read_Byte(address + 2);
				}
			}
			else if (length == 8) {
				// Exactly 8 bytes always become one 8-byte transfer, so a misaligned address
				// throws instead of being split.
				if ((address) % 4 != 0)
					throw new TIException("64-bit variables must be aligned on 4 byte address boundires; address 0x{:X} is not supported", address);
				if (mode == Mode.Write) {
					// Copied into a fresh array because Write_8_Bytes demands exactly 8 elements.
					byte[] d = new byte[8];
					for (int i = 0; i < d.Length; i++)
						d[i] = data[start_i + i];
					Write_8_Bytes(address, d);
				}
				else
					Do_Read_8_Bytes(address);
			}
			else {
				// Example: 10 bytes at 0x102 move single bytes at 0x102 and 0x103, then recurse
				// with 8 bytes at 0x104, which takes the length == 8 branch.
				if (address % 4 != 0) {
					Int32 bytes_to_write = 4 - (Int32) (address % 4);
					for (UInt32 i = 0; i < bytes_to_write; i++) {
						if (mode == Mode.Write)
							Write_Byte(address + i, data[i + start_i]);
						else
							Do_Read_Byte(address + i);
					}
					Read_Or_Write(mode, (UInt32) (address + bytes_to_write), data, start_i + bytes_to_write, length - bytes_to_write);
				}
				else {
					// Example: 20 bytes at 0x200 become 16 bytes at 0x200 and then 4 bytes at
					// 0x210 through recursion.
					if (length >= 16) {
						if (mode == Mode.Write) {
							byte[] d = new byte[16];
							for (int i = 0; i < d.Length; i++)
								d[i] = data[start_i + i];
							Write_16_Bytes(address, d);
						}
						else
							Do_Read_16_Bytes(address);
						if (length > 16)
							Read_Or_Write(mode, address + 16, data, start_i + 16, length - 16);
					}
					else if (length >= 12) {
						// 12 to 15 bytes: three recursive 4-byte calls, then a 1 to 3 byte tail
						// handled by the small-length branches.
						Read_Or_Write(mode, address, data, start_i, 4);
						Read_Or_Write(mode, address + 4, data, start_i + 4, 4);
						Read_Or_Write(mode, address + 8, data, start_i + 8, 4);
						if (length > 12)
							Read_Or_Write(mode, address + 12, data, start_i + 12, length - 12);
					}
					else if (length >= 8) {
						// Reached only for 9 to 11 bytes, since exactly 8 takes the branch above.
						Read_Or_Write(mode, address, data, start_i, 4);
						Read_Or_Write(mode, address + 4, data, start_i + 4, 4);
						if (length > 8)
							Read_Or_Write(mode, address + 8, data, start_i + 8, length - 8);
					}
					else if (length >= 4) {
						// 4 to 7 bytes: one 4-byte transfer, then the tail; at address + 4 a
						// 2-byte tail is even-aligned and goes as one 2-byte transfer.
						if (mode == Mode.Write)
							Write_4_Bytes(address, new byte[] { data[start_i], data[start_i + 1], data[start_i + 2], data[start_i + 3] });
						else
							Do_Read_4_Bytes(address);
						if (length > 4)
							Read_Or_Write(mode, address + 4, data, start_i + 4, length - 4);
					}
					else {
						throw new Exception("should never get here");
					}
				}
			}
		}

		/// <summary>
		/// The hex text is built only when logging is on.
		/// </summary>
		private void Log_Write (UInt32 address, byte[] data) {
			if (Enable_Logging)
				Log.Debug("Addr: 0x{:X} Write {} Bytes {}", address, data.Length, BitUtils.Format_Hex(data));
		}

		/// <summary>
		/// Stops a short or long subclass read from reaching Read_Data; logging happens only after
		/// the count matches.
		/// </summary>
		private void Post_Read (UInt32 address, Int32 expected_length, byte[] data) {
			if (data.Length != expected_length)
				throw new TIException("expected read to return {} bytes, but it returned {}", expected_length, data.Length);
			Log_Read(address, data);
		}

		private void Log_Read (UInt32 address, byte[] data) {
			if (Enable_Logging)
				Log.Debug("Addr: 0x{:X} Read {} Bytes returned {}", address, data.Length, BitUtils.Format_Hex(data));
		}
		#endregion

		#region Events
		/// <summary>
		/// Copies the delegate to a local so a handler removed between the null check and the call
		/// cannot cause a null invocation.
		/// </summary>
		protected virtual void OnReadMemory (UInt32 address, Byte[] data) {
			EventHandler<ReadMemoryEventArgs> handler = ReadMemory;
			if (handler != null) {
				ReadMemoryEventArgs e = new ReadMemoryEventArgs(address, data);
				handler(this, e);
			}
		}

		protected virtual void OnWroteMemory (UInt32 address, Byte[] data) {
			EventHandler<WroteMemoryEventArgs> handler = WroteMemory;
			if (handler != null) {
				WroteMemoryEventArgs e = new WroteMemoryEventArgs(address, data);
				handler(this, e);
			}
		}
		#endregion
	}
}
