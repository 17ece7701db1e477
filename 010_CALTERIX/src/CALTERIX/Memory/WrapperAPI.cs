using System;
using System.ComponentModel;

namespace CALTERIX.Memory
{
	/// <summary>
	/// API wrapper class for CMemoryMap and its members. This allows a
	/// distinction of computed properties (e.g. those starting with Get_, Find_,
	/// and Format_) from what properties should represent.
	/// 
	/// All properties in this class represent properties whose values are
	/// reasonable without computation.
	/// </summary>
	public class WrapperAPI
	{
		/// <summary>
		/// A wrapper API for MemoryNode and all classes that inherit from it
		/// </summary>
		public class MemoryNodeWrapper
		{
			/// <summary>
			/// Resolved once in the constructor. Every member below works on this same node.
			/// </summary>
			private CMemoryMap.MemoryNode _Node;
			private CMemoryMap Map;

			/// <summary>
			/// Returns the node that all properties and methods refer to
			/// </summary>
			public virtual CMemoryMap.MemoryNode Node
			{
				get
				{
					return _Node;
				}
			}

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public MemoryNodeWrapper(CMemoryMap map, string node_path)
			{
				Map = map;
				// The path is looked up once. Later reads and writes never look it up again.
				_Node = Map[node_path];
			}

			/// <summary>
			/// If the node has not previously been read, then read it
			/// </summary>
			protected void Read_If_Unread()
			{
				// A node is read at most once automatically. After that, cached or pending values
				// are used until Read is called.
				if (Node.Is_Unread)
					Node.Read();
			}

			/// <summary>
			/// Forces a fetch the node
			/// </summary>
			public void Read()
			{
				Node.Read();
			}

			/// <summary>
			/// Gets a 32-bit unsigned integer value that represents the node
			/// </summary>
			protected uint Value_UInt32
            {
				get
				{
					// Loads the node before use, so a never-read node still returns device
					// contents.
					Read_If_Unread();
					return Node.Get_Memory_UInt32(DeviceMemory.FieldID.ToWriteOrLastRead).Value;
				}
				set
				{
					// The node is read before the new value is set, so its contents are loaded
					// first.
					Read_If_Unread();
					Node.Set_Memory_UInt32(value);
				}
            }
		
			/// <summary>
			/// Gets or sets the node as an array of bytes
			/// </summary>
			public virtual byte[] Encoded
			{
				get
				{
					Read_If_Unread();
					// A pending value is returned when one exists. Otherwise the last read value
					// is returned.
					return Node.Get_Memory_Bytes(DeviceMemory.FieldID.ToWriteOrLastRead);
				}
				set
				{
					Read_If_Unread();
					// The bytes only become pending. Nothing reaches the device until a Write.
					Node.Set_Memory_Bytes(value);
				}
			}

			/// <summary>
			/// Gets the node as an array of bytes. Forces a fetch from the
			/// node's memory before doing so.
			/// </summary>
			public virtual byte[] Immediate_Encoded
			{
				get
				{
					// Always reads from the device, even if the node was read before.
					Read();
					return Encoded;
				}
				set
				{
					// Stages the bytes first, then forces the write, so the device receives them
					// right away.
					Encoded = value;
					Node.Write(WriteMode.Force);
				}
			}

			/// <summary> 
			/// Gets the hash code of the underlying object
			/// </summary>
			[EditorBrowsable(EditorBrowsableState.Never)]
			public override int GetHashCode()
			{
				// Uses the default object hash, so it follows reference identity, not the node.
				return base.GetHashCode();
			}

			/// <summary>
			/// Gets a value indicating whether this instance is equal to the specified object
			/// </summary>
			/// <param name="obj">obj is the object to compare implicitly this instance. If the specified object is null or is not a node, false will be returned</param>
			/// <returns></returns>
			[EditorBrowsable(EditorBrowsableState.Never)]
			public override bool Equals(object obj)
			{
				// Two wrappers are equal only if they are the same instance, even when both wrap
				// the same node.
				return base.Equals(obj);
			}

			/// <summary>
			/// Gets the cache summary of the node. e.g. 135,999 0x000217FF read from memory cache - ProgramBld.Timestamp
			/// </summary>
			public string Cache_Summary
			{
				get
				{
					// Passing true gives the summary form that includes the cache source.
					return Node.ToString(true);
				}
			}

