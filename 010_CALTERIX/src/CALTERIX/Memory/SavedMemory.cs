/*
 * Saves memory-map node values to a file and applies saved values back to device memory. Export
 * picks the format from the extension: "csv" and "txt" walk a flat node list and write one line
 * per user-editable leaf node, while any other extension builds a SavedMemory whose SavedNodeList
 * mirrors the node tree and serializes it as XML. Restore reads that XML back, and Import stages
 * each saved node's Encoded string at an address, optionally writing it to the device after each
 * node.
 */
using System.Xml.Serialization;
using System;
using System.Collections;
using System.Drawing;
using System.Text;

using Free;

using CALTERIX.SAA2.FS;

namespace CALTERIX.Memory
{
	[Serializable]
	public class SavedMemory : ExportData
	{
		/// <summary>
		/// SetPendingOnly only stages values with Set_Pending; Write also calls memory.Write with
		/// ToWriteSetAndDiffers after each node is staged.
		/// </summary>
		public enum ImportMode
		{
			SetPendingOnly,
			Write
		}

		// instance members

		public SavedNodeList Nodes;
		public string Device;// description only; has no meaning with respect to importing
		public string Summary;// description only; has no meaning with respect to importing

		// static members

		private static XmlEasySerializer<SavedMemory> _Serializer;
		/// <summary>
		/// Shared by all CSV exports; a new writer replaces it on the first qualifying node of each
		/// CSV export.
		/// </summary>
		private static CsvWriter CSV_Writer;

		/// <summary>
		/// Created on first use and then reused by both Export and Restore.
		/// </summary>
		private static XmlEasySerializer<SavedMemory> Serializer
		{
			get
			{
				if (_Serializer == null) _Serializer = new XmlEasySerializer<SavedMemory>();
				return _Serializer;
			}
		}

		private static string CSV
		{
			get
			{
				return "csv";
			}
		}

		private static string TXT
		{
			get
			{
				return "txt";
			}
		}

		public static void Export(string creator, string device, string summary, string file, string extension, CMemoryMap.MemoryNodeList memory_node_list)
		{
			if (extension == CSV || extension == TXT)
			{
				StringBuilder txt = new StringBuilder();
				CMemoryMap.MemoryNodeList mnl = memory_node_list;
				// Becomes true at the first node that passes the filter, so the CSV header is
				// written or the old text file deleted only once, and only if some node qualifies.
				bool first = false;
				for (int i = 0; i < mnl.Count; i++)
				{
					if (!mnl[i].Is_Encoded_User_Editable || mnl[i].Has_Children)// leaf nodes and user-editable encoded nodes only (e.g enums, but not bitsfields)
						continue;
					var node = mnl[i];
					if (extension == CSV)
					{
						if (!first)
						{
							CSV_Writer = new CsvWriter(file);
							CSV_Writer.WriteFields("Name",
												   "Description",
                                                   "Value",
												   "Hex",
                                                   "Address",
                                                   "Size");
							first = true;
						}

						CSV_Writer.WriteFields(node.Name_With_Index_And_Path, // "Name"
											   node.Comment,                 // "Description"
                                               node.Decoded_String(DeviceMemory.FieldID.ToWriteOrLastRead),// "Value",
											   node.To_Formatted_String(DeviceMemory.FieldID.ToWriteOrLastRead, HexFormat.CoderUpper),                     // "Hex"
											   "0x" + node.Start_Address.ToString("X"),                    // "Address"
											   node.Size_String);                                    // "Size"
					}
					else if (extension == TXT)
					{
						if (!first)
						{
							FileUtils.Delete_If_Exists(file);
							first = true;
						}
						// For array elements, the index part of Name_With_Index plus one more
						// character is cut from the end of the full path. For example, with a
						// 12-character path and a 4-character Name_With_Index whose '[' is at
						// position 1, 3 + 1 characters are dropped and the first 8 are kept.
						var node_path = node.Name_With_Index.Contains("[") ?
											   node.Name_With_Index_And_Path.Substring(0,
																					   node.Name_With_Index_And_Path.Length
																					   - (node.Name_With_Index.Length - node.Name_With_Index.IndexOf('['))
																					   - 1) : // -1 is to remove trailing '.'
											   node.Name_With_Index_And_Path;

						// Each line has the form path = hex value; //decoded value, and a node
						// named "all" gets a leading "//" so its whole line becomes a comment.
						txt.AppendLine((node.Name == "all" ? "//" : "")
						               + node_path
									   + " = "
									   + node.To_Formatted_String(DeviceMemory.FieldID.ToWriteOrLastRead, HexFormat.CoderUpper)
									   + "; //" + node.Decoded_String(DeviceMemory.FieldID.ToWriteOrLastRead));
					}
				}
				// The writer exists only if at least one node qualified. The text branch writes
				// the buffer even when it is empty.
				if (extension == CSV)
				{
					if (first)
						CSV_Writer.Close();
				}
				else if (extension == TXT)
					FileUtils.Write_To_File(file, txt.ToString());
			}
			else
			{
				// For XML the list is passed unflattened, because SavedNodeList recurses into
				// children itself.
				SavedMemory sm = new SavedMemory();
				sm.Creator = creator;
				sm.Nodes = new SavedNodeList(memory_node_list);
				sm.Device = device;
				sm.Summary = summary;
				Serializer.Save(sm, file);
			}
		}

