using System;
using System.Collections.Generic;
using CALTERIX.Memory;

/*########################################################################################
 * this contains the byte buffers that get uploaded to or downloaded from the device (DUT)
 #######################################################################################*/

namespace CALTERIX.Memory
{
    public class DeviceMemory
	{
		#region members

		public event EventHandler<MemoryReadEventArgs>        MemoryRead        = null;
		public event EventHandler<MemoryWroteEventArgs>       MemoryWrote       = null;
		public event EventHandler<MemoryWritePendingEventArgs> MemoryWritePending = null;

		private TISortedDictionary<uint, MemoryByte>     Memory            = new TISortedDictionary<uint, MemoryByte>();
		private uint                                     _Highest_Address;  // need underscore because the property is uints
		private uint                                     _Lowest_Address;  // need underscore because the property is uints
		private IMemoryDriver                              _Driver;

		#endregion

		#region construction & destruction

		public DeviceMemory(IMemoryDriver driver)
		{
			_Driver = driver;

			Driver.WroteMemory += Driver_WroteMemory;
		}


		#endregion

		#region properties + visibilities for properties

		public uint                         Lowest_Address             { get { return _Lowest_Address; } }
		public uint                         Highest_Address            { get { return _Highest_Address; } }
		public uint                         Num_Bytes_In_Address_Range { get { return Highest_Address - Lowest_Address + 1; } }  // this is the whole memory header!
		public int                          Num_Byte_Objects           { get { return Memory.Count; } }  // how many byte objects do we have in the header
		public IMemoryDriver                  Driver                     { get { return _Driver; } }

		#endregion

		#region public Memory Driver functions

		public int Num_Write_Pending_Bytes(DirtyMode mode)
		{
			int num_write_pending = 0;
			foreach (MemoryByte memory_byte in Memory.Values)
			{
				if (memory_byte.Is_Dirty(mode))
					num_write_pending++;
			}
			return num_write_pending;
		}


        /// <summary>
        /// reads one byte from the internal cache
        /// if not yet present in the cache, it will be created, but it will not be read from the DUT
        /// </summary>
        /// <param name="address"></param>
        /// <returns></returns>
        public MemoryByte Byte(uint address)
		{		
			if (!Memory.ContainsKey(address))
			{
				MemoryByte new_memory_byte = new MemoryByte(this, address);
				if (Num_Byte_Objects==0)
				{
					_Lowest_Address  = address;
					_Highest_Address = address;
				}
				else
				{
					if (address < Lowest_Address)  _Lowest_Address = address;
					if (address > Highest_Address) _Highest_Address = address;
				}
				Memory[address] = new_memory_byte;

				return new_memory_byte;
			}
			return Memory[address];
		}

		public MemoryByteList Bytes(uint start_address, int num_bytes)
		{
			MemoryByteList list = new MemoryByteList();
			uint end_address = (uint) ((long) start_address + num_bytes - 1);
			for (ulong address = start_address; address <= end_address; address++)
				list.Bytes.Add(Byte((uint) address));
			return list;
		}

		/// <summary>
		/// reads from the DUT
		/// puts data into the cache
		/// this resets the Vacant state of all bytes read
		/// </summary>
		/// <param name="start_address"></param>
		/// <param name="num_bytes"></param>
		/// <param name="clear_byte_to_write"></param>
		public void Read(uint start_address, uint num_bytes, bool clear_byte_to_write)
		{
			byte[] data = Driver.Read(start_address, num_bytes);
			for (uint offset=0; offset<num_bytes; offset++)
			{
				uint         address     = start_address + offset;
				MemoryByte memory_byte = Byte(address);
				if (clear_byte_to_write)
					memory_byte._Byte_To_Write = null;
				memory_byte._Previous_Byte_Read = memory_byte._Byte_Read;
				memory_byte._Byte_Read          = data[offset];
				memory_byte._Time_Read          = DateTime.Now;
			}

			OnMemoryRead(start_address, num_bytes);
		}