			/// <summary>
			/// Export the node to the specified file
			/// </summary>
			/// <param name="filename"></param>
			public void Export(string filename)
			{
				Node.Export(filename);
			}

			public override string ToString()
			{
				// Uses the flat dump. ToTreeString gives the tree form.
				return Node.Dump_Flat();
			}

			/// <summary>
			/// Gets a textual summary for a node in the form of a tree
			/// </summary>
			/// <returns></returns>
			public virtual string ToTreeString()
			{
				return Node.Dump_Tree();
			}

			/// <summary>
			/// Gets a textual summary for a node, specifying whether to show as a tree or not
			/// </summary>
			/// <param name="show_tree"></param>
			/// <param name="read_memory_for_null_nodes"></param>
			/// <returns></returns>
			public virtual string ToString(bool show_tree, bool read_memory_for_null_nodes)
			{
				return Node.Dump(show_tree, read_memory_for_null_nodes);
			}
		}

		/// <summary>
		/// A wrapper API for BitFieldsNode
		/// </summary>
		public class BitFieldsNodeWrapper : MemoryNodeWrapper
		{
			/// <summary>
			/// Gets the node being wrapped
			/// </summary>
			new public CMemoryMap.BitFieldsNode Node
			{
				get
				{
					// Throws InvalidCastException when the path names a node that is not a
					// BitFieldsNode.
					return (CMemoryMap.BitFieldsNode)base.Node;
				}
			}

			/// <summary>
			/// Gets or sets the value of the bitfield
			/// </summary>
			public virtual uint Value
            {
				get
                {
					return Value_UInt32;
                }
				set
                {
					// Stored as pending only. Use Immediate_Value to write it to the device.
					Value_UInt32 = value;
                }
            }

			/// <summary>
			/// Gets or sets the value of the bitfield. Forces a fetch before
			/// doing so.
			/// </summary>
			public virtual uint Immediate_Value
			{
				get
				{
					Read();
					return Value;
				}
				set
				{
					Value = value;
					// Forced write, so the value goes to the device even if it already matches.
					Node.Write(WriteMode.Force);
				}
			}

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public BitFieldsNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for BitFieldItemNode
		/// </summary>
		public class BitFieldItemNodeWrapper : MemoryNodeWrapper
		{
			/// <summary>
			/// Gets the node being wrapped
			/// </summary>
			new public CMemoryMap.BitFieldItemNode Node
			{
				get
				{
					// Throws InvalidCastException when the path names a node that is not a
					// BitFieldItemNode.
					return (CMemoryMap.BitFieldItemNode)base.Node;
				}
			}

			/// <summary>
			/// Gets or sets the value of the bitfield. Forces a fetch before
			/// doing so.
			/// </summary>
			public virtual uint Immediate_Value
			{
				get
				{
					Read();
					// Value reads the cache again, but Read has just refreshed it.
					return Value;
				}
				set
				{
					Value = value;
					Node.Write(WriteMode.Force);
				}
			}

			/// <summary>
			/// Gets or sets the value of the bitfield
			/// </summary>
			public virtual uint Value
			{
				get
				{
					// Returns the item's own value as a 32-bit integer.
					return Value_UInt32;
				}
				set
				{
					Value_UInt32 = value;
				}
			}

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public BitFieldItemNodeWrapper (CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}
		
		/// <summary>
		/// A wrapper API for EnumNode<TEnum>
		/// </summary>
		/// <typeparam name="TEnum">A enumeration type with values equal to those of the memory node being wrapped</typeparam>
		public class EnumItemNodeWrapper<TEnum> : MemoryNodeWrapper
		{
			/// <summary>
			/// Gets the node being wrapped
			/// </summary>
			new public CMemoryMap.EnumNode Node
			{
				get
				{
					// Throws InvalidCastException when the path names a node that is not an
					// EnumNode.
					return (CMemoryMap.EnumNode)base.Node;
				}
			}

			/// <summary>
			/// Gets or sets the value of the enumeration. Forces a fetch before
			/// doing so.
			/// </summary>
			public virtual TEnum Immediate_Value
			{
				get
				{
					Read();
					return Value;
				}
				set
				{
					Value = value;
					Node.Write(WriteMode.Force);
				}
			}

