namespace CALTERIX.Memory {
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;
    using Com.Elbetec;
    using Free.ExpressionEvaluation;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;

    /// <summary>
    /// Owns the parsed model. Types holds every primitive, struct, union and enum in the order they
    /// were added, Enums repeats the enums for constant lookups, and Variables holds top-level
    /// declarations. Construct must run before any pointer Num_Bits or non-small enum Num_Bytes is
    /// read, because those read Num_Bytes_In_Pointer and Num_Bytes_In_Enum, which start at -1.
    /// </summary>
    public class CTypesAndVariables {
        #region MatchCaptures
        /// <summary>
        /// Base for the capture holders below. Each holder copies named groups out of a Match in
        /// its constructor, so the regex result need not be kept.
        /// </summary>
        public class MatchCaptures {
            /// <summary>
            /// Returns the group's text. A group that took no part in the match, or a name the
            /// pattern does not define, gives an empty string rather than null, which is why the
            /// branch tests in Match compare against "".
            /// </summary>
            protected string Capture(Match m, string group_name) {
                return m.Groups[group_name].Value;
            }
        }

        /// <summary>
        /// Groups from one match of Regex_Add_Dot_Notation_To_Inner_Types. Id and Post are set for
        /// a name followed by ';' and '}', End for a single '{', and all are empty for the filler
        /// alternative.
        /// </summary>
        [Serializable]
        public class InnerTypeNameMatch : MatchCaptures {
            public string Pre = "";
            public string Id = "";
            public string Post = "";
            public string End = "";
            public InnerTypeNameMatch(Match m) {
                Pre = Capture(m, "Pre");
                Id = Capture(m, "Id");
                Post = Capture(m, "Post");
                End = Capture(m, "End");
            }
        }

        /// <summary>
        /// Groups from Regex_Inner_Type. Inner is the whole keyword-and-body text, Inner_Tag the
        /// struct or union keyword, and Inner_ID the possibly dotted name that follows the body.
        /// </summary>
        [Serializable]
        public class InnerTypeMatch : MatchCaptures {
            public string Inner = "";
            public string Inner_Tag = "";
            public string Inner_ID = "";
            public InnerTypeMatch(Match m) {
                Inner = Capture(m, "Inner");
                Inner_Tag = Capture(m, "Inner_Tag");
                Inner_ID = Capture(m, "Inner_ID");
            }
        }

        /// <summary>
        /// Groups from Regex_Main1 or Regex_Main2. The two patterns define disjoint groups, so
        /// fields whose group belongs to the other pattern stay empty. Match uses this to pick a
        /// branch, testing SU_Keyword, then Typedef_Alias, then Enum_ID, then Var_Type.
        /// </summary>
        [Serializable]
        public class MainMatches : MatchCaptures {
            public string Comment;
            public string SU_Keyword = "";
            public string SU_ID = "";
            public string SU_Decl_List = "";
            public string Typedef_Actual = "";
            public string Typedef_Alias = "";
            public string Var_Storage = "";
            public string Var_Pointer = "";
            public string Var_Type = "";
            public string Var_Is_Const = "";
            public string Var_IDs = "";
            public string Enum_Decl_List = "";
            public string Enum_ID = "";

            public MainMatches(Match m) {
                SU_Keyword = Capture(m, "SU_Keyword");
                SU_ID = Capture(m, "SU_ID");
                SU_Decl_List = Capture(m, "SU_Decl_List");
                Typedef_Actual = Capture(m, "Typedef_Actual");
                Typedef_Alias = Capture(m, "Typedef_Alias");
                Var_Storage = Capture(m, "Var_Storage");
                Var_Pointer = Capture(m, "Var_Pointer");
                Var_Type = Capture(m, "Var_Type");
                Var_Is_Const = Capture(m, "Var_Is_Const");
                Var_IDs = Capture(m, "Var_IDs");
                Enum_Decl_List = Capture(m, "Enum_Decl_List");
                Enum_ID = Capture(m, "Enum_ID");
                Comment = Capture(m, "Comment");
            }
        }

        /// <summary>
        /// Groups for one identifier from Regex_Main_Variable_Declaration, which Match runs over
        /// Var_IDs once per declared name. Pointer is non-empty when this name carries its own '*'.
        /// </summary>
        [Serializable]
        public class MainVariableDeclarationMatches : MatchCaptures {
            public string Pointer = "";
            public string Variable = "";
            public string Array_Sizes = "";

            public MainVariableDeclarationMatches(System.Text.RegularExpressions.Match m) {
                Pointer = Capture(m, "Pointer");
                Variable = Capture(m, "Variable");
                Array_Sizes = Capture(m, "Array_Sizes");
            }
        }

        /// <summary>
        /// Groups for one struct or union member from Regex_SU_Declaration. Bit_Length and
        /// Array_Sizes come from alternative branches of that pattern, so at most one of them is
        /// non-empty.
        /// </summary>
        [Serializable]
        public class StructUnionDeclarationMatch : MatchCaptures {
            public string Token = "";
            public string Type = "";
            public string Id = "";
            public string Bit_Length;
            public string Array_Sizes = "";
            public string Comment;

            public StructUnionDeclarationMatch(Match m) {
                Token = Capture(m, "Token");
                Type = Capture(m, "Type");
                Id = Capture(m, "Id");
                Bit_Length = Capture(m, "Bit_Length");
                Array_Sizes = Capture(m, "Array_Sizes");
                Comment = Capture(m, "Comment");
            }
        }

        /// <summary>
        /// Groups for one enumerator from Regex_Enum_Declaration. Value stays null when no '='
        /// value was written or the written one cannot be parsed; Match then numbers the enumerator
        /// one past the previous one.
        /// </summary>
        [Serializable]
        public class EnumDeclarationMatch : MatchCaptures {
            public string ID = "";
            public uint? Value;
            public string Comment;

            public EnumDeclarationMatch(Match m) {
                ID = Capture(m, "ID");
                Comment = Capture(m, "Comment");
                // Text starting with 0x or 0X is read as hex after the prefix, and anything else
                // as decimal. For example 0x1F gives 31 and 12 gives 12, while FF without a prefix
                // throws in uint.Parse, is swallowed below and leaves Value null.
                try {
                    string value = Capture(m, "Value");
                    if (value.StartsWith("0x", StringComparison.OrdinalIgnoreCase)) {
                        Value = Convert.ToUInt32(value.Substring(2), 16);
                    } else {
                        Value = uint.Parse(value);
                    }
                }
                catch {
                    ;
                }
            }
        }

        #endregion

        #region ArrayLengths
        /// <summary>
        /// Size of each bracketed array dimension, in written order. Each bracket's text goes
        /// through To_Number, so it may use enum constants, sizeof(type) and arithmetic. With an
        /// enumerator N equal to 3, "[N*2][4]" yields 6 and 4, and ToString prints "6x4".
        /// </summary>
        [Serializable]
        public class ArrayLengths : TIList<int> {
            public ArrayLengths() { }
            public ArrayLengths(CTypesAndVariables cpp, string c_code_brackets) {
                foreach (Match m in Regex.Matches(c_code_brackets, @"\[([^\]]+)\]")) {
                    Add(cpp.To_Number(m.Result("$1")));
                }
            }
            public override string ToString() {
                return Join("x");
            }
        }
        #endregion