        /// <summary>
        /// reads from the DUT
        /// puts data into the cache
        /// this resets the Vacant state of all bytes read
        /// </summary>
        /// <param name="memory_bytes"></param>
		public void Read(MemoryByteList memory_bytes, bool clear_byte_to_write)
		{
			if (memory_bytes.Num_Bytes == 0)
				return;

			// sort the bytes into adjacent contiguous chunks - and read as few chunks as possible
			// ie if they are not contiguous do not read the gaps - only the chunks
			// ie cluster them together

			// so this means point to start_address at the beginning of the chunk, and use num_bytes to keep track of how many bytes in the chunk by checking for vacancies in the list. A vacancy will mean a chunk complete
			MemoryByte[] sorted_bytes = memory_bytes.Bytes.ToArray();
			Array.Sort(sorted_bytes);

			uint? previous_address = null;
			uint  start_address = sorted_bytes[0].Address;
			foreach (MemoryByte memory_byte in sorted_bytes)
			{
				if (previous_address.HasValue && previous_address.Value != memory_byte.Address - 1)   // if we have a missing byte, we have a vacancy and a new chunk
				{   
					// finish the pending chunk
					Read(start_address, previous_address.Value - start_address + 1, clear_byte_to_write);
					// start a new chunk
					start_address = memory_byte.Address;
				}
				previous_address = memory_byte.Address;
			}

			// finish the pending chunk
			Read(start_address, previous_address.Value - start_address + 1, clear_byte_to_write);
		}


		public void Read(CMemoryMap.MemoryNodeList memory_nodes, bool leaf_nodes_only, bool clear_byte_to_write)
		{
			if (memory_nodes == null || memory_nodes.Length == 0)
				return;

			// copy the items and put into a sortable queue
			// so this means point to start_address at the beginning of the chunk, and use num_bytes to keep track of how many bytes in the chunk by checking for vacancies in the list. A vacancy will mean a chunk complete
			uint[] addresses = memory_nodes.Addresses(leaf_nodes_only);

			uint? previous_address = null;
			uint  start_address    = addresses[0];
			foreach (uint address in addresses)
			{
				if (previous_address.HasValue && previous_address.Value != address - 1)   // if we have a missing byte, we have a vacancy and a new chunk
				{   
					// finish the current chunk
					Read(start_address, previous_address.Value - start_address + 1, clear_byte_to_write);
					// start the new chunk
					start_address = address;
				}
				previous_address = address;
			}

			// finish the pending chunk
			Read(start_address, previous_address.Value - start_address + 1, clear_byte_to_write);
		}


        /// <summary>
		/// this is slower only because i put in a high level test to see if any data is in Dirty
		/// if time were an issue, put a high level function in to check
		/// but this nicely reverts to the above function for common uses
		/// </summary>
		/// <param name="mode"></param>
		public void Write(WriteMode mode, bool clear_byte_to_write)
		{
			if (Num_Byte_Objects != 0)  // if we have something to write
				Write(mode, Lowest_Address, Num_Bytes_In_Address_Range, clear_byte_to_write);
		}


        /// <summary>
		/// writes to the DUT
		/// </summary>
		/// <param name="mode"></param>
		public void Write(WriteMode mode, uint start_address, uint num_bytes, bool clear_byte_to_write)
		{
			// sort the bytes into adjacent contiguous chunks, and write as few chunks as possible
			// ie if they are not contiguous do not write the gaps - only the chunks
			// ie cluster them together

			// so this means point to start_address at the beginning of the chunk, and use num_bytes to keep track of how many bytes in the chunk by checking for vacancies in the list. A vacancy will mean a chunk complete
			MemoryByteList write_list = new MemoryByteList();

			MemoryByteList memory_bytes;
			FieldID field;
			switch (mode)
			{
				case WriteMode.ToWriteSetAndDiffers:
					memory_bytes = Dirty_Bytes(DirtyMode.ToWriteSetAndDiffers, start_address, num_bytes);
					field     = FieldID.ToWrite;
					break;
				case WriteMode.ToWriteSet:
					memory_bytes = Dirty_Bytes(DirtyMode.ToWriteSet, start_address, num_bytes);
					field     = FieldID.ToWrite;
					break;
				case WriteMode.Force:
					memory_bytes = Forced_Writes(start_address, num_bytes);
					field     = FieldID.ToWriteOrLastRead;
					break;
				default:
					throw new Exception("unknown WriteMode");
			}


			foreach (MemoryByte memory_byte in memory_bytes)
			{
				if ((write_list.Num_Bytes>0) && write_list.Bytes.Last.Address != memory_byte.Address - 1)   // if we have a missing byte, we have a vacancy and a new chunk
				{   
					Write(field, write_list, clear_byte_to_write);
					// start a new chunk
					write_list.Bytes.Clear();
				}
				write_list.Bytes.Add(memory_byte);
			}

			// finish the final chunk
			if (write_list.Num_Bytes > 0)				
				Write(field, write_list, clear_byte_to_write);
		}