			/// <summary>
			/// Gets or sets the value of the enumeration
			/// </summary>
			public virtual TEnum Value
			{
				get
				{
					// The raw 32-bit value is converted to TEnum, so TEnum must have values that
					// match the node's encodings.
					return ConvertUtils.To<TEnum>((object)Value_UInt32);
				}
				set
				{
					// The enum value is converted back to uint before staging. This mirrors the
					// getter.
					Value_UInt32 = ConvertUtils.To<uint>((object)value);
				}
			}

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public EnumItemNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}

			public override string ToString()
			{
				return base.ToString();
			}
		}
		
		/// <summary>
		/// A wrapper API for CMemoryMap.ArrayNode
		/// </summary>
		/// <typeparam name="T">A type adhering to IEquatable and IConvertible whose values are equal to the array node being wrapped</typeparam>
		public class OneDimensionalArrayNodeWrapper<T> : MemoryNodeWrapper
		{
			/// <summary>
			/// Gets the node being wrapped
			/// </summary>
			new public CMemoryMap.ArrayNode Node
			{
				get
				{
					// Throws InvalidCastException when the path names a node that is not an
					// ArrayNode.
					return (CMemoryMap.ArrayNode)base.Node;
				}
			}

			/// <summary>
			/// Gets the number of members in the array
			/// </summary>
			public int Length
			{
				get
				{
					return Node.Length;
				}
			}

			/// <summary>
			/// Gets the item at index i
			/// </summary>
			/// <param name="i"></param>
			/// <returns></returns>
			public T this[int i]
			{
				get
				{
					// Only the upper bound is checked against the node. A negative index goes on
					// to Items.
					if (i >= Node.Length)
						throw new TIException("the array {} only contains {} items; index {} is not valid",
											  Node.Name_With_Index_And_Path,
											  Node.Length, i);
					// Items is read, not the device. No read is triggered here.
					return Items[i];
				}
			}

			/// <summary>
			/// A list of the values in the array
			/// </summary>
			protected TIList<T> Items = new TIList<T>();

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public OneDimensionalArrayNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for CMemoryMap.ArrayNode
		/// </summary>
		/// <typeparam name="T">A type adhering to IEquatable and IConvertible whose values are equal to the array node being wrapped</typeparam>
		public class TwoDimensionalArrayNodeWrapper<T> : MemoryNodeWrapper
		{
			/// <summary>
			/// Gets the node being wrapped
			/// </summary>
			new public CMemoryMap.ArrayNode Node
			{
				get
				{
					return (CMemoryMap.ArrayNode)base.Node;
				}
			}

			/// <summary>
			/// Gets the number of values in the first dimension
			/// </summary>
			public int Length1
			{
				get
				{
					return Node.Length1;
				}
			}

			/// <summary>
			/// Gets the number of values in the second dimension
			/// </summary>
			public int Length2
			{
				get
				{
					return Node.Length2;
				}
			}

			/// <summary>
			/// Gets the item at index i,j
			/// </summary>
			/// <param name="i"></param>
			/// <param name="j"></param>
			/// <returns></returns>
			public T this[int i, int j]
			{
				get
				{
					// Each index is checked against its own dimension. For example, in a 3 by 4
					// array, [2,4] fails because j must be below 4. Negative indexes are not
					// checked.
					if (i >= Length1 || j >= Length2) 
						throw new TIException("i={}, j={} is not valid for {}[{},{}]",
											  i, j, Node.Name_With_Index_And_Path,
											  Length1, Length2);
					return Items[i, j];
				}
			}

			/// <summary>
			/// A list of the values in the array
			/// </summary>
			protected T[,] Items;

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public TwoDimensionalArrayNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for CMemoryMap.ArrayNode
		/// </summary>
		/// <typeparam name="T">A type adhering to IEquatable and IConvertible whose values are equal to the array node being wrapped</typeparam>
		public class ThreeDimensionalArrayNodeWrapper<T> : MemoryNodeWrapper
		{
			/// <summary>
			/// Gets the node being wrapped
			/// </summary>
			new public CMemoryMap.ArrayNode Node
			{
				get
				{
					return (CMemoryMap.ArrayNode)base.Node;
				}
			}

			/// <summary>
			/// Gets the number of values in the first dimension
			/// </summary>
			public int Length1
			{
				get
				{
					return Node.Length1;
				}
			}

			/// <summary>
			/// Gets the number of values in the second dimension
			/// </summary>
			public int Length2
			{
				get
				{
					return Node.Length2;
				}
			}