        #region Field
        /// <summary>
        /// One struct or union member, or one top-level variable. Type, Bit_Length, Is_Pointer and
        /// Array_Dimensions decide its size. Match sets the last three after the constructor and
        /// before anything reads Num_Bits; that order matters because both Array_Length and
        /// Num_Bits are cached on first read.
        /// </summary>
        [Serializable]
        public class Field {
            private string            _ID;
            public string             ID                                         { get { return _ID; } set { _ID = value; } }
            /// <summary>
            /// XmlSerializer skips Type. Type_Name keeps the alias text captured at construction,
            /// so the type name still appears in XML output.
            /// </summary>
            [System.Xml.Serialization.XmlIgnore]
            public DataType           Type;
            public string             Type_Name;
            public string             Comment;
            public int?               Bit_Length;
            public bool               Is_Const;
            public bool               Is_Pointer;
            public StorageTypeID      Storage;
            /// <summary>
            /// Product of all dimensions, cached in _Array_Length, where -1 means not yet computed.
            /// Dimensions 3 and 4 give 12. A non-array returns 0 without caching.
            /// </summary>
            public int                Array_Length                               { get {
                                                                                       if (!Is_Array) return 0;
                                                                                       if (_Array_Length != -1) return _Array_Length;
                                                                                       _Array_Length = 1;
                                                                                       foreach(var al in Array_Dimensions) {
                                                                                           _Array_Length *= al;
                                                                                       }
                                                                                       return _Array_Length;
                                                                                   }
            }
            private int _Array_Length = -1;
            public ArrayLengths       Array_Dimensions;
            public bool               Is_Extern                                  { get { return Storage == StorageTypeID.Extern; } }
            public bool               Is_Static                                  { get { return Storage == StorageTypeID.Static; } }
            public bool               Is_Array                                   { get { return Array_Dimensions != null && Array_Dimensions.Length > 0; } }
            public bool               Is_Bit_Field                               { get { return Bit_Length != null; } }
            /// <summary>
            /// Zero means not yet computed, so a result of zero is recomputed on every read.
            /// </summary>
            private int              _Num_Bits = 0;
            /// <summary>
            /// For a pointer the pointee type is ignored. A primitive bit field takes its declared
            /// width; anything else takes its type's byte size times 8. The array step then
            /// multiplies by the element count, so x[3][4] of a 2-byte element type gives 16 * 12 =
            /// 192 bits.
            /// </summary>
            public int                Num_Bits                                   { get { 
                                                                                        if (_Num_Bits != 0) return _Num_Bits;
                                                                                        if (Is_Pointer) {
                                                                                            // This multiplies the pointer size by 8.
                                                                                            // With a 4-byte pointer it gives 32 bits.
                                                                                            _Num_Bits = 8 * Cpp.Num_Bytes_In_Pointer;
                                                                                        } else {
                                                                                            // A bit field whose type is a struct, union or enum
                                                                                            // falls to the else branch and takes the full size
                                                                                            // of its type, not its declared width.
                                                                                            if (Type.Is_Primitive && Is_Bit_Field) {
                                                                                                _Num_Bits = (int) Bit_Length;
                                                                                            } else {
                                                                                                _Num_Bits = Type.Num_Bytes * 8;
                                                                                            }
                                                                                        }
                                                                                        // An array of pointers is sized as that many
                                                                                        // pointers, since the pointer width was already
                                                                                        // chosen above.
                                                                                        if (Is_Array) {
                                                                                            _Num_Bits *= Array_Length;
                                                                                        }
                                                                                        return _Num_Bits;
                                                                             }
            }
            public string             Num_Bits_String                            { get { return MemoryUtils.Num_Bits_String(Num_Bits); } }
            /// <summary>
            /// Byte count derived from Num_Bits by BitUtils.Num_Bytes_For_Bits, so it shares the
            /// same cache.
            /// </summary>
            public int                Num_Bytes                                  { get { return BitUtils.Num_Bytes_For_Bits(Num_Bits); } }
            /// <summary>
            /// Set by StructOrUnionType.Finished_Adding_Fields for struct members. Union members
            /// and top-level variables keep 0.
            /// </summary>
            public uint               Address_Offset                             { get; set; }
            public string             Num_Bytes_String                           { get { return MemoryUtils.Num_Bytes_String((uint) Num_Bytes); } }
            /// <summary>
            /// Set by Find_Hint when any hint parses. The constructor stores Hints only when this
            /// is true.
            /// </summary>
            private bool              Found_Hint;
            public FieldHints         Hints;
            /// <summary>
            /// Owning parser. Num_Bits reads the pointer size through it.
            /// </summary>
            internal CTypesAndVariables  _Cpp;
            public CTypesAndVariables    Cpp                                     { get { return _Cpp; } }

            public Field() { }

            /// <summary>
            /// Type_Name copies the type's first alias. Comment is cleaned by Adjust_Comment first,
            /// so it is never null, and hint brackets survive because Adjust_Comment keeps a
            /// trailing ']'.
            /// </summary>
            public Field(CTypesAndVariables cpp, string id, DataType type, string comment) {
                _Cpp      = cpp;
                ID        = id;
                Type      = type;
                Type_Name = Type.Alias;
                Comment   = Adjust_Comment(comment);

                // Look for hints
                // Ex: unsigned int foo, bar; // Comment [valid=1; min=1; Max = 255; Res=0.4; Step = 7]
                //
                // Hints can appear multiple times, separated by semi-colons
                Match hints = Regex.Match(Comment, @"\[(.*(min|max|step|res).*)\]", RegexOptions.IgnoreCase);
                // The bracketed text must contain min, max, step or res, in any case, to count as
                // a hint list. hint_list then takes everything between the first usable '[' and
                // the last ']' of the comment.
                if (hints.Success) {
                    string hint_list = hints.Result("$1");
                    var field_hints = new FieldHints();
                    // Each hint is looked up on its own. Any subset may be present, and one that
                    // fails to parse leaves only its own value null.
                    Find_Hint(hint_list, "min",  ref field_hints.Minimum);
                    Find_Hint(hint_list, "max",  ref field_hints.Maximum);
                    Find_Hint(hint_list, "step", ref field_hints.Step);
                    Find_Hint(hint_list, "res", ref field_hints.Resolution);
                    if (Found_Hint) {
                        Hints = field_hints;
                    }
                }
            }

            /// <summary>
            /// Arrays show type, dimensions and byte size, bit fields only their bit width, and the
            /// rest type and byte size. The comment is appended by
            /// MemoryUtils.ToString_With_Command.
            /// </summary>
            public override string ToString() {
                var s = new TIStringBuilder();
                if (Is_Array) {
                    s.Append("Array {} {}[{}], {}", ID, Type.Alias, Array_Dimensions, Num_Bytes_String);
                } else if (Is_Bit_Field) {
                    s.Append("Bit field {}, {}", ID, Num_Bits_String);
                } else {
                    s.Append("{} {}, {}", Type.Alias, ID, Num_Bytes_String);
                }
                return MemoryUtils.ToString_With_Command(s.ToString(), Comment);
            }

            /// <summary>
            /// Finds hint_name followed by '=' and a run of digits, '-', '.' or 'e', so "step = 7"
            /// yields "7" and "res=0.4" yields "0.4". The text is parsed for the field's own
            /// Type_ID and converted to double; on failure the hint is logged and its value left
            /// unchanged.
            /// </summary>
            private void Find_Hint(string hints, string hint_name, ref double? hint_value) {
                Match m = Regex.Match(hints, hint_name + @"\s*=\s*([0-9\-.e]+)");
                if (m.Success) {
                    string val = m.Result("$1");
                    try {
                        hint_value = ConvertUtils.To<double?>(MemoryUtils.Parse_Number(Type.Type_ID, val));
                        Found_Hint = true;
                    } 
                    catch (Exception ex) {
                        // malformed hint; don't use it
                        Log.Info("Error converting hint {}={} to {}: {}; skipping", hint_name, val, Type.Type_ID, ex.Message);
                    }
                }
            }
        }
        #endregion

        #region FieldList
        /// <summary>
        /// Ordered list of fields. Find returns the first field with an exactly equal ID, or null.
        /// Match relies on it to keep only the first declaration of each variable name.
        /// </summary>
        [Serializable]
        public class FieldList : TIList<Field> {
            public Field Find(String field_id) {
                foreach(var f in this) {
                    if (f.ID == field_id) {
                        return f;
                    }
                }
                return null;
            }
        }
        #endregion

        #region StructOrUnionType
        /// <summary>
        /// A struct or union whose byte size is stored in _Num_Bytes by Finished_Adding_Fields.
        /// Until that call, Num_Bytes is 0.
        /// </summary>
        [Serializable]
        public class StructOrUnionType : DataType {
            [System.ComponentModel.Browsable(false)]
            public int         _Num_Bytes;
            public override int Num_Bytes                                         { get { return _Num_Bytes; } }
            public FieldList    Fields = new FieldList();

            public StructOrUnionType() {}
            /// <summary>
            /// The keyword must be exactly struct or union, otherwise TIException is thrown. id
            /// becomes the first alias and so the type's Alias.
            /// </summary>
            public StructOrUnionType(string keyword, string id, string comment) {
                _Comment = comment;
                switch(keyword) {
                    case "struct": Type_ID = DataTypeID.Struct; break;
                    case "union":  Type_ID = DataTypeID.Union;  break;
                    default: throw new TIException("unexpected token '{}'", keyword); 
                }
                Aliases.Add(id);
            }

            public override string ToString() {
                return MemoryUtils.ToString_With_Command(StringUtils.Format("{} {}, {}", Type_ID, Alias, Num_Bytes_String), Comment);
            }

            /// <summary>
            /// Called internally after inner fields defined
            /// to set Address_Offset of each field
            /// </summary>
            internal void Finished_Adding_Fields() {
                // Struct layout walks the fields in declaration order. Consecutive bit fields
                // share one running bit count that starts at the current byte total, and their
                // bytes are added only when a non-bit field or the end of the struct is reached.
                // 2-byte types are moved to an even offset and 4-byte types to a multiple of 4;
                // other sizes get no padding.
                if (Type_ID == DataTypeID.Struct) {
                    int accum_bits = 0;
                    int total = 0;
                    bool pending_bits = false;
                    int larg_prim_num_bytes = 1;
                    foreach(var f in Fields) {
                        // Example: three bit fields of widths 3, 5 and 4 starting at total 2 get
                        // offsets 2, 2 and 3, since accum_bits is 0, 3 and 8 before each.
                        if (f.Is_Bit_Field) {
                            // A bit field's offset is the byte that holds its first bit.
                            f.Address_Offset = (uint) (total + accum_bits / 8);
                            accum_bits += f.Num_Bits;
                            pending_bits = true;
                            continue;
                        }
                        if (pending_bits) {
                            total += BitUtils.Num_Bytes_For_Bits(accum_bits);
                            accum_bits = 0;
                            pending_bits = false;
                        }
                        int offset = total;
                        // Here only primitive members raise the size used to pad the total at the
                        // end. A member of any 4-byte type also sets it to 4 below.
                        if (f.Type.Is_Primitive && f.Type.Num_Bytes > larg_prim_num_bytes) {
                            larg_prim_num_bytes = f.Type.Num_Bytes;
                        }
                        // The check uses the element type's size, so an array of 2-byte elements
                        // is aligned to 2 whatever its length.
                        if (f.Type.Num_Bytes == 2 && offset % 2 != 0) {     // if short
                            offset++;
                            total++;
                        }
                        // Worked case: after a UInt8 at offset 0, a UInt32 sees offset 1, gets n =
                        // 3, lands at 4 and leaves total at 8. A UInt16 after it then sits at 8,
                        // and total becomes 10.
                        if (f.Type.Num_Bytes == 4 && offset % 4 != 0) {     // if int/long/float
                            int n = 4 - offset % 4;
                            offset += n;
                            total += n;
                            larg_prim_num_bytes = 4;
                        }
                        f.Address_Offset = (uint) offset;
                        total += f.Num_Bytes;
                    }
                    // Bit fields at the end of the struct are flushed here, since no later member
                    // does it.
                    if (pending_bits) {
                        total += BitUtils.Num_Bytes_For_Bits(accum_bits);
                    }
                    // The final size comes from the running total and the largest alignment found.
                    // In the worked case above these are 10 and 4.
                    _Num_Bytes = BitUtils.Force_Modulo(total, larg_prim_num_bytes);
                } else if (Type_ID == DataTypeID.Union) {
                    int largest = 0;
                    foreach (var f in Fields) {
                        largest = Math.Max(largest, f.Num_Bits);
                    }
                    _Num_Bytes = BitUtils.Num_Bytes_For_Bits(largest);
                }
            }
        }
        #endregion