        public MemoryByteList Dirty_Bytes(DirtyMode mode)
        {
            MemoryByteList list = new MemoryByteList();
            foreach (uint address in Memory.Keys)
            {
                if (Memory[address].Is_Dirty(mode))
                    list.Add(Memory[address]);
            }
            return list;
        }
        /// <summary>
		/// gets a memory byte list of all the updated (dirty and not yet uploaded) MemoryBytes
		/// </summary>
		/// <param name="mode"></param>
		/// <param name="start_address"></param>
		/// <param name="num_bytes"></param>
		public MemoryByteList Dirty_Bytes(DirtyMode mode, uint start_address, uint num_bytes)
		{
			MemoryByteList list = new MemoryByteList();

			uint end_address = start_address + num_bytes - 1;

			// construct a unique list of bytes that are updated
			TISortedDictionary<uint, bool> addresses = new TISortedDictionary<uint, bool>();
			foreach (uint address in Memory.Keys)
			{
				if ((address >= start_address) && (address <= end_address) && (Memory[address].Is_Dirty(mode)))
				{
					addresses[address] = true;
					if (Memory_Type(address) == CMemoryMap.MemoryType.Register)
					{
                        // registers are written as whole 32 bit words, so all 4 bytes of the word are included
						uint little_endian_base_address = (address/4)*4;
						addresses[little_endian_base_address    ] = true;
						addresses[little_endian_base_address + 1] = true;
						addresses[little_endian_base_address + 2] = true;
						addresses[little_endian_base_address + 3] = true;
					}
				}
			}

			// write it
			foreach (uint address in addresses.Keys)  // sorted keys
				list.Add(Byte(address));
			return list;
		}
        #endregion

		#region public helper functions

		/// <summary>
		/// this internal helper function is required because if you don't put in the 0x100000 offsets,
		/// leaveing the upper bits low, you will get a hardfault
		/// </summary>
		/// <param name="address"></param>
		/// <returns></returns>
		public CMemoryMap.MemoryType Memory_Type(uint address)
		{
			if (address >= 0xFFF00000)
				return CMemoryMap.MemoryType.Register;
			return CMemoryMap.MemoryType.RAM;
		}

		public void Set_Pending(string nullable_hex_string, uint target_address)
		{
			byte?[] nullable_bytes = BitUtils.Parse_Nullable_Hex_Bytes(nullable_hex_string, false, false);
			Set_Pending(nullable_bytes, target_address);
		}

		public void Set_Pending(byte?[] data, uint target_address)
		{
			for (uint offset = 0; offset < data.Length; offset++)
				if (data[offset].HasValue)
					Byte(target_address+offset).Byte_To_Write = data[offset];
		}

		public void Set_Pending(byte[] data, uint target_address)
		{
			for (uint offset = 0; offset < data.Length; offset++)
					Byte(target_address+offset).Byte_To_Write = data[offset];
		}

		#endregion

		#region ugly internals

		private void Driver_WroteMemory(object sender, WroteMemoryEventArgs e)
		{
			int offset = 0;
			for (ulong address = e.Start_Address; address <= e.End_Address; address++)
			{
				MemoryByte memory_byte = Byte((uint) address);
				memory_byte._Time_Wrote = DateTime.Now;
				memory_byte._Byte_Wrote = e.Data[offset++];
			}
			OnMemoryWrote(e.Start_Address, e.Length);
		}

		private void Write(FieldID write_mode, MemoryByteList memory_bytes, bool clear_byte_to_write)
		{
			FieldID field = (write_mode == FieldID.ToWrite) ? FieldID.ToWriteOrLastRead : write_mode;
			byte[] data = memory_bytes.To_Byte_Array(field);
			if (data == null)
			{
				Read(memory_bytes, false);
				data = memory_bytes.To_Byte_Array(field);
			}
			Driver.Write(memory_bytes.Bytes.First.Address, data);
			Read(memory_bytes.Bytes.First.Address, memory_bytes.Num_Bytes, true);
		}

		protected virtual void OnMemoryWrote(uint start_address, uint length)
		{
			EventHandler<MemoryWroteEventArgs> handler = MemoryWrote;
			if (handler != null)
				handler(this, new MemoryWroteEventArgs(start_address, length));
		}

		protected virtual void OnMemoryRead(uint start_address, uint length)
		{
			EventHandler<MemoryReadEventArgs> handler = MemoryRead;
			if (handler != null)
				handler(this, new MemoryReadEventArgs(start_address, length));
		}

		internal virtual void OnMemoryWritePending(uint start_address, uint length)
		{
			EventHandler<MemoryWritePendingEventArgs> handler = MemoryWritePending;
			if (handler != null)
				handler(this, new MemoryWritePendingEventArgs(start_address, length));
		}

