/*
 * Simulates byte memory in a dictionary keyed by address, with no hardware behind it. Writes store
 * each byte. Reads return the stored byte, the power-on default or a random byte, depending on
 * Read_Mode, and store what they return. Optional inclusive bounds, set only by the four-argument
 * constructor, make accesses outside the range throw.
 */
using System;
using Com.Elbetec;

namespace CALTERIX.Memory {
	public class SimulatedMemoryDriver : IMemoryDriver {

		public enum ReadMode {
			DefaultOrLastReadOrWrite,
			RandomDataForFirstReadOnly,
			RandomDataWithConstantPowerOnDefault,
			RandomDataAlways
		}

		/// <summary>
		/// Public field, so the mode can change between reads while stored bytes stay.
		/// </summary>
		public ReadMode Read_Mode;

		private TIDictionary<UInt32, byte> Memory = new TIDictionary<UInt32, byte>();

		private byte Power_On_Default;

		/// <summary>
		/// Inclusive bounds; null means that side is unchecked, as with the two-argument
		/// constructor.
		/// </summary>
		private UInt32? Valid_Lower_Address;
		private UInt32? Valid_Upper_Address;

		private AutoSeedRandom Random = new AutoSeedRandom();


		public SimulatedMemoryDriver(ReadMode read_mode, UInt32 valid_lower_address, UInt32 valid_upper_address, byte power_on_default)
			: this(read_mode, power_on_default) {
			Valid_Lower_Address = valid_lower_address;
			Valid_Upper_Address = valid_upper_address;
		}

		public SimulatedMemoryDriver(ReadMode read_mode, byte power_on_default) {
			Read_Mode = read_mode;
			Power_On_Default = power_on_default;
		}
		
		public void Write(UInt32 address, byte[] data) {
			// Validates before storing anything, so a range with an out-of-range end writes
			// nothing.
			Validate_Address_Range(address, (UInt32) data.Length);
			for (int i = 0; i < data.Length; i++)
				this.Memory[(UInt32) (address + i)] = data[i];
			OnWroteMemory(address, data);
		}

		public byte[] Read(UInt32 address, UInt32 count) {
			Validate_Address_Range(address, count);
			byte[] bytes = new byte[count];
			for (int i = 0; i < count; i++) {
				UInt32 ad = (UInt32) (address + i);
				byte value;
				// Unwritten address: a random byte in RandomDataAlways and
				// RandomDataForFirstReadOnly, otherwise Power_On_Default. Known address: the
				// stored byte in DefaultOrLastReadOrWrite and RandomDataForFirstReadOnly,
				// otherwise a fresh random byte. So RandomDataWithConstantPowerOnDefault gives the
				// default once, then random bytes.
				if (!Memory.ContainsKey(ad)) {
					if ((Read_Mode == ReadMode.RandomDataAlways) || (Read_Mode == ReadMode.RandomDataForFirstReadOnly))
						value = Random_Byte();
					else
						value = this.Power_On_Default;
				}
				else {
					if ((Read_Mode == ReadMode.DefaultOrLastReadOrWrite) || (Read_Mode == ReadMode.RandomDataForFirstReadOnly))
						value = this.Memory[ad];
					else
						value = Random_Byte();
				}
				// Every byte read is stored, so in RandomDataForFirstReadOnly the first random
				// value repeats on later reads.
				this.Memory[ad] = value;
				bytes[i] = value;
			}
			OnReadMemory(address, bytes);
			return bytes;
		}

		#region Events
		public event EventHandler<ReadMemoryEventArgs> ReadMemory;
		public event EventHandler<WroteMemoryEventArgs> WroteMemory;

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

		/// <summary>
		/// Checking only the first and last address covers every address between them.
		/// </summary>
		private void Validate_Address_Range (UInt32 start_address, UInt32 count) {
			Validate_Address(start_address);
			Validate_Address(start_address + count - 1);
		}

		private void Validate_Address (UInt32 address) {
			if (Valid_Lower_Address != null && address < Valid_Lower_Address)
				throw new TIException("address 0x{:X} is outside of the memory address range, 0x{:X} through 0x{:X}", address, Valid_Lower_Address, Valid_Upper_Address);
			else if (Valid_Upper_Address != null && address > Valid_Upper_Address)
				throw new TIException("address 0x{:X} is outside of the memory address range, 0x{:X} through 0x{:X}", address, Valid_Lower_Address, Valid_Upper_Address);
		}
		
		private byte Random_Byte () {
			return this.Random.NextByte();
		}
	}
}