        #region EnumType, EnumTypeList
        /// <summary>
        /// An enum whose size follows the CPU default or, with Small_Enums, its largest value.
        /// Max_Value must be final before Num_Bytes is first read, because the result is cached in
        /// _Num_Bytes.
        /// </summary>
        [Serializable]
        public class EnumType : DataType {
            public EnumValueList  Values = new EnumValueList();
            internal int          _Num_Bytes;
            public override int   Num_Bytes                                    {
                                      get 
                                      {
                                          if (_Num_Bytes != 0) return _Num_Bytes; 
                                          // With Small_Enums, the byte count needed for Max_Value
                                          // is adjusted: 3 becomes 4, anything above 4 becomes 8,
                                          // and 1, 2 and 4 stay as they are.
                                          if (Cpp.Map_Opts.Small_Enums) {
                                              _Num_Bytes = BitUtils.Num_Bytes_Needed_For_UInt(Max_Value);
                                              if (_Num_Bytes == 3) _Num_Bytes = 4;
                                              if (_Num_Bytes > 4) _Num_Bytes = 8;
                                          } else {
                                              // Otherwise the CPU default set by Construct is
                                              // used: 4 in the first supported case, 2 in the
                                              // second.
                                              _Num_Bytes = Cpp.Num_Bytes_In_Enum;
                                          }
                                          return _Num_Bytes; 
                                      }
            }
            private uint          _Max_Value;
            public uint           Max_Value                                    { get { return _Max_Value; } set { _Max_Value = value; } }
            internal CTypesAndVariables  _Cpp;
            public CTypesAndVariables    Cpp                                     { get { return _Cpp; } }

            public EnumType() {}

            /// <summary>
            /// Registers id as the only alias. The enum keeps the parser for Map_Opts and the
            /// default enum size.
            /// </summary>
            public EnumType(string id, CTypesAndVariables cpp) : base(DataTypeID.Enum, id) {
                _Cpp = cpp;
            }

            public override string ToString() {
                return StringUtils.Format("Enum {}, {}", Alias, Num_Bytes_String);
            }
        }

        /// <summary>
        /// Enum lookups used by To_Number. Find_Enum matches the first alias. Find_Value returns
        /// the first enumerator with the given name across all enums in insertion order, so when
        /// two enums share a name the earlier one wins.
        /// </summary>
        public class EnumTypeList : TIList<EnumType> {
            public EnumType Find_Enum(String id) {
                foreach(var et in this) {
                    if (et.Alias == id) return et;
                }
                return null;
            }

            public EnumValue Find_Value(string id) {
                foreach(var et in this) {
                    var v = et.Values.Find(id);
                    if (v != null) return v;
                }
                return null;
            }
        }
        #endregion

        #region EnumValue, EnumValueList
        /// <summary>
        /// One enumerator. Value is the explicit value, or one past the previous enumerator, as
        /// computed in Match.
        /// </summary>
        [Serializable]
        public class EnumValue {
            public string ID;
            public uint   Value;
            public string Comment;

            public override string ToString() {
                var s = new TIStringBuilder();
                s.Append("{}, {}", ID, Value);
                if (! String.IsNullOrEmpty(Comment)) {
                    s.Append(", {}", Comment);
                }
                return s.ToString();
            }
        }

        /// <summary>
        /// Lookup by name or by numeric value. Both return the first hit in declaration order, so
        /// with A = 0 and B = 0, Find(0) gives A.
        /// </summary>
        [Serializable]
        public class EnumValueList : TIList<EnumValue> {
            public EnumValue Find(string id) {
                foreach(var ev in this) {
                    if (ev.ID == id) return ev;
                }
                return null;
            }

            public EnumValue Find(uint value) {
                foreach(var ev in this) {
                    if (ev.Value == value) return ev;
                }
                return null;
            }
        }
        #endregion

        #region AliasList
        /// <summary>
        /// Type names in the order added. ToString joins them with ", ".
        /// </summary>
        public class AliasList : StringList {
            public override string ToString() {
                return Join(", ");
            }
        }
        #endregion

        #region DataType
        /// <summary>
        /// Explicit numbers fix each member's value, so reordering the members does not change
        /// values already stored.
        /// </summary>
        [Serializable]
        public enum DataTypeID {
            Int8    = 0,
            Int16   = 1, 
            Int32   = 2, 
            UInt8   = 3,
            UInt16  = 4, 
            UInt32  = 5,
            Struct  = 6,
            Union   = 7,
            Enum    = 8,
            Float32 = 9,
            Float64 = 10,
            Int64   = 11,
            UInt64  = 12,
        }

        [Serializable]
        public enum StorageTypeID {
            Extern = 0,
            Static = 1,
        }

        /// <summary>
        /// Common base for all types. Aliases[0] is the name given when the type was created;
        /// typedef aliases added later are only appended, so Alias and Class_Name keep that first
        /// name.
        /// </summary>
        [Serializable]
        public abstract class DataType {
            public DataTypeID					Type_ID;
            public AliasList                    Aliases = new AliasList();
            protected string                    _Comment = "";
            public string                       Comment                        { get { return _Comment; } }
            public abstract int                 Num_Bytes                      { get; } 
            public string                       Num_Bytes_String               { get { return MemoryUtils.Num_Bytes_String((uint) Num_Bytes); } }
            public bool                         Is_Struct_Or_Union             { get { return Type_ID == DataTypeID.Struct || Type_ID == DataTypeID.Union; } }
            public bool                         Is_Enum                        { get { return Type_ID == DataTypeID.Enum; } }
            /// <summary>
            /// Everything that is not a struct, union or enum counts as primitive.
            /// </summary>
            public bool                         Is_Primitive                   { get { return !Is_Struct_Or_Union && !Is_Enum; } }
            public virtual bool                 Is_Primitive_And_Signed        { get { return false; } }
            public string                       Alias                          { get { return Aliases[0]; } }
            private string                     _Class_Name;
            /// <summary>
            /// Built once and cached. Dots become "__", enums get "__Wrapper" appended, and the
            /// result goes through MemoryUtils.Make_Valid_ID; "Outer.inner" becomes "Outer__inner"
            /// before that call.
            /// </summary>
            internal string                     Class_Name                     { get {
                                                                                       if (_Class_Name == null) {
                                                                                           _Class_Name = Alias;
                                                                                           _Class_Name = _Class_Name.Replace(".", "__");
                                                                                           if (Is_Enum) {
                                                                                               _Class_Name += "__Wrapper";
                                                                                           }
                                                                                           _Class_Name = MemoryUtils.Make_Valid_ID(_Class_Name);
                                                                                       }
                                                                                       return _Class_Name;
                                                                                   }
            }
            public DataType() {}
            public DataType(DataTypeID type_id) { Type_ID = type_id; }

            public DataType(DataTypeID type_id, params string[] aliases) : this(type_id) {
                Aliases.AddRange(aliases);
            }

            /// <summary>
            /// Subclasses must override ToString, because the base throws NotImplementedException.
            /// </summary>
            public override string ToString() {
                throw new NotImplementedException("sub-class must override");
            }
        }