		private MemoryByteList Forced_Writes(uint start_address, uint num_bytes)
		{
			MemoryByteList list = new MemoryByteList();
			ulong end_address = start_address + num_bytes - 1;
			for (ulong index = start_address; index <= end_address; index++)
			{
				uint address = (uint) index;
				MemoryByte memory_byte = Memory.Value_Or(address, null);
				if (memory_byte == null || (!memory_byte.Byte_Read.HasValue && !memory_byte.Byte_To_Write.HasValue))
					throw new TIException("can not force write address 0x{:X8}: this address has never been read or a Byte_To_Write has not been set", address);
				list.Add(memory_byte);
			}
			return list;
		}

		#region event args

		public class MemoryReadWriteEventArgsBase : EventArgs
		{
			public uint Start_Address;
			public uint End_Address   { get { return Start_Address + Length - 1; } }
			public uint Length;

			public MemoryReadWriteEventArgsBase(uint start_address, uint length)
			{
				Start_Address = start_address;
				Length        = length;
			}
		}

		public class MemoryReadEventArgs : MemoryReadWriteEventArgsBase
		{
			public MemoryReadEventArgs(uint start_address, uint length)
				: base(start_address, length)
			{}
		}

		public class MemoryWroteEventArgs : MemoryReadWriteEventArgsBase
		{
			public MemoryWroteEventArgs(uint start_address, uint length)
				: base(start_address, length)
			{}
		}

		public class MemoryWritePendingEventArgs : MemoryReadWriteEventArgsBase
		{
			public MemoryWritePendingEventArgs(uint start_address, uint length)
				: base(start_address, length)
			{}
		}

		#endregion

		public class MemoryByteList : IList<MemoryByte>
		{
			#region public members

			private TIList<MemoryByte> _Bytes = new TIList<MemoryByte>();

			#endregion

			#region public properties + visibilities

			public TIList<MemoryByte> Bytes { get { return _Bytes; } }
			public uint              Num_Bytes        { get { return (uint) Bytes.Length; } }
			public bool              Is_Read_Update   { get { foreach (MemoryByte memory_byte in this) if (memory_byte.Is_Read_Update) return true; return false; } }
			public bool              Is_Unread        { get { foreach (MemoryByte memory_byte in this) if (memory_byte.Byte_Read == null) return true; return false; } }
			public MemoryByte this[int index]
			{
				get { return Bytes[index]; }
				set { throw new Exception("Read-only. MemoryByte objects are created for you automatically for each address. They are cached and used for the lifetime of a DeviceMemory instance."); }
			}
			public uint Start_Address
			{
				get
				{
					if (Num_Bytes == 0)
						throw new Exception("no bytes defined yet in this memory segment");
					return Bytes[0].Address;
				}
			}

			#endregion

			#region public helper functions

			public byte?[] To_Nullable_Byte_Array(FieldID field)
			{
				byte?[] nullables = new byte?[Bytes.Length];
				for (int offset = 0; offset < Bytes.Length; offset++)
				{
					byte? value = this[offset].Field(field);
					nullables[offset] = value;
				}
				return nullables;
			}

			public byte[] To_Byte_Array(FieldID field)
			{
				byte[] data = new byte[Bytes.Length];
				for (int offset = 0; offset < Bytes.Length; offset++)
				{
					byte? value = this[offset].Field(field);
					if (value == null)
						return null;
					data[offset] = (byte) value;
				}
				return data;
			}

			public void Set_To_Write(byte[] data)
			{
				if (data.Length != Num_Bytes)
					throw new TIException("you passed a {} byte wide array, but this memory segment holds {} bytes", data.Length, Num_Bytes);
				for (int offset = 0; offset < Bytes.Length; offset++)
					Bytes[offset]._Byte_To_Write = data[offset];
				Bytes[0].Memory.OnMemoryWritePending(Start_Address, Num_Bytes);  // fire the whole damn event just once, because we're a segment
			}
			public bool Is_Dirty() { return Is_Dirty(DirtyMode.ToWriteSet); }
			public bool Is_Dirty(DirtyMode mode)
			{
				foreach (MemoryByte memory_byte in this)
					if (memory_byte.Is_Dirty(mode))
						return true;
				return false;
			}

			public string To_Formatted_String(FieldID field, HexFormat format)
			{
				return BitUtils.Format_Hex(format, To_Nullable_Byte_Array(field));
			}

			public string To_Formatted_String(FieldID field)
			{
				return BitUtils.Format_Hex(HexFormat.CoderUpper, To_Nullable_Byte_Array(field));
			}

			#endregion

			#region IList<MemoryByte> Members

