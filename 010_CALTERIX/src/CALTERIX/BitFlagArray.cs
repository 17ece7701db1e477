using System;
using Com.Elbetec;
using System.Drawing;
using System.Collections;

namespace CALTERIX
{
    #region BitFlagArray<T>
    [Serializable]
    public class BitFlagArray<TEnum> : TIBitArray,  IBitFlagArray, ITIBitArray where TEnum : struct
    {
        /// <summary>
        /// gets/sets the bit status for the given enum flag
        /// </summary>
        /// <param name="flag"></param>
        /// <returns></returns>
        public bool this[TEnum flag] { get { return this[Index(flag)]; } set { this[Index(flag)] = value; } }

        /// <summary>
        /// Normally the Bits array is sized when it is created by default constructor: by default it auto determines how big the bit array
        /// is by the bit indexes that are valid in the <TEnum> template parameter.  In derived classes this may not be desirable, when the
        /// number of coordinates is configurable, or there is some other means of inspecting state to determine the size of the array. 
        /// 
        /// When this is true, the init method inside the dfault constructor will not auto size the bit array: the ctor must call
        /// Init(bit_array_size) manually
        /// </summary>
        protected virtual bool Manual_Sizing { get { return false; } }


        /// <summary>
        /// controls the text output of 'ToString()' when none of the bits are set
        /// </summary>
        protected virtual string Empty_String { get { return "<EMPTY>"; } }

        /// <summary>
        /// returns the name of the enum flag based on the TEnum type
        /// </summary>
        /// <param name="flag"></param>
        /// <returns></returns>
        public virtual string Name(int index) { return System.Enum.GetName(typeof(TEnum), index); }

        /// <summary>
        /// returns "1" if on, "0" if off
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public string Binary(int index)
        {
            if (this[index]) return "1"; else return "0";
        }

        /// <summary>
        /// <IndexIfSet> returns the index as text
        /// <Name> calls Name(index) and returns result (even if not set)
        /// <Binary> returns "0" if off, "1" if on
        /// </summary>
        /// <param name="index"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public string Text(int index, BitFlagTextMode mode)
        {
            switch (mode)
            {
                case BitFlagTextMode.LabelLong:
                    return Label(index);
                case BitFlagTextMode.LabelShort:
                    return Label(index,2);
                case BitFlagTextMode.Name:
                    return Name(index);
                case BitFlagTextMode.Binary:
                    return Binary(index);
                case BitFlagTextMode.IndexIfSet:
                    return index.ToString();
                default:
                    throw new TIException("unknown BitFlagTextMode {}", mode);
            }
        }

        /// <summary>
        /// gets the enum representation of the ordinal
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public TEnum Enum(int index)
        {
            return (TEnum)System.Enum.Parse(typeof(TEnum), index.ToString());
        }

        /// <summary>
        /// returns the ordinal of the flag.  Be default is is just casts the flag to an integer.  But if you have an object model that 
        /// is devised more strangely with, for example, Emif.AddressWith3Phase mapped straight to a long register, and Emif.Standard mapped
        /// straight behind Emif.AddressWith3Phase, then you'd want to override this so that Index(Standard) returned AddressWith3Phase... 
        /// specifically, in such cases we want SetOff(TEnum) to do the masking itself, but the Letters() function should turn on or off flags.
        /// It is just too complicated.   For now the only place where this is done is in Spc.MmrBits.MmrPageAttr.
        /// </summary>
        /// <param name="flag"></param>
        /// <returns></returns>
        public virtual int Index(TEnum flag) { return Convert.ToInt32(flag); }

        /// <summary>
        /// joins the bit-flagged output from Name(n)
        /// </summary>
        /// <param name="seperator"></param>
        /// <returns></returns>
        public virtual string ToString(BitFlagTextMode mode, string seperator, string ok_label)
        {
            TIList<string> list = new TIList<string>();
            for (int i = 0; i < Length; i++)
            {
                if (this[i]) list.Add(Text(i,mode));
            }

            if (list.Count == 0) return ok_label;

            return StringUtils.Join(seperator, list);
        }