        /// <summary>
        /// A built-in numeric type. Its size, range and .NET equivalent all come from Type_ID, so
        /// one instance can carry several aliases, such as "signed int" and "int".
        /// </summary>
        [Serializable]
        public class PrimitiveType : DataType {
            /// <summary>
            /// Struct, Union and Enum ids have no primitive size and throw TIException.
            /// </summary>
            public override int Num_Bytes {
                get {
                    switch (Type_ID) {
                        case DataTypeID.Int8:
                        case DataTypeID.UInt8:
                            return 1; 
                        case DataTypeID.Int16:
                        case DataTypeID.UInt16:
                            return 2;
                        case DataTypeID.Int32:
                        case DataTypeID.UInt32:
                        case DataTypeID.Float32:
                            return 4;
                        case DataTypeID.Float64:
                        case DataTypeID.Int64:
                        case DataTypeID.UInt64:
                            return 8;
                        default:
                            throw new TIException("Type_ID {} is not a known primitive type", Type_ID);
                    }
                }
            }
			/// <summary>
			/// Largest value the type can hold, as a double. The 64-bit integer limits are not
			/// exactly representable in double and are rounded.
			/// </summary>
			public double Max_Decoded_Value {
                get {
                    switch (Type_ID) {
                        case DataTypeID.UInt64: return   (double)  ulong.MaxValue;
                        case DataTypeID.UInt32: return 4294967295.0D;
                        case DataTypeID.UInt16: return   (double) ushort.MaxValue;
                        case DataTypeID.UInt8:  return (double)   byte.MaxValue;
                        case DataTypeID.Int64:  return 9.2233720368547758E+018;
                        case DataTypeID.Int32:  return           2147483647.0D;
                        case DataTypeID.Int16:  return   (double)  short.MaxValue;
                        case DataTypeID.Int8:   return   (double)  sbyte.MaxValue;
                        case DataTypeID.Float32: return  (double)  float.MaxValue;
                        case DataTypeID.Float64: return            double.MaxValue;
                        default: throw new TIException("unexpected DataTypeID {}", Type_ID);
                    }
                }
            }
			public double Min_Decoded_Value {
                get {
                     switch (Type_ID) {
                         case DataTypeID.UInt64: return 0d;
                         case DataTypeID.UInt32: return 0d;
                         case DataTypeID.UInt16: return 0d;
                         case DataTypeID.UInt8:  return 0d;
                         case DataTypeID.Int64:  return -9223372036854775808.0D;
                         case DataTypeID.Int32:  return -2147483648.0D;
                         case DataTypeID.Int16:  return (double)   short.MinValue;
                         case DataTypeID.Int8:   return (double)   sbyte.MinValue;
                         case DataTypeID.Float32: return (double)  float.MinValue;
                         case DataTypeID.Float64: return           double.MinValue;
                         default: throw new TIException("unexpected DataTypeID {}", Type_ID);
                     }
                }
            }
            /// <summary>
            /// True for every signed integer type and for both float types, since their minimum is
            /// negative.
            /// </summary>
            public override bool Is_Primitive_And_Signed { get { return Min_Decoded_Value < 0; } }
            /// <summary>
            /// Maps each id to the .NET type of the same width and signedness. Non-primitive ids
            /// throw.
            /// </summary>
            public Type Equivalent_Type {
                get {
                    switch(Type_ID) {
                        case DataTypeID.Int8:    return typeof(SByte);
                        case DataTypeID.Int16:   return typeof(Int16);
                        case DataTypeID.Int32:   return typeof(Int32);
                        case DataTypeID.Int64:   return typeof(Int64);
                        case DataTypeID.UInt8:   return typeof(Byte);
                        case DataTypeID.UInt16:  return typeof(UInt16);
                        case DataTypeID.UInt32:  return typeof(UInt32);
                        case DataTypeID.UInt64:  return typeof(UInt64);
                        case DataTypeID.Float32: return typeof(Single);
                        case DataTypeID.Float64: return typeof(Double);
                        default: throw new TIException("no equivalent .NET type for {}", Type_ID);
                    }
                }
            }

            /// <summary>
            /// Is_Float and Is_Integer split the primitive ids with no overlap. Struct, Union and
            /// Enum are neither.
            /// </summary>
            public bool Is_Float { get { 
                    switch(Type_ID) {
                        case DataTypeID.Float32: 
                        case DataTypeID.Float64: return true;
                        default: return false;
                    }
                } 
            }
            public bool Is_Integer { get { 
                    switch(Type_ID) {
                        case DataTypeID.Int8:
                        case DataTypeID.Int16:
                        case DataTypeID.Int32:
                        case DataTypeID.UInt8:
                        case DataTypeID.UInt16:
                        case DataTypeID.UInt32:
                        case DataTypeID.Int64:
                        case DataTypeID.UInt64: return true; 
                        default: return false;
                    }
                } 
            }
            public PrimitiveType() {}
            public PrimitiveType(DataTypeID type_id, params string[] aliases) : base(type_id, aliases) {}

            public override string ToString() {
                return StringUtils.Format("{}, {}", Type_ID, Num_Bytes_String);
            }
         }

        /// <summary>
        /// All known types in insertion order. Find compares each alias exactly, including case and
        /// spacing, and returns the first type holding it. "unsigned short" is found, but "unsigned
        /// short" with two spaces is not.
        /// </summary>
        [Serializable]
        public class DataTypeList : TIList<DataType> {

            public void Add_Primitive(DataTypeID type_id, params string[] aliases) {
                var d = new PrimitiveType(type_id, aliases);
                Add(d);
            }

            public DataType Find(string type_alias) {
                foreach(var d in this) {
                    foreach (var a in d.Aliases) {
                        if (a == type_alias) {
                            return d;
                        }
                    }
                }
                return null;
            }
        }
        #endregion

        private static Logger     Log = new Logger();

        /// <summary>
        /// Pattern fragments kept as constants; the regex fields below spell the same pieces out
        /// inline. Identifiers may contain dots because flattened inner types are named in dot
        /// notation, such as Outer.inner.
        /// </summary>
        public const string RE_TYPE_ID = "((signed)|(unsigned)|(long)|(int)|(float)|(double)|(char))";
        private const string RE_ID = @"[A-Za-z_][A-Za-z0-9_\.]*";
        private const string RE_TYPE = @"(((signed)|(unsigned)|(long)|(int)|(float)|(double)|(char))\s+)*[A-Za-z_][A-Za-z0-9_\.]*";
        private const string RE_NO_BRACK_OR_SEMI = @"[^\{\};]+";
        private const string RE_ARRAY_SIZES = @"( \[ [^\]\};]+ \] )+";
        /// <summary>
        /// Optional trailing // comment on the same line, captured as Comment without the slashes
        /// and leading blanks.
        /// </summary>
        private const string END_OF_LINE_COMMENT = @"(\s*//[\t ]*(?<Comment>[^\n\r]+))?";
        private const string COMMENT_HEADER = @"( // (?<Comment>[^\n\r]+) [\n\r]+ \s* )?";
        /// <summary>
        /// Matches one brace-delimited block with any nesting, using .NET balancing groups. Each
        /// '{' pushes an Open capture, each '}' pops one through Close-Open, and (?(Open)(?!))
        /// fails when an opening brace is left unclosed. The spaces and line breaks inside it only
        /// work under IgnorePatternWhitespace.
        /// </summary>
        private const string BRACES =
            "\r\n            \\{" +
            "\r\n                [^{}]*" +
            "\r\n                (" +
            "\r\n                    (" +
            "\r\n                                (?<Open>{)" +
            "\r\n                                [^{}]*" +
            "\r\n                    )+" +
            "\r\n                    (" +
            "\r\n                                (?<Close-Open>})" +
            "\r\n                                [^{}]*" +
            "\r\n                    )+" +
            "\r\n                )*" +
            "\r\n                (?(Open)(?!))" +
            "\r\n            \\}" +
            "\r\n            ";

        /// <summary>
        /// One evaluator is reused for every To_Number call, and each call overwrites Expression
        /// before evaluating.
        /// </summary>
        private             Free.ExpressionEvaluation.ExpressionEval Expr_Eval = new Free.ExpressionEvaluation.ExpressionEval();
        private             MapConstructOptions _Map_Opts;
        public              MapConstructOptions Map_Opts { get { return _Map_Opts; } }
        public              DataTypeList        Types = new DataTypeList();
        public              FieldList           Variables = new FieldList();
        public              EnumTypeList        Enums = new EnumTypeList();
        /// <summary>
        /// -1 until Construct sets them for the chosen CPU.
        /// </summary>
        private             int                 Num_Bytes_In_Enum = -1;
        private             int                 Num_Bytes_In_Pointer = -1;

        /// <summary>
        /// Leaves every list empty and Map_Opts null, and skips Construct, so the pointer and
        /// default enum sizes stay at -1.
        /// </summary>
        public               CTypesAndVariables() {
        }