		/// <summary>
		/// Wraps the single node in a list so that it can reuse the list overload.
		/// </summary>
		public static void Export(string creator, string device, string summary, string file, string extension, CMemoryMap.MemoryNode memory_node)
		{
			var nodes = new CMemoryMap.MemoryNodeList();
			nodes.Add(memory_node);
			if (extension == TXT || extension == CSV)
				Export(creator,
					   device,
					   summary,
					   file,
					   extension,
					   nodes.To_Flat()); // this prevents a node with many children from being one line in the txt file
			else
				Export(creator,
					   device,
					   summary,
					   file,
					   extension,
					   nodes);
		}

		public static SavedMemory Restore(string file)
		{
			return Serializer.Restore(file);
		}

		public static void Import(ImportMode mode, DeviceMemory memory, SavedNodeList saved_nodes)
		{
			foreach (SavedNode saved_node in saved_nodes)
				Import(mode, memory, saved_node);
		}

		public static void Import(ImportMode mode, DeviceMemory memory, SavedNode saved_node)
		{
			Import(mode, memory, saved_node, saved_node.Address);
		}

		/// <summary>
		/// target_address lets saved bytes be applied at an address other than the one they were
		/// saved from.
		/// </summary>
		public static void Import(ImportMode mode, DeviceMemory memory, SavedNode saved_node, uint target_address)
		{
			memory.Set_Pending(saved_node.Encoded, target_address);
			if (mode == ImportMode.Write)
				memory.Write(WriteMode.ToWriteSetAndDiffers, true);
		}

		[Serializable]
		public class SavedNode
		{
			/// <summary>
			/// Kept out of XML, so that Address_String carries the value as hex text.
			/// </summary>
			[XmlIgnore]
			public uint Address;
			public uint Num_Bytes;
			public string Name;
			public string Name_With_Index_And_Path;
			public string Encoded;
			public string Decoded;
			public CMemoryMap.MemoryNodeType Node_Type;
			public string Data_Type;

			public SavedNodeList Children;

			// address and associated members for serialization - must use 8-digit hex

			[XmlElement("Address")]
			public string Address_String
			{
				get
				{
					// For example, Address 0x1A is written as "0x0000001A".
					return "0x" + Address.ToString("X8");
				}
				set
				{
					Address = BitUtils.To_UInt32(value);
				}
			}

			/// <summary>
			/// Returns an empty node of the right subclass; SavedNodeList.Add fills its fields.
			/// </summary>
			public static SavedNode Create(CMemoryMap.MemoryNode memory_node)
			{
				if (memory_node.Node_Type == CMemoryMap.MemoryNodeType.BitFieldItem)
					return new SavedBitFieldItemNode();
				else
					return new SavedNode();
			}
		}

		[Serializable]
		public class SavedBitFieldItemNode : SavedNode
		{
			public int Offset_From_Parent;
			public int Num_Bits;
		}

		/// <summary>
		/// XmlInclude lets the serializer accept SavedBitFieldItemNode entries in this list.
		/// </summary>
		[Serializable]
		[XmlInclude(typeof(SavedBitFieldItemNode))]
		public class SavedNodeList : TIList<SavedNode>
		{
			/// <summary>
			/// Sums only the direct entries; the bytes of child lists are not added again.
			/// </summary>
			public uint Num_Bytes
			{
				get
				{
					uint sum = 0;
					foreach (var sn in this)
						sum += sn.Num_Bytes;
					return sum;
				}
			}

			public SavedNodeList()
			{
			}

			public SavedNodeList(IList memory_nodes)
			{
				Add(memory_nodes);
			}

			private void Add(IList memory_nodes)
			{
				foreach (CMemoryMap.MemoryNode memory_node in memory_nodes)
					Add(memory_node);
			}

			private void Add(CMemoryMap.MemoryNode memory_node)
			{
				// A pointer node is dropped together with its whole subtree.
				if (memory_node.Is_Pointer)
					return; // e.g. Cs28x.x1.memory.CsmPwl
				SavedNode sn = SavedNode.Create(memory_node);
				sn.Address = memory_node.Start_Address;
				sn.Num_Bytes = memory_node.Num_Bytes;
				// For non-addressable nodes, Encoded and Decoded stay null unless the bitfield
				// branch below sets them.
				if (memory_node.Memory_Is_Addressable)
				{
					sn.Encoded = memory_node.Memory.To_Formatted_String(DeviceMemory.FieldID.Read);
					if (!memory_node.Has_Children) // only leaf nodes can be decoded
						sn.Decoded = memory_node.Decoded_String(DeviceMemory.FieldID.Read);
				}
				sn.Name = memory_node.Name;
				sn.Name_With_Index_And_Path = memory_node.Name_With_Index_And_Path;
				sn.Node_Type = memory_node.Node_Type;
				if (memory_node.Data_Type != null)
					sn.Data_Type = memory_node.Data_Type.Alias;
				// Bitfield items overwrite Encoded and Decoded with the item's own bits, whether
				// or not the memory is addressable.
				var bitfields_item = sn as SavedBitFieldItemNode;
				if (bitfields_item != null)
				{
					// Relies on every BitFieldItem-typed node being a BitFieldItemNode, which is
					// the case that made Create return this subclass.
					var bf = memory_node as CMemoryMap.BitFieldItemNode;
					bitfields_item.Offset_From_Parent = bf.Offset_From_Parent;
					bitfields_item.Num_Bits = bf.Num_Bits;
					bitfields_item.Encoded = bf.To_Formatted_String(DeviceMemory.FieldID.Read);
					bitfields_item.Decoded = bf.Decoded_String(DeviceMemory.FieldID.Read);
				}
				// Recurses through the constructor, so the saved tree keeps the node's shape.
				if (memory_node.Has_Children)
					sn.Children = new SavedNodeList(memory_node.Children);
				Add(sn);
			}
		}
	}
}