        /// <summary>
        /// just the list of names of the bits that are set seperated by commas
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return ToString(BitFlagTextMode.Name, ",",Empty_String);
        }

        /// <summary>
        /// the Name(n) function can be overriden to provide an additional (or alternative) label for any bit flag.  However
        /// in derived classes with large or dynamically set numbers of bits this becomes problematic for listing bit flags.  
        /// Supply your own label generator here to create the version that is set seperated by commas (or whatever).
        /// </summary>
        /// <param name="item_that_is_set">the bit that is set which would have been selected by (Name(index) normally)</param>
        /// <param name="index_that_is_set">the index this value comes from (for your look up reference)</param>
        /// <returns>the alternative text label</returns>
        public delegate string FormatItemDelegate(TEnum item_that_is_set, int index_that_is_set);

        /// <summary>
        /// useful in derived classes with dynamically set or growing state of bit flags.  You can format the names
        /// any way you want them.
        /// </summary>
        /// <param name="item_delegate"></param>
        /// <param name="seperator"></param>
        /// <returns></returns>
        public virtual string ToString(FormatItemDelegate item_delegate, string seperator)
        {
            StringList items = new StringList();
            for (int i= 0;i<Length;i++)
            {
                if (this[i])
                {
                    items.Add(item_delegate(Enum(i),i));
                }
            }
            
            if (items.Length == 0) return this.Empty_String;

            return items.Join(seperator);
        }

        /// <summary>
        /// gives the text for just one bit at the index specified
        /// </summary>
        /// <param name="index"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public virtual string ToString(int index, BitFlagTextMode mode)
        {
            return Text(index, mode);
        }

        /// <summary>
        /// joins the text of the bits that are set with the seperator, or returns Empty_String when none are set
        /// </summary>
        /// <param name="seperator"></param>
        /// <returns></returns>
        public virtual string ToString(BitFlagTextMode mode, string seperator)
        {
            return ToString(mode,seperator,Empty_String);
        }

        /// <summary>
        /// joins the bit-flagged output from Name(n) but outputs display tags in a way which can be used on HTML pages
        /// </summary>
        /// <param name="seperator"></param>
        /// <returns></returns>
        public virtual string ToHTML(BitFlagTextMode mode, int use_id, string seperator, string ok_label, Color ok_color)
        {
            TIStringBuilder sbuf = new TIStringBuilder();

            for (int i = 0; i < Length; i++)
            {
                if (Show_In_Html(i) && this[i])
                {
                    if (sbuf.Length != 0) sbuf.Append(seperator);
                    sbuf.Append(ToHTML(i, mode, use_id));
                }
            }

            if (sbuf.Length == 0) return Make_Html(-1, ok_label, ok_color);

            return sbuf.ToString();
        }

        /// <summary>
        /// ToString(...) of an individual value
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public virtual string ToHTML(int index, BitFlagTextMode mode, int use_id)
        {
            return Make_Html(index, Text(index, mode), Color_Foreground(index, use_id));
        }

        /// <summary>
        /// wraps the label in a bold font tag of the given color
        /// </summary>
        public virtual string Make_Html(int index, string label, Color color)
        {
            return StringUtils.Format("<font color='#{}'><b>{}</b></font>", HTMLUtils.Color_Triple(color), label);
        }

        /// <summary>
        /// only supported, non reserved bits are shown in HTML
        /// </summary>
        public virtual bool Show_In_Html(int i)
        {
            if (Supported(i, false)) return !Reserved(i);
            return false;
        }

        /// <summary>
        /// shifts by the index of the given flag
        /// </summary>
        public void Shift(TEnum id, bool maintain_size)
        {
            base.Shift(Index(id), maintain_size);
        }