        /// <summary>
        /// Seeds the primitive type table for the CPU, then runs the text pipeline and both
        /// matching passes on each input. The tables differ in ways that change sizes. In the
        /// first, "char" is UInt8 and "long" is Int32. In the second, "char" is Int8, "int" is
        /// Int16, "long" is Int32, "double" is Float32, and there are no 64-bit types.
        /// </summary>
        internal CTypesAndVariables(MapConstructOptions map_opts, MemoryMapInput input) {
            Construct(map_opts);
            switch (map_opts.CPU_And_Tools) {
                case CpuAndToolsID.CodeComposerARM7:
                    Types.Add_Primitive(DataTypeID.Int8,    "signed char");
                    Types.Add_Primitive(DataTypeID.UInt8,   "unsigned char", "char");
                    Types.Add_Primitive(DataTypeID.Int16,   "signed short", "short");
                    Types.Add_Primitive(DataTypeID.UInt16,  "unsigned short");
                    Types.Add_Primitive(DataTypeID.Int32,   "signed int", "int", "long");
                    Types.Add_Primitive(DataTypeID.UInt32,  "unsigned int", "unsigned");
                    Types.Add_Primitive(DataTypeID.Float32, "float", "single");
                    Types.Add_Primitive(DataTypeID.Float64, "double");
                    Types.Add_Primitive(DataTypeID.Int64,   "signed long long", "long long");
                    Types.Add_Primitive(DataTypeID.UInt64,  "unsigned long long");
                    break;
                case CpuAndToolsID.CodeComposerMSP430:
                    Types.Add_Primitive(DataTypeID.Int8,    "char", "signed char");
                    Types.Add_Primitive(DataTypeID.UInt8,   "unsigned char", "bool");
                    Types.Add_Primitive(DataTypeID.Int16,   "short", "signed short", "int", "signed int");
                    Types.Add_Primitive(DataTypeID.UInt16,  "unsigned short", "wchar_t");
                    Types.Add_Primitive(DataTypeID.Int32,   "long", "signed long");
                    Types.Add_Primitive(DataTypeID.UInt32,  "unsigned long" );
                    Types.Add_Primitive(DataTypeID.Float32, "float", "single", "double", "long double");
                    break;
                default:
                    throw new Exception("unexpected CpuAndToolsID");
            }
            var sw = new Stopwatch(true);
            // Buffer input is a single pass over Cpp_Buffer; file input makes one pass per file.
            // All passes fill the same lists, so a type declared in an earlier file can be used by
            // later ones but not the other way round.
            int n = input.Mode == MemoryMapInput.InputMode.BufferInput ? 1 : input.Cpp_Files.Length;
            for (int i=0; i<n; i++) {
                string cpp_buffer, buffer_name;
                if (input.Mode == MemoryMapInput.InputMode.BufferInput) {
                    cpp_buffer = input.Cpp_Buffer;
                    buffer_name = "buffer";
                } else {
                    cpp_buffer = FileUtils.Slurp_Text_File(input.Cpp_Files[i]);
                    buffer_name = Path.GetFileNameWithoutExtension(input.Cpp_Files[i]);
                }

                Debug_Buffer(cpp_buffer, buffer_name + "-1a");
                // Remove #pragma declarations
                cpp_buffer = Regex.Replace(cpp_buffer, @"^\s*#pragma\s+.*[\r\n]+", "", RegexOptions.Multiline);

                // Remove function declarations
                cpp_buffer = Remove_Funcs(cpp_buffer);
                // Block comments become // lines, one per original line: a block comment spanning
                // lines a and b becomes the line // a followed by the line // b. Banner lines made
                // only of slashes, '=', '-' and blanks are then deleted. Each run of consecutive
                // // lines is cut down to its last line, leaving at most one comment line above a
                // declaration for the Comment capture.
                Debug_Buffer(cpp_buffer, buffer_name + "1b");

                // Change /*...*/ to // (to emulate Code Composer)
                cpp_buffer = Regex.Replace(cpp_buffer, @"/\*(.*?)\*/", m => Regex.Replace("//" + m.Result("$1"), @"[\n\r]+", Environment.NewLine + "//"), RegexOptions.Singleline);

                // Delete comment headers, e.g. //======
                cpp_buffer = Regex.Replace(cpp_buffer, @"^[ \t]*//[\t =\-/]*[\r\n]+", "", RegexOptions.Multiline);
                // Remove comment headers with multiple lines, e.g. // ////////\n//
                cpp_buffer = Regex.Replace(cpp_buffer, @"(^[ \t]*//.*[\r\n]+)+(^[ \t]*//.*$)", m=>m.Result("$2"), RegexOptions.Multiline);

                // Whitespace-only lines are emptied, and runs of line breaks are collapsed to one
                // Environment.NewLine, so each declaration starts right after a single line break.
                Debug_Buffer(cpp_buffer, buffer_name + "-2a");
                // Remove empty lines
                cpp_buffer = Regex.Replace(cpp_buffer, @"^\s*$", "", RegexOptions.Multiline);
                // Collapse multiple new lines
                cpp_buffer = Regex.Replace(cpp_buffer, @"[\r\n]+", Environment.NewLine, RegexOptions.Multiline);
                // Unnamed struct or union variables are turned into typedefs first, because the
                // flattening step only handles typedefs. Each typedef with nested bodies is then
                // split, so every body reaching Regex_Main1 is flat; that pattern needs flat
                // bodies because its member list stops at the first '}'.
                Debug_Buffer(cpp_buffer, buffer_name + "-2b");

                // inner-typedefed variables
                cpp_buffer = Regex_Create_Typedefs.Replace(cpp_buffer, new MatchEvaluator(Create_Typedefs_Evaluator));
                Debug_Buffer(cpp_buffer, buffer_name + "-3");

                // Now outer type def structs
                cpp_buffer = Regex_Outer_Typedef.Replace(cpp_buffer, new MatchEvaluator(Outer_Typedef_Evaluator));
                Debug_Buffer(cpp_buffer, buffer_name + "-4");

                cpp_buffer = "" + Environment.NewLine + cpp_buffer;             // so lines can match on a \r\n

                // Types come first, then variables, so every type a variable names is already in
                // Types when Match2 runs. Both passes read the same buffer.
                Match1(cpp_buffer);
                Match2(cpp_buffer);
            }

            Log.Info("cpp parsing took {}", sw.Elapsed);
        }

        /// <summary>
        /// Rebuilds from the saved lists without parsing. Enums is left empty.
        /// </summary>
        internal CTypesAndVariables(MapConstructOptions map_opts, SavedCppAndMap saved) {
            Construct(map_opts);
            Types     = saved.Cpp_Types;
            Variables = saved.Cpp_Variables;
        }

        /// <summary>
        /// Sets the target pointer and default enum sizes: 4 bytes each in the first supported
        /// case, 2 in the second. Any other CPU throws, so both internal constructors reject it
        /// before parsing.
        /// </summary>
        private void Construct(MapConstructOptions map_opts) {
            _Map_Opts = map_opts;
            switch (map_opts.CPU_And_Tools) {
                case CpuAndToolsID.CodeComposerARM7:
                    Num_Bytes_In_Enum = 4;
                    Num_Bytes_In_Pointer = 4;
                    break;
                case CpuAndToolsID.CodeComposerMSP430:
                    Num_Bytes_In_Enum = 2;
                    Num_Bytes_In_Pointer = 2;
                    break;
                default:
                    throw new Exception("unexpected CpuAndToolsID");
            }
        }

        /// <summary>
        /// Text dump of every type with its aliases and size, followed by each struct or union
        /// member with its offset and size or bit width, and each enum value. Variables are not
        /// included.
        /// </summary>
        public override string ToString() {
            var s = new TIStringBuilder();
            s.AppendLine("Types:");
            foreach(var t in Types) {
                s.Append("   + Type={}; Aliases={}; Num Bytes={}", t.Type_ID, t.Aliases, t.Num_Bytes);
                if (! String.IsNullOrEmpty(t.Comment)) s.Append("; Comment={}", t.Comment);
                s.AppendLine();
                var su = t as StructOrUnionType;
                if (su != null) {
                    foreach (var f in su.Fields) {
                        s.Append("        - ID={}; Type={} [{}]; Addr Offset={}", f.ID, f.Type.Type_ID, f.Type.Alias, f.Address_Offset);
                        if (f.Is_Array) s.Append("; Array Dim={}", f.Array_Dimensions);
                        if (f.Is_Bit_Field) s.Append("; Num Bits={}", f.Num_Bits);
                        else s.Append("; Num Bytes={}", f.Num_Bytes);
                        if (! String.IsNullOrEmpty(f.Comment)) s.Append("; Comment={}", f.Comment);
                        s.AppendLine();
                    }
                }
                var et = t as EnumType;
                if (et != null) {
                    foreach(var v in et.Values) {
                        s.Append("     - ID={}; Value={}", v.ID, v.Value);
                        if (! String.IsNullOrEmpty(v.Comment)) s.Append("; Comment={}", v.Comment);
                        s.AppendLine();
                    }
                }
            }
            return s.ToString();
        }

        public void Save_ASCII_Tree(string text_file) {
            FileUtils.Write_To_File(text_file, ToString());
        }

        /// <summary>
        /// Match1 and Match2 share one handler. Which branches fire depends only on the groups the
        /// given pattern defines.
        /// </summary>
        private void Match1(string cpp_buffer) {
            Match(cpp_buffer, Regex_Main1);
        }

        private void Match2(string cpp_buffer) {
            Match(cpp_buffer, Regex_Main2);
        }