			public void Add(MemoryByte memory_byte)                                                 { Bytes.Add(memory_byte); }
			int IList<MemoryByte>.IndexOf(MemoryByte item)                                            { return Bytes.IndexOf(item); }
			void IList<MemoryByte>.Insert(int index, MemoryByte item)                                 { Bytes.Insert(index, item); }
			void IList<MemoryByte>.RemoveAt(int index)                                              { Bytes.RemoveAt(index); }

			#endregion

			#region ICollection<MemoryByte> Members

			void ICollection<MemoryByte>.Add(MemoryByte item)                                         { Bytes.Add(item); }
			void ICollection<MemoryByte>.Clear() { Bytes.Clear(); }
			bool ICollection<MemoryByte>.Contains(MemoryByte item)                                    { return Bytes.Contains(item); }
			void ICollection<MemoryByte>.CopyTo(MemoryByte[] array, int arrayIndex)                   { Bytes.CopyTo(array, arrayIndex); }
			int ICollection<MemoryByte>.Count                                                         { get { return Bytes.Count; } }
			bool ICollection<MemoryByte>.IsReadOnly                                                   { get { return false; } }
			bool ICollection<MemoryByte>.Remove(MemoryByte item)                                      { return ((List<MemoryByte>) Bytes).Remove(item); }

			#endregion

			#region IEnumerable<MemoryByte> Members

			IEnumerator<MemoryByte> IEnumerable<MemoryByte>.GetEnumerator()                           { return Bytes.GetEnumerator();}

			#endregion

			#region IEnumerable Members

			System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()             { return Bytes.GetEnumerator(); }

			#endregion
		}

		public enum FieldID
		{
			Read,
			PreviousRead,
			PreviousReadOrRead,
			Wrote,
			ToWrite,
			ToWriteOrLastRead
		}

		// this is the item that holds each memory byte
		public class MemoryByte : IComparable<MemoryByte>
		{
			#region members

			private DeviceMemory _Memory;
			private uint            _Address;   // the memory address
			internal byte?        _Byte_To_Write;
			internal byte?        _Byte_Read;
			internal byte?        _Previous_Byte_Read;
			internal byte?        _Byte_Wrote;
			internal DateTime     _Time_Read;
			internal DateTime     _Time_Wrote;

			#endregion

			#region properties + visibilities

			public DeviceMemory   Memory           { get { return _Memory; } }
			public uint            Address          { get { return _Address; } }
			public byte?           Byte_Read        { get { return  _Byte_Read; } }
			public byte?           Previous_Byte_Read { get { return _Previous_Byte_Read; } }
			public byte?           Byte_Wrote       { get { return  _Byte_Wrote; } }
			public byte?           Byte_To_Write    { get { return _Byte_To_Write;  } set { _Byte_To_Write = value; Memory.OnMemoryWritePending(Address, 1); }}
			public DateTime?       Time_Read        { get { return _Time_Read; } }
			public DateTime?       Time_Wrote       { get { return _Time_Wrote; } }
			public bool            Is_Read_Update   { get { return  (Byte_Read != null) && (Previous_Byte_Read != null) && ((int?)Byte_Read != (int?)Previous_Byte_Read); } }

			#endregion

			#region construction/destruction

			public MemoryByte()
			{}

			internal MemoryByte(DeviceMemory memory, uint address)
			{
				_Memory = memory;
				_Address = address;
			}

			#endregion

			#region public helper functions

			public byte? Field(FieldID field)
			{
				switch (field) 
				{
					case FieldID.Read : 
						return Byte_Read;
					case FieldID.PreviousRead : 
						return Previous_Byte_Read;
					case FieldID.PreviousReadOrRead : 
						if (Previous_Byte_Read != null)
							return Previous_Byte_Read;
						return Byte_Read;							
					case FieldID.Wrote : 
						return Byte_Wrote;
					case FieldID.ToWrite : 
						return Byte_To_Write;
					case FieldID.ToWriteOrLastRead :
						if (Byte_To_Write == null)
							return Byte_Read;
						return Byte_To_Write;
					default:
						throw new Exception("unknown FieldID");
				}
			}

			public bool Is_Dirty() { return Is_Dirty(DirtyMode.ToWriteSet); }
			public bool Is_Dirty(DirtyMode mode)
			{
				if (mode == DirtyMode.ToWriteSet)
					return (Byte_To_Write != null); // always considered dirty if we're an output to write

				// otherwise it is dirty only if it is set to write and the data differs from the last read
				// if not defined to write then ignore this MemoryByte
				return ((Byte_To_Write != null) && ((int?) Byte_To_Write != (int?) Byte_Read)); // treat int? null as its own value so the check for different will succeed
			}

			public int CompareTo(MemoryByte other)
			{
				return Address.CompareTo(other.Address);
			}

			#endregion
		}

		#endregion
	}
}