        public override TIBitArray Clone()
        {
            return new BitFlagArray<TEnum>() { _Bits = (BitArray)Bits.Clone() };
        }

        /// <summary>
        /// same as Bit[id] = value
        /// </summary>
        /// <param name="id"></param>
        /// <param name="value"></param>
        public void Set(TEnum id, bool value)
        {
            this[id] = value;
        }

        /// <summary>
        /// same as Bit[i] = value
        /// </summary>
        /// <param name="i"></param>
        /// <param name="value"></param>
        public void Set(int i, bool value)
        {
            this[i] = value;
        }

        /// <summary>
        /// same as calling Bit[id]
        /// </summary>
        /// <param name="id"></param>
        /// <param name="value"></param>
        public bool Get(TEnum id, bool value)
        {
            return this[id];
        }

        /// <summary>
        /// same as Bit[i]
        /// </summary>
        /// <param name="i"></param>
        public bool Get(int i, bool value)
        {
            return this[i];
        }

        /// <summary>
        /// sets the lo 8 bits as the low byte and the hi 8 bits as the hi byte in this bit array 
        /// </summary>
        /// <param name="hi_byte"></param>
        /// <param name="lo_byte"></param>
        public void Set(byte hi_byte, byte lo_byte)
        {
            UInt64 = BitUtils.To_UInt16(hi_byte, lo_byte);
        }

        /// <summary>
        /// sets the bits from the given bytes
        /// </summary>
        /// <param name="bytes"></param>
        public void Set(byte[] bytes)
        {
            UInt64 = BitUtils.To_UInt64(bytes);
        }

        public virtual int Num_Bits { get { return TIUtils.Enum_Length<TEnum>(); } }

        /// <summary>
        /// make a vector from a 64 bit register
        /// </summary>
        /// <param name="value"></param>
        public BitFlagArray(UInt64 value)
        {
            if (Manual_Sizing) throw new Exception("update your ctor to call Set(...) manually");

            Init();
            UInt64 = value;
        }

        /// <summary>
        /// make a vector from a 32 bit register
        /// </summary>
        /// <param name="value"></param>
        public BitFlagArray(UInt32 value)
        {
            if (Manual_Sizing) throw new Exception("update your ctor to call Set(...) manually");

            Init();
            UInt32 = value;
        }

        /// <summary>
        /// make a 8 bit array from a 8 bit register
        /// </summary>
        /// <param name="value"></param>
        public BitFlagArray(byte value)
        {
            if (Manual_Sizing) throw new Exception("update your ctor to call Set(...) manually");

            Init();
            Byte = value;
        }

        /// <summary>
        /// given the 8 bit lo byte and 8 bit hi byte  of a 16 bit register: this will set this bit array to that extended value
        /// </summary>
        /// <param name="hi_byte"></param>
        /// <param name="lo_byte"></param>
        public BitFlagArray(byte hi_byte, byte lo_byte)
        {
            if (Manual_Sizing) throw new Exception("update your ctor to call Set(...) manually");

            Init();
            Set(hi_byte, lo_byte);
        }

        /// <summary>
        /// take a bunch of bytes and use them as bit flags
        /// </summary>
        /// <param name="bytes"></param>
        public BitFlagArray(byte[] bytes)
        {
            if (Manual_Sizing) throw new Exception("update your ctor to call Set(...) manually");

            Init();
            Set(bytes);
        }

        /// <summary>
        /// make a bit array out of enum T
        /// </summary>
        public BitFlagArray()
        {
            if (!Manual_Sizing) Init();
        }

        /// <summary>
        /// sizes the array to Num_Bits
        /// </summary>
        protected void Init()
        {
            this.Init(Num_Bits);
        }

        /// <summary>
        /// implements/inherits the Name() ordinal 'description' of each bit for you
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        protected override string _Label(int i, int label_id)
        {
            return Name(i);
        }
    }
    #endregion
}