        /// <summary>
        /// Each match runs inside its own try block. An unknown type, a failed sizeof or an
        /// expression error drops only that declaration, which is logged with its text, and parsing
        /// goes on. Application.DoEvents runs for every match, so the Windows Forms message loop
        /// keeps being served during long parses.
        /// </summary>
        private void Match(string cpp_buffer, Regex regex) {
            foreach (Match m in regex.Matches(cpp_buffer)) {
                Application.DoEvents();
                try {
                    var captures = new MainMatches(m);
                    if (captures.SU_Keyword != "") {
                        // The type is built before the duplicate check but added only after all
                        // members parse. A struct whose ID is already known is ignored, so the
                        // first definition wins, and a struct with an unknown member type never
                        // enters Types.
                        var su  = new StructOrUnionType(captures.SU_Keyword, captures.SU_ID, Adjust_Comment(captures.Comment));
                        if (Types.Find(captures.SU_ID) != null) {
                            continue;
                        }
                        // Comment-only lines inside the body are dropped, so Regex_SU_Declaration
                        // does not read commented-out members. A comment after a member's ';'
                        // stays and becomes that field's Comment.
                        captures.SU_Decl_List = Regex.Replace(captures.SU_Decl_List, @"^\s*//.*$", "", RegexOptions.Multiline);        // Remove // comments
                        foreach (Match n in Regex_SU_Declaration.Matches(captures.SU_Decl_List)) {
                            var su_match = new StructUnionDeclarationMatch(n);
                            var su_type = Types.Find(su_match.Type);
                            if (su_type == null) throw new TIException("unknown type '{}' in declaration of {} {}", su_match.Type, captures.SU_Keyword, captures.SU_ID);
                            var field = new Field(this, su_match.Id, su_type, su_match.Comment);
                            if (su_match.Array_Sizes != "") {
                                field.Array_Dimensions = new ArrayLengths(this, su_match.Array_Sizes);
                            }
                            // Bit_Length is never null after Capture, so the empty test is what
                            // decides. The width may be a number or an enum constant resolved by
                            // To_Number.
                            if (su_match.Bit_Length != null && su_match.Bit_Length != "") {
                                field.Bit_Length = To_Number(su_match.Bit_Length);
                            }
                            su.Fields.Add(field);
                        }
                        // Offsets and size need every member, so layout runs once here, before the
                        // type becomes visible to Find.
                        su.Finished_Adding_Fields();
                        Types.Add(su);

                    } else if (captures.Typedef_Alias != "") {
                        // A typedef adds its alias to the existing type object instead of creating
                        // a new one. After "typedef unsigned short Uint16;", Types.Find("Uint16")
                        // returns the UInt16 primitive. The target text must equal a known alias
                        // exactly.
                        var t = Types.Find(captures.Typedef_Actual);
                        if (t == null)  throw new TIException("could not find type '{}' that the typedef {} points to", captures.Typedef_Actual, captures.Typedef_Alias);
                        t.Aliases.Add(captures.Typedef_Alias);

                    } else if (captures.Enum_ID != "") {
                        // Enum IDs already in Types are skipped, so the first definition wins.
                        if (Types.Find(captures.Enum_ID) != null) {
                            continue;
                        }
                        var et = new EnumType(captures.Enum_ID, this);
                        // j is the value the next enumerator gets when it has no '='. For A, B =
                        // 5, C the values are 0, 5 and 6, and Max_Value ends at 6. F = 0xFF
                        // followed by G gives 255 and 256.
                        uint j = 0;
                        et.Max_Value = 0;
                        foreach (Match n in Regex_Enum_Declaration.Matches(captures.Enum_Decl_List)) {
                            var ev = new EnumValue();
                            var enum_match = new EnumDeclarationMatch(n);
                            ev.ID = enum_match.ID;
                            ev.Value = enum_match.Value == null ? j : (uint) enum_match.Value;
                            ev.Comment = Adjust_Comment(enum_match.Comment);
                            j = ev.Value + 1;
                            if (ev.Value > et.Max_Value) et.Max_Value = ev.Value;
                            et.Values.Add(ev);
                        }
                        // Enums are kept in both lists: Types for lookup by name, Enums for
                        // resolving constants in array sizes and bit widths.
                        Types.Add(et);
                        Enums.Add(et);

                    } else if (captures.Var_Type != "") {
                        // Skip declaration with keywords we don't recognize
                        if (Regex.IsMatch(m.Value, @"^\s*((typedef)|(//)|#)")) {
                            // Matches that begin with typedef, a // comment or a # line are
                            // skipped, because Regex_Main2 would otherwise read the first word of
                            // such a line as a type.
                            continue;
                        }
                        // We parse these distinctly
                        if (captures.Var_Type == "struct" || captures.Var_Type == "union" || captures.Var_Type == "typedef") {
                            // struct, union and typedef can still land in Var_Type when the
                            // qualifier group does not take them. Such declarations are left to
                            // Regex_Main1.
                            continue;
                        }
                        // Lookback returns up to 2001 characters before the match. When the last
                        // brace in that text is an unclosed '{', the declaration is a member
                        // inside a struct or union body; it belongs to that type, not to
                        // Variables.
                        var lookback = Lookback(cpp_buffer, m);
                        // Do not process declarations inside structs or unions; they will be handled by the parent match
                        if (Regex_Inside_Stuct_Or_Union.IsMatch(lookback)) {
                            continue;
                        }
                        // A const char array set from string literals gets its size from the
                        // literals. msg[] = "ab" "cd" becomes msg[4], the sum of the literal
                        // lengths with no terminator counted, so the array branch below can size
                        // it.
                        if (captures.Var_Is_Const != "") {
                            var t = Types.Find(captures.Var_Type);
                            if (t.Type_ID== DataTypeID.UInt8 || t.Type_ID == DataTypeID.Int8) {
                                var m2 = System.Text.RegularExpressions.Regex.Match(captures.Var_IDs, @"^(\S+)\[\]\s*=\s*("".+"")");
                                if (m2.Success) {
                                    int len = 0;
                                    foreach (Match n in Regex.Matches(m2.Result("$2"), "\"([^\"]+)\"" )) {
                                        len += n.Result("$1").Length;
                                    }
                                    captures.Var_IDs = m2.Result("$1") + "[" + len + "]";
                                }
                            }
                        }
                        // nmatches counts the identifiers seen so far, because a '*' written right
                        // after the type belongs only to the first name. In int *a, b; only a is a
                        // pointer; b needs its own '*' to be one.
                        int nmatches = 0;
                        foreach (Match n in Regex_Main_Variable_Declaration.Matches(captures.Var_IDs)) {
                            nmatches++;
                            var vdeclmatch = new MainVariableDeclarationMatches(n);
                            // A name already in Variables is skipped. When a variable is declared
                            // twice, for example extern and then defined, the first declaration's
                            // type, comment and flags are kept.
                            if (Variables.Find(vdeclmatch.Variable) == null) {
                                var t = Types.Find(captures.Var_Type);
                                if (t == null) throw new TIException("unknown type '{}' in declaration of {}", captures.Var_Type, vdeclmatch.Variable);
                                var field = new Field(this, vdeclmatch.Variable, t, captures.Comment);
                                field.Is_Const = captures.Var_Is_Const == "" ? false : true;
                                field.Is_Pointer = (nmatches == 1 && captures.Var_Pointer != "") || vdeclmatch.Pointer != "";
                                field.Storage = captures.Var_Storage == "static" ? StorageTypeID.Static : StorageTypeID.Extern;
                                if (vdeclmatch.Array_Sizes != "") field.Array_Dimensions = new ArrayLengths(this, vdeclmatch.Array_Sizes);
                                Variables.Add(field);
                            }
                        }
                    }
                } catch (Exception ex) {
                    Log.Error(ex, "fatal error parsing {}; skipped", m.Value);
                }
            }
        }

        /// <summary>
        /// True when the named group captured non-empty text, read through the ${name} substitution
        /// of Match.Result.
        /// </summary>
        private bool Had_Match(Match m, string group_name) {
            return ! String.IsNullOrEmpty(m.Result("${"+group_name+"}")); 
        }

        /// <summary>
        /// Replaces sizeof(T) with T's Num_Bytes first. It then replaces each identifier that names
        /// an enumerator with its value, leaving other identifiers as written, evaluates the text
        /// with ExpressionEval and floors the result. With a 2-byte type T and enumerator N = 3,
        /// "sizeof(T)*N+1" becomes "2*3+1" and gives 7.
        /// </summary>
        private int To_Number(string expr) {
            expr = Regex.Replace(expr, @"sizeof\(([A-Za-z_][A-Za-z0-9_\.]*)\)", Size_Of_Evaluator);
            expr = Regex.Replace(expr, @"\b[A-Za-z_][A-Za-z0-9_\.]*\b", ID_Evaluator);   // replace identifiers with constants
            Expr_Eval.Expression = expr;
            return (int) Math.Floor(double.Parse(Expr_Eval.Evaluate().ToString()));
        }

        /// <summary>
        /// Returns the enumerator's value as decimal text, or the identifier unchanged when no enum
        /// defines it.
        /// </summary>
        private string ID_Evaluator(Match m) {
            var ev = Enums.Find_Value(m.Value);
            if (ev == null) return m.Value;
            return ev.Value.ToString();
        }

        /// <summary>
        /// An unknown type throws, which aborts the current declaration in Match.
        /// </summary>
        private string Size_Of_Evaluator(Match m) {
            var d = Types.Find(m.Result("$1"));
            if (d == null) throw new TIException("type '{}' is not defined", m.Value);
            return d.Num_Bytes.ToString();
        }