			/// <summary>
			/// Gets the number of values in the third dimension
			/// </summary>
			public int Length3
			{
				get
				{
					return Node.Length3;
				}
			}

			/// <summary>
			/// Gets the item at index i,j,k
			/// </summary>
			/// <param name="i"></param>
			/// <param name="j"></param>
			/// <param name="k"></param>
			/// <returns></returns>
			public T this[int i, int j, int k]
			{
				get
				{
					// As in the two-dimensional case, each index must be below its own length.
					// Negative indexes are not checked.
					if (i >= Length1 || j >= Length2 || k >= Length3)
						throw new TIException("i={}, j={}, k={} is not valid for {}[{},{},{}]",
											  i, j, k, Node.Name_With_Index_And_Path,
											  Length1, Length2, Length3);
					return Items[i, j, k];
				}
			}

			/// <summary>
			/// A list of the values in the array
			/// </summary>
			protected T[,,] Items;

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public ThreeDimensionalArrayNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for CMemoryMap.PrimitiveNode
		/// </summary>
		/// <typeparam name="T">A type adhering to IEquatable and IConvertible whose values match those of the prmitive node being wrapped - e.g. ushort for UInt16</typeparam>
		public class PrimitiveNodeWrapper<T> : MemoryNodeWrapper
		{
			/// <summary>
			/// Gets the node being wrapped
			/// </summary>
			new public CMemoryMap.PrimitiveNode Node
			{
				get
				{
					// Throws InvalidCastException when the path names a node that is not a
					// PrimitiveNode.
					return (CMemoryMap.PrimitiveNode)base.Node;
				}
			}

			/// <summary>
			/// Gets or sets the value of the primitive. Forces a fetch before
			/// doing so.
			/// </summary>
			public virtual T Immediate_Value
			{
				get
				{
					Read();
					return Value;
				}
				set
				{
					Value = value;
					// Value only stages the bytes. This line forces them out to the device.
					Node.Write(WriteMode.Force);
				}
			}

			/// <summary>
			/// Gets or sets the value of the primitive
			/// </summary>
			public T Value
			{
				get
				{
					// The decoded object is cast directly to T. It throws if T is not the node's
					// exact type, for example int used for a UInt16 node.
					return (T)Node.Decode(Encoded);
				}
				set
				{
					// The value is encoded to bytes by the node and staged through Encoded, which
					// reads the node first if needed.
					Encoded = Node.Encode(value);
				}
			}

			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}
		
		/// <summary>
		/// A wrapper API for PrimitiveNode<sbyte>
		/// </summary>
		public class Int8PrimitiveNodeWrapper  : PrimitiveNodeWrapper<sbyte>
		{
			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public Int8PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for PrimitiveNode<short>
		/// </summary>
		public class Int16PrimitiveNodeWrapper : PrimitiveNodeWrapper<short>
		{
			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public Int16PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for PrimitiveNode<int>
		/// </summary>
		public class Int32PrimitiveNodeWrapper : PrimitiveNodeWrapper<int>
		{
			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public Int32PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for PrimitiveNode<long>
		/// </summary>
		public class Int64PrimitiveNodeWrapper : PrimitiveNodeWrapper<long>
		{
			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public Int64PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for PrimitiveNode<byte>
		/// </summary>
		public class UInt8PrimitiveNodeWrapper : PrimitiveNodeWrapper<byte>
		{
			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public UInt8PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for PrimitiveNode<ushort>
		/// </summary>
		public class UInt16PrimitiveNodeWrapper : PrimitiveNodeWrapper<ushort>
		{
			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public UInt16PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for PrimitiveNode<uint int>
		/// </summary>
		public class UInt32PrimitiveNodeWrapper : PrimitiveNodeWrapper<uint>
		{
			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public UInt32PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}

		/// <summary>
		/// A wrapper API for PrimitiveNode<ulong int>
		/// </summary>
		public class UInt64PrimitiveNodeWrapper : PrimitiveNodeWrapper<ulong>
		{
			/// <summary>
			/// Constructor
			/// </summary>
			/// <param name="map"></param>
			/// <param name="node_path"></param>
			public UInt64PrimitiveNodeWrapper(CMemoryMap map, string node_path) : base(map, node_path)
			{
			}
		}
	}
}
