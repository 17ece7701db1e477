/*
 * Captures the C header types and variables and the resolved memory-map variables of a CMemoryMap
 * in one XML-serializable snapshot. Save copies the map's lists into nested serializable variable
 * classes, stamps a comment and writes XML to a file. The buffer and compressed forms build on
 * that file save, and each Restore method reverses one of the save forms.
 */
using System;
using System.IO;
using Com.Elbetec;

namespace CALTERIX.Memory
{
    /// <summary>
    /// This is intended for micros that have both cpp header files and memory
    /// maps defined in them.
    /// </summary>
    [Serializable]
    [System.Xml.Serialization.XmlInclude(typeof(CTypesAndVariables.PrimitiveType))]
    [System.Xml.Serialization.XmlInclude(typeof(CTypesAndVariables.StructOrUnionType))]
    [System.Xml.Serialization.XmlInclude(typeof(CTypesAndVariables.EnumType))]
    public class SavedCppAndMap
    {
        /// <summary>
        /// A plain serializable record of an address and an identifier, whose ToString puts the
        /// address before the ID.
        /// </summary>
        [Serializable]
        public class UnknownVariable
        {
            public UInt32 Address;
            public string ID;

            public override string ToString()
            {
                return StringUtils.Format("0x{:X8} {}", Address, ID);
            }
        }

        [Serializable]
        public class KnownVariable : UnknownVariable
        {
            /// <summary>
            /// Holds the type alias taken from the node's Data_Type, which ToString appends in
            /// square brackets.
            /// </summary>
            public string Type;

            public override string ToString()
            {
                return base.ToString() + " [" + Type + "]";
            }
        }

        [Serializable]
        public class UnknownVariableList : TIList<UnknownVariable>
        {
            /// <summary>
            /// The empty constructors on these lists give the serializer a way to create them when
            /// restoring.
            /// </summary>
            public UnknownVariableList()
            {
            }

            /// <summary>
            /// Copies each address and ID into a new record, so the snapshot holds none of the
            /// map's own variable objects.
            /// </summary>
            public UnknownVariableList(CMemoryMap.UnknownVariableList map_unknowns)
            {
                foreach (CMemoryMap.UnknownVariable map_unknown in map_unknowns)
                {
                    UnknownVariable new_var = new UnknownVariable();
                    new_var.Address = map_unknown.Address;
                    new_var.ID = map_unknown.ID;
                    this.Add(new_var);
                }
            }
        }

        [Serializable]
        public class KnownVariableList : TIList<KnownVariable>
        {
            public KnownVariableList()
            {
            }

            /// <summary>
            /// Each memory node becomes a KnownVariable that keeps the node's start address, name
            /// and type alias.
            /// </summary>
            public KnownVariableList(CMemoryMap.MemoryNodeList map_knowns)
            {
                foreach (CMemoryMap.MemoryNode map_known in map_knowns)
                {
                    KnownVariable new_var = new KnownVariable();
                    new_var.Address = map_known.Start_Address;
                    new_var.ID = map_known.Name;
                    new_var.Type = map_known.Data_Type.Alias;
                    this.Add(new_var);
                }
            }
        }

        /// <summary>
        /// When and by whom this was saved.
        /// </summary>
        public string Comment;

        /// <summary>
        /// Will be taken from cpp_parser.
        /// </summary>
        public CTypesAndVariables.DataTypeList Cpp_Types;

        /// <summary>
        /// Will be taken from cpp_parser.
        /// </summary>
        public CTypesAndVariables.FieldList Cpp_Variables;

        /// <summary>
        /// Will be taken from map.Variables.
        /// </summary>
        public KnownVariableList Map_Variables;

        /// <summary>
        /// Will be taken from map.Unknown_Variables.
        /// </summary>
        public UnknownVariableList Map_Unknown_Variables;

        public SavedCppAndMap()
        {
        }

        public static void Save(string creator, CMemoryMap map,
            string xml_pathname)
        {
            SavedCppAndMap result = new SavedCppAndMap();
            // The C types and variables are assigned by reference, while the map variables are
            // turned into new lists.
            result.Cpp_Types = map.Cpp.Types;
            result.Cpp_Variables = map.Cpp.Variables;
            result.Map_Variables = new KnownVariableList(map.Variables);
            result.Map_Unknown_Variables = new UnknownVariableList(map.Unknown_Variables);
            // The comment records the current local time and the creator passed in.
            result.Comment = "Saved on " + Com.Elbetec.DateTimeUtils.Timestamp_For_Log(DateTime.Now) +
                " by " + creator;
            new XmlEasySerializer<SavedCppAndMap>().Save(result, xml_pathname);

        }

        public static string Save_To_Buffer(string creator, CMemoryMap map)
        {
            // The XML is produced by saving to a temporary file and reading it back as text.
            string temp_pathname = Path.GetTempFileName();
            SavedCppAndMap.Save(creator, map, temp_pathname);
            try
            {
                return FileUtils.Slurp_Text_File(temp_pathname);
            }
            finally
            {
                // The temporary file is removed whether or not reading it succeeds.
                FileUtils.Delete_If_Exists(temp_pathname, true);
            }
        }

        public static byte[] Save_To_Compressed_Byte_Array(string creator, CMemoryMap map)
        {
            // The compressed form is the XML text from Save_To_Buffer, GZip-compressed, and
            // Restore_Compressed_Byte_Array reverses it.
            return CompressUtils.Compress_String_To_GZiped_Array(
                SavedCppAndMap.Save_To_Buffer(creator, map));
        }

        public static SavedCppAndMap Restore(string xml_pathname)
        {
            return new XmlEasySerializer<SavedCppAndMap>().Restore(xml_pathname);
        }

        public static SavedCppAndMap Restore_Buffer(string xml_buffer)
        {
            return new XmlEasySerializer<SavedCppAndMap>().Restore_Buffer(xml_buffer);
        }

        public static SavedCppAndMap Restore_Compressed_Byte_Array(byte[] compressed)
        {
            // The bytes are decompressed back to the XML string and then deserialized as for
            // Restore_Buffer.
            return SavedCppAndMap.Restore_Buffer(
                CompressUtils.Decompress_GZiped_String(compressed));
        }
    }
}