        /// <summary>
        /// Moves the inner struct/union bodies of an outer typedef into typedefs of their own,
        /// named in dot notation after the fields that hold them.
        /// </summary>
        private string Outer_Typedef_Evaluator(Match m) {
            // Braces are first put on lines of their own, and the text is passed through
            // StringUtils.Reverse before the scan; the rebuilt text is reversed back afterwards.
            string text = m.Value;
            var inner_typedefs = new StringList();
            string reversed = StringUtils.Reverse(Regex.Replace(text, "[{}]", "\r\n$&\r\n"));
            var names = new StringList();
            var rebuilt = new TIStringBuilder();
            // Each name followed by ';' and '}' is pushed onto names and written as the dot-joined
            // path of the names pushed so far. Each '{' pops one name, and all other text is
            // copied as is. With Outer already pushed, a following inner is written as
            // Outer.inner.
            for (Match n = Regex_Add_Dot_Notation_To_Inner_Types.Match(reversed); n.Success; n = n.NextMatch()) {
                var name_match = new InnerTypeNameMatch(n);
                if (name_match.Id != "") {
                    names.Add(name_match.Id);
                    rebuilt.Append(names.Join("."));
                    rebuilt.Append(name_match.Post);
                } else if (name_match.End != "") {
                    if (names.Length > 0) names.Remove_Last();
                    rebuilt.Append(n.Value);
                } else {
                    rebuilt.Append(n.Value);
                }
            }
            text = StringUtils.Reverse(rebuilt.ToString());
            // The first body that has no nested braces is then lifted out, again and again. It is
            // emitted as its own typedef under the dotted name and replaced in the text by a
            // member of that type, named by the last dotted segment, so struct {...} Outer.inner;
            // becomes struct Outer.inner inner;. The loop ends once the text is a typedef with one
            // flat body, or no body is left to lift.
            while (true) {
                if (Regex.IsMatch(text, @"^typedef[^{}]*\{[^{}]+\}[^{}]*$")) break;
                Match inner = Regex_Inner_Type.Match(text);
                if (!inner.Success) break;
                var inner_match = new InnerTypeMatch(inner);
                inner_typedefs.Add("typedef " + inner_match.Inner + " " + inner_match.Inner_ID + ";");
                // The replacement keeps the text after the last dot, so "a.b.c" gives "c". A name
                // without dots is kept whole.
                text = inner.Result("$`") + inner_match.Inner_Tag + " " + inner_match.Inner_ID + " " +
                       Regex.Replace(inner_match.Inner_ID, @"^.+?\.([^.]+)$", "${1}") + ";" + inner.Result("$'");
            }
            // Lifted typedefs come before the rebuilt outer typedef, and each precedes any typedef
            // that uses it, so every one is defined before a later member names it.
            return inner_typedefs.Join(Environment.NewLine) + text;
        }

        /// <summary>
        /// Type pattern with four alternatives, tried in order at each position: a named struct or
        /// union with its body, a typedef struct or union with a trailing name, a typedef enum, and
        /// a plain typedef of an existing type name. Member and enumerator lists stop at the first
        /// '}', so bodies must already be flat. An optional // line directly above a struct or
        /// union captures Comment.
        /// </summary>
        private Regex Regex_Main1 = new Regex(@"
            # Look for start of file or after a ;, but don't actually include in match
            # (?<= (^|;) \s*)

            (
                # Ex: struct ADCCTRL1_BITS { ... };
                ( // (?<Comment>[^\n\r]+) [\n\r]+ \s* )?         
                (?<SU_Keyword>struct|union)
                \s+
                (?<SU_ID>[A-Za-z_][A-Za-z0-9_\.]*)
                \s*
                \{ 
                (?<SU_Decl_List>[^\}]+)
                \}
                \s*
                ;
            )
            |
            (
                # Ex: typedef struct [ptr_name] { ... } ADCCTRL1_BITS;
                ( // (?<Comment>[^\n\r]+) [\n\r]+ \s* )?
                typedef
                \s+
                (?<SU_Keyword>struct|union)
                \s+
                (
                    # Optional struct/union identifier
                    [A-Za-z_][A-Za-z0-9_\.]*
                    \s+
                )?
                \{ 
                (?<SU_Decl_List>[^\}]+)
                \}
                \s*
                (?<SU_ID>[A-Za-z_][A-Za-z0-9_\.]*)
                \s*
                ;
            )
            |
            (
                # typedef enum { A = 0, B = 0, C, D, E = 99, F = 0xFF } MY_ENUM;
                typedef
                \s+
                enum
                \s*
                \{
                (?<Enum_Decl_List>[^}]*?)
                \s*
                \}
                \s*            
                (?<Enum_ID>[A-Za-z_][A-Za-z0-9_\.]*)
                \s*
                ;
            )
            |
            (
                # Ex: typedef signed char int8;
                typedef
                \s+
                (?<Typedef_Actual>[^\{\};]+?)
                \s+
                (?<Typedef_Alias>[A-Za-z_][A-Za-z0-9_\.]*)
                \s*
                ;
            )
            ", RegexOptions.IgnorePatternWhitespace);


        /// <summary>
        /// Variable pattern. Each declaration must follow a line break and end in ';', with an
        /// optional // comment on the same line. const may come before the qualifiers, after them
        /// or after the type, and every position fills Var_Is_Const. After the type comes either a
        /// '*' with optional spaces, captured as Var_Pointer, or whitespace. Var_IDs then takes the
        /// brace-free text up to ';', starting with a letter.
        /// </summary>
        private Regex Regex_Main2 = new Regex(@"
                # Declaration must start on a new line. We add an empty line to the
                # start of each pp file to be able to match the 1st line
                [\r\n]
                \s*

                # Ex: extern volatile Uint8 operation[4];	
                # Ex: extern Uint8 foo, bar;	
                # Ex: Uint16 const gpio_out_dir_polarity;
                (?<Var_Storage>(static|extern)\s+)?

                # const can become before or after type (optional)
                (
                    (?<Var_Is_Const>const)
                    \s+
                )?

                # Qualifiers we don't care about (optional)
                (
                    (volatile|struct|union)
                    \s+
                )* 

                # const can become before or after type (optional)
                (
                    (?<Var_Is_Const>const)
                    \s+
                )?

                # type like ""Uint16"" or ""unsigned int"" or ""unsigned long long""
                (?<Var_Type>(((signed)|(unsigned)|(long)|(int)|(float)|(double)|(char))\s+)*[A-Za-z_][A-Za-z0-9_\.]*)

                (
                    # optional pointer *
                   ( (?<Var_Pointer>\s*\*\s*) )
                   |
                    # required whitespace 
                   \s+
                )

                # const can come before or after type (optional)
                (
                    (?<Var_Is_Const>const)
                    \s+
                )?

                (?<Var_IDs>
                    # Matches multiple identifiers on a line (e.g. foo, bar)
                    [a-zA-Z][^;{}]*
                )
                ;  
                (\s*//[\t ]*(?<Comment>[^\n\r]+))?", RegexOptions.IgnorePatternWhitespace);

        /// <summary>
        /// Applied to Var_IDs. Each match is one name with an optional '*' of its own and optional
        /// bracketed sizes; commas and other text between names are stepped over by the scan.
        /// </summary>
        private Regex Regex_Main_Variable_Declaration = new Regex(@"
                # Optional pointer
                (?<Pointer>\s*\*)?

                # Variable identifier 
                (?<Variable>[A-Za-z_][A-Za-z0-9_\.]*)
                (
                    # array [size][size]...
                    (?<Array_Sizes>( \[ [^\]\};]+ \] )+)
                )?
                \s*
            ", RegexOptions.IgnorePatternWhitespace);

        /// <summary>
        /// Matches a whole typedef struct or union with a name and ';'. Nested bodies are balanced
        /// with the same Open and Close-Open counting as BRACES.
        /// </summary>
        private Regex Regex_Outer_Typedef = new Regex(@"
            typedef
            \s+
            (union|struct)
            (
                # Optional struct/union identifier
                \s+
                [A-Za-z_][A-Za-z0-9_\.]*
            )?
            \s*
            \{
                [^{}]*
                (
                    (
                                (?<Open>{)
                                [^{}]*
                    )+
                    (
                                (?<Close-Open>})
                                [^{}]*
                    )+
                )*
                (?(Open)(?!))
            \}
            \s*
            (?<ID> [A-Za-z_][A-Za-z0-9_\.]*)
            ;
            ", RegexOptions.IgnorePatternWhitespace);

        /// <summary>
        /// Scanner for Outer_Typedef_Evaluator. It matches a name followed by ';' and '}', a single
        /// '{', or otherwise the shortest run of whitespace or non-whitespace. Every character of
        /// the input therefore falls in some match and is copied to the rebuilt text.
        /// </summary>
        private Regex Regex_Add_Dot_Notation_To_Inner_Types = new Regex(@"
                (
                    (?<Id>[A-Za-z_][A-Za-z0-9_\.]*)
                    (?<Post>
                        \s*
                        ;
                        \s*
                        \}
                    )
                )
                |
                (
                    (?<End>\{)
                )
                |
                (
                    # This is not greedy, but will not split \r and \n;
                    # matches contiquous whitespace or non-whitespace
                    (\S+|\s+)+?
                )
                ", RegexOptions.IgnorePatternWhitespace);


        /// <summary>
        /// One member of a flat body: an optional struct or union keyword, then a type name that
        /// may start with signed, unsigned, long, int, float, double or char words, then the member
        /// name. Next comes either ': width' or one or more bracketed sizes, then ';' and an
        /// optional same-line // comment. The width may be digits or an identifier.
        /// </summary>
        private Regex Regex_SU_Declaration = new Regex(@"
            # Optional struct or union keyword
            (
                (?<Token>struct|union)
                \s+
            )?

            # Final type token (long, int, Uint32, etc)
            (?<Type>(((signed)|(unsigned)|(long)|(int)|(float)|(double)|(char))\s+)*[A-Za-z_][A-Za-z0-9_\.]*)
            \s+

            # Field/variable name 
            (?<Id>[A-Za-z_][A-Za-z0-9_\.]*)
            (
                (
                    \s*:\s*(?<Bit_Length>\d+|[A-Za-z_][A-Za-z0-9_\.]*)
                )
                |
                (
                    \s*(?<Array_Sizes>( \[ [^\]\};]+ \] )+)
                )?
            )?
            \s*
            ;(\s*//[\t ]*(?<Comment>[^\n\r]+))?", RegexOptions.IgnorePatternWhitespace);

        /// <summary>
        /// One enumerator: a name, an optional '=' followed by a run of hex digits and 'x', an
        /// optional comma, and an optional // comment.
        /// </summary>
        private Regex Regex_Enum_Declaration = new Regex(@"
            # Ex: FOO = 1 or BAR
            (?<ID>[A-Za-z_][A-Za-z0-9_\.]*)
            
            # Optional value
            (
                \s*
                =
                \s*
                (?<Value>[x0-9a-fA-F]+)
            )?

            # Optional comment 
            \s* ,? \s*
            (//(?<Comment>[^\r\n]*))?
            ", RegexOptions.IgnorePatternWhitespace);


        /// <summary>
        /// Innermost struct or union body, with no braces inside, followed by its name and ';'.
        /// </summary>
        private Regex Regex_Inner_Type = new Regex(@"
            (?<Inner>
                (?<Inner_Tag>union|struct)
                \s*
                \{
                [^{}]*
                \}
            )
            \s*
            (?<Inner_ID>[A-Za-z_][A-Za-z0-9_\.]*)
            \s*
            ;
            ", RegexOptions.Singleline | RegexOptions.IgnorePatternWhitespace);
        // typedef struct [name] { ... } outterName;

        protected static string Adjust_Comment(string comment) {
            // Null or empty input gives "", so callers always get a string. Example: " 2:1 Foo
            // bar." loses its leading 2:1, is trimmed and loses the trailing '.', giving "Foo
            // bar". Runs of //, == and -- are removed anywhere, and a trailing ']' is kept so hint
            // lists stay intact.
            if (String.IsNullOrEmpty(comment)) return "";
            
            comment = Regex.Replace(comment, @"//+",    "");
            comment = Regex.Replace(comment, @"==+",    "");
            comment = Regex.Replace(comment, @"--+",    "");
            comment = Regex.Replace(comment, @"^\s*\d+(\s*:\s*\d+)?", "");           // Remove ID at beginning of comment (e.g. 2:1 Foo
            comment = comment.Trim();
            comment = Regex.Replace(comment, @"[^0-9A-Za-z\]]+$",    "");            // remove trailing .
            return comment;
        }

        /// <summary>
        /// Turns a struct/union variable declared with an unnamed body into a typedef and a variable of that type.
        /// For example, will convert: struct { int y; } foo;
        /// To                          typedef struct { int y; } t_foo; struct t_foo foo;
        /// Bodies that sit inside another struct/union are left as they are.
        /// </summary>
        private string Create_Typedefs_Evaluator(Match m) {
            var sb = new StringBuilder();
            // Collects the whitespace-separated words after the match, joined with single spaces,
            // up to the first word containing typedef, extern, static or void.
            for (Match m2 = Regex.Match(m.Result("$'"), @"\S+"); m2.Success; m2 = m2.NextMatch()) {
                if (Regex.IsMatch(m2.Value, "typedef|extern|static|void")) break;
                sb.Append(m2.Value);
                sb.Append(" ");
            }
            // Regex_Is_Inner_Type succeeds as soon as those words contain a '}', which is what
            // follows a body nested inside an enclosing struct or union. Such a match is returned
            // unchanged.
            if (Regex_Is_Inner_Type.IsMatch(sb.ToString())) return m.Value;
            // The new type is named t_ plus the variable name, and the variable keeps its storage
            // word. Without a storage word, the variable line starts with a space.
            string typedef_name = m.Result("${Variable_ID}");
            string new_type_name = "t_" + typedef_name;
            string keyword = m.Result("${Keyword}");
            return "typedef " + keyword + " " + m.Result("${Body}") + new_type_name + ";" + Environment.NewLine +
                 m.Result("${Storage}") + " " + keyword + " " + new_type_name + " " + typedef_name + ";";
        }

        /// <summary>
        /// Matches an optional static or extern, then struct or union, a balanced body and a
        /// variable name. The lookbehind accepts only the very start of the buffer or a preceding
        /// ';' with optional whitespace, since ^ here is not in multiline mode.
        /// </summary>
        private Regex Regex_Create_Typedefs = new Regex(@"
            # Look for start of file or after a ;, but don't actually include in match
            (?<= (^|;) \s*)

            (?<Storage>(static|extern)\s+)?
            (?<Keyword>struct|union)
            \s*
            (?<Body>
            \{
                [^{}]*
                (
                    (
                                (?<Open>{)
                                [^{}]*
                    )+
                    (
                                (?<Close-Open>})
                                [^{}]*
                    )+
                )*
                (?(Open)(?!))
            \}
            )
            \s+
            (?<Variable_ID>[A-Za-z_][A-Za-z0-9_\.]*)
            \s*
            ;", RegexOptions.Singleline | RegexOptions.IgnorePatternWhitespace);


        /// <summary>
        /// Matches when the text ends inside an open body, that is, a '{' with no brace after it up
        /// to the end.
        /// </summary>
        private Regex Regex_Inside_Stuct_Or_Union = new Regex(@"\{[^{}]*$");

        /// <summary>
        /// Matches when a // appears with no line break after it up to the end of the text.
        /// </summary>
        private Regex Regex_Inside_Comment = new Regex(@"//[^\r\n]*$");

        /// <summary>
        /// Unanchored, so the scan may start at any position and the pattern matches any text
        /// holding a '}'. The balancing groups only decide which brace pairs are crossed on the
        /// way.
        /// </summary>
        private Regex Regex_Is_Inner_Type = new Regex(@"
                [^{}]*?
                (
                    (
                                (?<Open>{)
                                [^{}]*
                    )+
                    (
                                (?<Close-Open>})
                                [^{}]*
                    )+
                )*?
                (?(Open)(?!))
                [^{}]*?
                \}", RegexOptions.IgnorePatternWhitespace);

        /// <summary>
        /// Forwards to the shared logger at debug level.
        /// </summary>
        private void Log_Parsing(string format, params object[] args) {
            Log.Debug(format, args);
        }

        /// <summary>
        /// Function prototype or definition header at the start of a line. It allows optional
        /// inline, void, extern, interrupt, static, long, short, unsigned or signed words, then a
        /// return type, an optional '*', a name and a parameter list with no ';', braces or '/'.
        /// </summary>
        private Regex Regex_Find_Func = new Regex(@"[\r\n]\s* ( ( (_*inline) | (void) | (extern) | (interrupt) | (static) | (long) | (short) | (unsigned) | (signed) ) \s+)*[A-Za-z_][A-Za-z0-9_\.]*\s+ \*? \s* [A-Za-z_][A-Za-z0-9_\.]*\s* \( [^;{}/]* \)\s*", RegexOptions.IgnorePatternWhitespace);

        /// <summary>
        /// Copies the buffer while cutting out every function match. A prototype loses its header
        /// and ';', and a definition loses everything through the brace that balances its first
        /// '{'. The line break that starts each match is cut too, and text after the last match is
        /// copied at the end.
        /// </summary>
        private string Remove_Funcs(string buffer) {
            var Rebuilt_Source = new StringBuilder();
            int pos = 0;
            while(true) {
                Match m = Regex_Find_Func.Match(buffer, pos);                
                if (! m.Success) {
                    Rebuilt_Source.Append(buffer.Substring(pos));
                    break;
                }
                
                // When the lookback plus the match ends inside a // line comment, the match is
                // copied unchanged and the scan resumes after it.
                string lbkey = Lookback(buffer, m) + m.Value;
                if (Regex_Inside_Comment.IsMatch(lbkey)) {
                    Rebuilt_Source.Append(buffer.Substring(pos, (m.Index+m.Length) - pos));
                    pos = m.Index + m.Length;
                    continue;
                }
                Rebuilt_Source.Append(buffer.Substring(pos, m.Index - pos));
                pos = m.Index + m.Length;
                // A ';' right after the header marks a prototype.
                if (buffer[pos] == ';') {
                    pos++;          // func declaration
                    continue;
                }
                // Skip until we reach balancing '}'
                int num_open = 0;
                // Brace depth counts from the first character after the header: for { if (x) {
                // y(); } } it goes 1, 2, 1, 0, and the scan stops just past the last brace.
                // Without a balancing brace, pos runs to the end of the buffer and the rest of the
                // text is dropped.
                for (; pos<buffer.Length; pos++) {
                    if (buffer[pos] == '{') num_open++;
                    else if (buffer[pos] == '}') {
                        num_open--;
                        if (num_open == 0) {
                            pos++;
                            break;
                        }
                    }
                }
                // Pos now after func}
            }
            return Rebuilt_Source.ToString();

        }


        /// <summary>
        /// Returns up to 2001 characters ending just before the match, fewer near the start. A
        /// match at index 0 gives an empty string.
        /// </summary>
        private string Lookback(string s, Match m) {
            var pos = m.Index - 1;
            var start = pos - 2000;
            if (start < 0) start = 0;
            return s.Substring(start, pos-start+1);
        }

        private void Debug_Buffer(string buffer, string label) {
        }
    }
}
