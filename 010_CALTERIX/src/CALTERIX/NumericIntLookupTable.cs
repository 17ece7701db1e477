using System;
using System.Text;

namespace CALTERIX
{

    /// <summary>
    /// Lookup table mapping int values to tags; base class for the IntNumericByteLookupTable class.
    /// </summary>
    /// <typeparam name="TTag">The desired type for Tag values</typeparam>
    public class IntNumericLookupTable<TTag> : IIntNumericLookupTable
    {
        #region Public Members

        /// <summary>
        /// internally store a table of rows whereby each row has an integer index
        /// corresponding to the row, an int Value, and an object Tag
        /// </summary>
        public TableItemList Table = new TableItemList();

        /// <summary>
        /// indexer you can use to access the table, e.g. table[3] will return the 4th item, i.e. table[0] is the first item
        /// </summary>
        public TableItem this[int i]
        {
            get { return Table[i]; }
            set { Table[i] = value; }
        }

        /// <summary>
        /// if true (the default for backwards compatibility) validate that all adds are strictly greater than the previous;
        /// if set false, don't require sorted order
        /// </summary>
        public bool Validate_Adds = true;

        /// <summary>
        /// the length of the table
        /// </summary>
        public int Length { get { return Table.Count; } }

        /// <summary>
        /// the minimum value of the table
        /// </summary>
        public int Min_Value { get { return Table.First.Value; } }

        /// <summary>
        /// Cached on first read of Min_Tag or Max_Tag and never reset, so later changes to the tags
        /// are not reflected.
        /// </summary>
        private bool Min_Max_Tag_Calculated = false;
        private TTag _Min_Tag;
        /// <summary>
        /// the minimum tag of the table; (Note: calling this FIRST calls code to search the entire table)
        /// </summary>
        public TTag Min_Tag { get { Calc_Min_Max_Tag_If_Needed(); return _Min_Tag; } }

        /// <summary>
        /// the maximum value of the table
        /// </summary>
        public int Max_Value { get { return Table.Last.Value; } }

        private TTag _Max_Tag;
        /// <summary>
        /// the maximumt tag of the table; (Note: calling this FIRST calls code to search the entire table)
        /// </summary>
        public TTag Max_Tag { get { Calc_Min_Max_Tag_If_Needed(); return _Max_Tag; } }

        /// <summary>
        /// sort by Value
        /// </summary>
        public class TableItem : IComparable<TableItem>
        {
            /// <summary>
            /// Set from the count at append time and renumbered by Sort; it tracks the position in
            /// Table only through those two paths.
            /// </summary>
            public int Index;
            public int Value;
            public TTag Tag;

            public override string ToString()
            {
                return StringUtils.Format("Index {}: Value={}, Tag={}", Index, Value, Tag);
            }

            public int CompareTo(TableItem other)
            {
                // Orders by Value alone, so equal values keep no defined order after a sort.
                return this.Value.CompareTo(other.Value);
            }
        } // end public class IntNumericLookupTable<TTag>.TableItem

        public class TableItemList : TIList<TableItem>
        {
            /// <summary>
            /// sort the table by tag, which will allow for binary search
            /// </summary>
            public void Sort_By_Tag()
            {
                // Each Tag is cast to IComparable, so a null tag or a type without that interface
                // throws.
                this.Sort((item1, item2) =>
                {
                    IComparable compare2 = (IComparable)item1.Tag;
                    IComparable compare1 = (IComparable)item2.Tag;
                    return compare2.CompareTo(compare1);
                });
            }
        }

        #endregion

        #region Public Constructors
        /// <summary>
        /// default constructor
        /// </summary>
        public IntNumericLookupTable()
        {
        }

        /// <summary>
        /// create a range table with the given start and end value and increment
        /// </summary>
        /// <param name="start_value"></param>
        /// <param name="end_value"></param>
        /// <param name="increment"></param>
        public IntNumericLookupTable(int start_value, int end_value, int increment, bool always_create_end_value)
        {
            // Equal start and end throws even though the message says "not >=".
            if (end_value <= start_value) throw new TIException("end_value {} is not >= start_value {}", end_value, start_value);
            if (increment <= 0) throw new Exception("increment must be > 0");
            int value;
            // value += increment can overflow past int.MaxValue when end_value is near it,
            // wrapping negative and looping on.
            for (value = start_value; value <= end_value; value += increment)
                Add(value);
            // For start 1, end 100, step 32 the loop gives 1, 33, 65, 97, and 100 is appended only
            // when always_create_end_value is true.
            if (Table.Last.Value != end_value && always_create_end_value)
                Add(end_value);
        }

        /// <summary>
        /// create a table using a start value, increment, and num_items, e.g. for 
        /// start value = 33, increment = 2, num_items = 5, the table would be [35, 37, 39, 41, 43]
        /// </summary>
        /// <param name="start_value"></param>
        /// <param name="increment"></param>
        /// <param name="num_items"></param>
        public IntNumericLookupTable(int start_value, int increment, int num_items)
        {
            if (increment <= 0) throw new Exception("increment must be > 0");
            // The first Add already includes one increment, so start_value itself is never in the
            // table; a num_items of zero or less adds nothing.
            for (int index = 1; index <= num_items; index++)
                Add(start_value += increment);
        }
        #endregion

        #region Public Instance Methods
        /// <summary>
        /// append an item to the table
        /// </summary>
        /// <param name="value">the numeric value to use for matching</param>
        /// <returns>this new item</returns>
        public TableItem Add(int value)
        {
            return Add(value, default(TTag));
        }

        /// <summary>
        /// append an item to the table with Value and Tag
        /// </summary>
        /// <param name="value">the numeric value to use for matching</param>
        /// <param name="tag">the decoded form of the value, e.g. a string</param>
        /// <returns>this new item</returns>
        public TableItem Add(int value, TTag tag)
        {
            // Strictly increasing order is required unless Validate_Adds is false, which the
            // searches below depend on.
            if (Validate_Adds && Length > 0 && value <= Table[Length - 1].Value)
                throw new TIException("items must be added to the lookup table in increasing value; trying to add {} after {}", value, this[Length - 1].Value);
            TableItem item = new TableItem();
            // Index is the count before the append, so it matches the position until a Sort
            // renumbers it.
            item.Index = Length;
            item.Value = value;
            item.Tag = tag;
            this.Table.Add(item);
            return item;
        }

        /// <summary>
        /// look up a mapping from value to tag reacording to the mode specified, which can specify
        /// how to handle case when the value is not found exactly, or when the value is beyond the
        /// range of the table
        /// </summary>
        /// <param name="find_value">the value to find in effect, int? (nullable int), which is
        /// only allwed when the mode is "next" or "previous"; the intent is to get the first or last
        /// itemn if the value is missing</param>
        /// <param name="mode">exact only, nearest, or exact-or-under</param>
        /// <returns>the tag (if found)</returns>
        public TableItem Find(int? find_value, NumericLookupMode mode)
        {
            // An empty table returns null for every mode before the null check runs.
            if (Length == 0) return null;
            // NextOrLast and PreviousOrFirst are rejected here when the value is null, even though
            // their own methods accept null.
            if (find_value == null && mode != NumericLookupMode.Next && mode != NumericLookupMode.Previous)
                throw new TIException("mode {} does not support a null find_value");
            switch (mode)
            {
                case NumericLookupMode.ExactOnly: return Find_Exact((int)find_value);
                case NumericLookupMode.Nearest: return Find_Nearest((int)find_value);
                case NumericLookupMode.ExactOrOver: return Find_Exact_Or_Over((int)find_value);
                case NumericLookupMode.ExactOrUnder: return Find_Exact_Or_Under((int)find_value);
                case NumericLookupMode.Next: return Find_Next(find_value);
                case NumericLookupMode.Previous: return Find_Previous(find_value);
                case NumericLookupMode.NextOrLast: return Find_Next_Or_Last(find_value);
                case NumericLookupMode.PreviousOrFirst: return Find_Previous_Or_First(find_value);
                default: throw new TIException("unknown mode {}", mode);
            }
        }

        /// <summary>
        /// same as previous routine, except specifying nullable int for the find_value, and returning the decoded Value or null
        /// </summary>
        /// <param name="find_value"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public int? Find_Value(int? find_value, NumericLookupMode mode)
        {
            TableItem item = Find(find_value, mode);
            if (item == null) return null;
            return item.Value;
        }

        /// <summary>
        /// same as Find, except returns an item if the value is found, or the nearest value in the case
        /// that it is not found exactly
        /// </summary>
        /// <param name="find_value"></param>
        /// <returns>the tag (if found) or the entry with the nearest matching value (if not found); null
        /// if there are no entries in the table</returns>
        public TableItem Find_Nearest(int find_value)
        {
            // Clamps to the ends first, so the index - 1 read below always has an item before it.
            if (Table.Count == 0)
                return null;
            else if (find_value <= Table.First.Value)
                return Table.First;
            else if (find_value >= Table.Last.Value)
                return Table.Last;
            for (int index = 0; index < this.Length; index++)
            {
                TableItem item = Table[index];
                if (find_value == item.Value)
                    return item;
                if (item.Value > find_value)
                {
                    TableItem item_prev = Table[index - 1];
                    // Ties go to the higher item: between 10 and 20, 15 returns 20.
                    if (item.Value - find_value <= find_value - item_prev.Value)
                        return item;
                    else
                        return item_prev;
                }
            }
            // Reached only if no item exceeds find_value, which the clamp above rules out for a
            // sorted table.
            return Table.Last;
        }

        /// <summary>
        /// looks up the item where the value is exactly the DecodedValue (i.e. a
        /// linear search; no attempt to get cute is worthwhilee)
        /// </summary>
        /// <param name="decoded_value">the value to match assuming that number1 is the value to match</param>
        /// <returns>the tag value or null if no match found</returns>
        public TableItem Find_Exact(int find_value)
        {
            foreach (TableItem item in Table)
                if (item.Value == find_value)
                    return item;
            return null;
        }

        /// <summary>
        /// find the item exactly equal to the value, and if that can't be found,
        /// the item that is just under (or null if value == that the value is less than the first numeric value)
        /// </summary>
        /// <param name="decoded_value">the value to match assuming that number1 is the value to match</param>
        /// <returns>the tag value or null if no match found</returns>
        public TableItem Find_Exact_Or_Under(int find_value)
        {
            // Table.First throws on an empty table when this is called directly rather than
            // through Find.
            if (find_value < Table.First.Value) return null;
            // Scans from the end for the largest value not above find_value; relies on ascending
            // order.
            for (int i = Table.Count - 1; i >= 0; i--)
                if (find_value >= Table[i].Value)
                    return Table[i];
            throw new Exception("coding error");
        }

        /// <summary>
        /// find the item exactly equal to the value, and if that can't be found,
        /// the item that is just over (or null if value == that the value is greate than the last numeric value)
        /// </summary>
        /// <param name="decoded_value">the value to match assuming that number1 is the value to match</param>
        /// <returns>the tag value or null if no match found</returns>
        public TableItem Find_Exact_Or_Over(int find_value)
        {
            // When called directly, an empty table is not guarded.
            if (find_value > Table.Last.Value) return null;
            // Scans from the start for the smallest value not below find_value.
            for (int i = 0; i < Table.Count; i++)
                if (find_value <= Table[i].Value)
                    return Table[i];
            throw new Exception("coding error");
        }

        /// <summary>
        /// find the item just after the current value, or null if current value is the end
        /// </summary>
        /// <param name="current_value"></param>
        /// <returns>the item just after the current value (which may not already be in the table), or
        /// null if the current value is at or beyond the last value in the table</returns>
        public TableItem Find_Next(int? current_value)
        {
            // Null means start from the beginning, so the first item is returned.
            if (current_value == null) return Table.First;
            int current_no_null = (int)current_value;
            if (current_no_null >= Table.Last.Value)
                return null;
            // A value below the table start gives the first item rather than null.
            if (current_no_null < Table.First.Value) return Table.First;
            // Exact_Or_Over returns a value that is equal or greater than the current_value
            TableItem over_item = Find_Exact_Or_Over(current_no_null);
            // On an exact match it skips ahead to the next strictly greater value, passing any
            // duplicates.
            if (over_item.Value == current_no_null)
            {
                for (int i = over_item.Index + 1; i < this.Table.Length; i++)
                    if (Table[i].Value > current_no_null)
                        return Table[i];
                throw new Exception("NumericLookupTable.Find_Next(): should never get here");
            }
            return over_item;
        }

        /// <summary>
        /// same as Find_Next, except when at the end, gets the last item, i.e.
        /// you always the getnext value, though at the end in repeats the current
        /// value
        /// </summary>
        /// <param name="current_value"></param>
        /// <returns></returns>
        public TableItem Find_Next_Or_Last(int? current_value)
        {
            TableItem next_item = Find_Next(current_value);
            if (next_item == null) return Table.Last;
            return next_item;
        }

        /// <summary>
        /// find the item just before the current value, or null if current value is the beginning
        /// </summary>
        /// <param name="current_value"></param>
        /// <returns>the item just before the current value (which may not already be in the table), or
        /// null if the current value is at or before the first value in the table</returns>
        public TableItem Find_Previous(int? current_value)
        {
            // Null means start from the end, so the last item is returned.
            if (current_value == null) return Table.Last;
            int current_no_null = (int)current_value;
            if (current_no_null <= Table.First.Value)
                return null;
            // A value past the table end gives the last item rather than null.
            if (current_no_null > Table.Last.Value) return Table.Last;
            // Exact_Or_Under returns a value that is equal or less than the current_value
            TableItem under_item = Find_Exact_Or_Under(current_no_null);
            // On an exact match it steps back to the next strictly smaller value, passing any
            // duplicates.
            if (under_item.Value == current_no_null)
            {
                for (int i = under_item.Index - 1; i >= 0; i--)
                    if (Table[i].Value < current_no_null)
                        return Table[i];
                throw new Exception("NumericLookupTable.Find_Previous(): should never get here");
            }
            return under_item;
        }

        /// <summary>
        /// same as Find_Previous, except when at the beginning, gets the first item, i.e.
        /// you always get the previous value, though at the beginning it repeats the current
        /// value
        /// </summary>
        /// <param name="current_value"></param>
        /// <returns></returns>
        public TableItem Find_Previous_Or_First(int? current_value)
        {
            TableItem previous_item = Find_Previous(current_value);
            if (previous_item == null) return Table.First;
            return previous_item;
        }

        /// <summary>
        /// return the table item for the tag or null if the tag is not found
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public TableItem Find_Tag(TTag tag)
        {
            // Equals is called on each stored tag, so a null stored tag throws when TTag is a
            // reference type.
            foreach (TableItem item in this.Table)
                if (item.Tag.Equals(tag))
                    return item;
            return null;
        }

        /// <summary>
        /// the type of the tag is unknown at compile time
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public TableItem oFind_Tag(object tag)
        {
            // The object must be exactly TTag when boxed, otherwise the unboxing cast throws.
            return Find_Tag((TTag)tag);
        }

        /// <summary>
        /// FOR BACKWARDS COMPATIBILITY ONLY and other very special types of defensiveness... try to call Find_Tag(TTag tag) if
        /// possible; converts the bytes to the tag type, which may be one of byte, UInt16, UInt32 or UInt64
        /// </summary>
        /// <param name="tag_as_bytes"></param>
        /// <returns></returns>
        public TableItem Find_Tag(byte[] tag_as_bytes)
        {
            if (tag_as_bytes == null) return null;
            // A byte tag uses only the first array element; an empty array throws.
            if (typeof(TTag) == typeof(byte))
                return oFind_Tag(tag_as_bytes[0]);
            if (typeof(TTag) == typeof(UInt16))
                return oFind_Tag(BitUtils.To_UInt16(tag_as_bytes));
            if (typeof(TTag) == typeof(uint))
                return oFind_Tag(BitUtils.To_UInt32(tag_as_bytes));
            if (typeof(TTag) == typeof(ulong))
                return oFind_Tag(BitUtils.To_UInt64(tag_as_bytes));
            throw new TIException("don't know how to convert {} length byte array {} to a {}", tag_as_bytes.Length, BitUtils.Format_Hex(tag_as_bytes), typeof(TTag));
        }

        /// <summary>
        /// if the tag cannot be found, return 0 (this is for convenience for an analog table
        /// where the value would convert to zero)
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public int Find_Tag_Or_Zero(TTag tag)
        {
            TableItem item = Find_Tag(tag);
            // Zero is also returned when the tag is found and its value is 0, so callers cannot
            // tell the two apart.
            if (item == null) return 0;
            return item.Value;
        }

        /// <summary>
        /// if the tag cannot be found, return the specified default value
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public int Find_Tag_Or_Default(TTag tag, int default_value)
        {
            TableItem item = Find_Tag(tag);
            if (item == null) return default_value;
            return item.Value;
        }

        /// <summary>
        /// if the tag cannot be found, return null
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public int? Find_Tag_Or_Null(TTag tag)
        {
            TableItem item = Find_Tag(tag);
            if (item == null) return null;
            return item.Value;
        }

        /// <summary>
        /// return true if the value is between the minimum and maximum
        /// of the table
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public bool In_Table(int value)
        {
            // Tests the range only, not membership; an empty table throws.
            return value >= Table.First.Value && value <= Table.Last.Value;
        }

        /// <summary>
        /// return a detailed string of the value to index mapping
        /// </summary>
        /// <returns></returns>
        public string ToDetailedString()
        {
            StringBuilder b = new StringBuilder();
            foreach (TableItem item in this.Table)
                b.Append(item.ToString() + Environment.NewLine);
            return b.ToString();
        }

        /// <summary>
        /// sorts the table in place
        /// </summary>
        public void Sort()
        {
            // Sorting leaves Index stale, so the loop below resets each row's Index to its new
            // position.
            Table.Sort();
            for (int i = 0; i < this.Length; i++)
                this[i].Index = i; // force the index back to be correct
        }

        /// <summary>
        /// output the lookup table
        /// </summary>
        public void Write_Table(String outfile, LineOutputFormat format)
        {
            // If writing throws, Close is skipped since there is no try/finally.
            LineOutput lo = new LineOutput(outfile, format);
            Write_Table(lo, true);
            lo.Close();
        }

        /// <summary>
        /// output the lookup table, with an optional header line "Index, Encoded, Decoded" at the top
        /// </summary>
        /// <param name="output"></param>
        /// <param name="add_header"></param>
        public void Write_Table(LineOutput output, bool add_header)
        {
            if (add_header) output.Write_Header("Index", "Encoded", "Decoded");
            // A row with no tag prints its own index in hex as the encoded column.
            foreach (TableItem items in Table)
                if (items.Tag == null)
                    output.Write_Params(items.Index, "0x" + items.Index.ToString("X"), Format_Value(items.Value));
                else
                    output.Write_Params(items.Index, Format_Tag(items.Tag), Format_Value(items.Value));
        }

        /// <summary>
        /// output the lookup table
        /// </summary>
        /// <param name="output"></param>
        public void Write_Table(LineOutput output)
        {
            Write_Table(output, true);
        }

        /// <summary>
        /// format the tag using the Tag_To_Encode_Format
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public virtual string Format_Tag(TTag tag)
        {
            if (tag == null) return "";
            return tag.ToString();
        }

        /// <summary>
        /// format the value
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public virtual string Format_Value(int value)
        {
            return value.ToString();
        }

        public int Value(int i)
        {
            return this[i].Value;
        }

        public object Tag(int i)
        {
            return this[i].Tag;
        }

        #endregion

        #region Private Methods

        private void Validate(int start_value, int end_value)
        {
            if (end_value <= start_value) throw new TIException("end_value {} is snot >= start_value {}", end_value, start_value);
        }

        /// <summary>
        /// if the Min and Max Tag have not been calulated, calculate them
        /// </summary>
        private void Calc_Min_Max_Tag_If_Needed()
        {
            if (!Min_Max_Tag_Calculated)
            {
                // The tags are sorted as a copy; an empty table or tags with no ordering will fail
                // here.
                TIList<TTag> list = new TIList<TTag>(Table.Count);
                foreach (TableItem item in Table)
                    list.Add(item.Tag);
                list.Sort();
                _Min_Tag = list.First;
                _Max_Tag = list.Last;
                Min_Max_Tag_Calculated = true;
            }
        }

        #endregion
    }

    public class IntNumericByteLookupTable : IntNumericLookupTable<byte>
    {
        /// <summary>
        /// format byte tag as hex
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public override string Format_Tag(byte tag)
        {
            return "0x" + tag.ToString("X2");
        }

        /// <summary>
        /// Add the value with a tag that is 1 greater than the last tag added, and will thus
        /// generate zers on the first add
        /// </summary>
        /// <param name="value"></param>
        public void Add_Next(int value)
        {
            // The tag is the row count before the add, so tags run 0, 1, 2 and so on, wrapping
            // after 255 rows.
            Add(value, (byte)this.Length);
        }

        /// <summary>
        /// add the next value described as 0b, e.g. "0b0011110", and the value (analog)
        /// </summary>
        public TableItem Add_Binary(int value, string tag_as_binary_string)
        {
            byte tag = BitUtils.Parse_Binary_Byte(tag_as_binary_string);
            return Add(value, tag);
        }

        /// <summary>
        /// SWITCHED ORDER FOR BACKWARDS COMPATIBILITY
        /// </summary>
        public TableItem Add_Binary(string tag_as_binary_string, int value)
        {
            return Add_Binary(value, tag_as_binary_string);
        }

        /// <summary>
        /// create a byte lookup table for 2^bit_pos_to_value.Length entries, where the bit position indicates
        /// the binary value to add to the accumulated tag, e.g. a bit table with the value of 1, 10, and 1000
        /// would result in values 0, 1, 10, 11, 100, 101, 110, 111, 1000, 1001, 1100, 1101, 1110, 1111
        /// </summary>
        /// <param name="bit_pos_to_int">the value of having the indexed (LSB=0) bit in the array which will have 2^length entries</param>
        /// <returns></returns>
        public void Add_Bit_Table(params int[] bit_pos_to_int)
        {
            // The sums are not in ascending order of i, so order checks stay off and the table is
            // sorted at the end.
            this.Validate_Adds = false;
            // With weights 1, 10 and 1000 this produces 8 rows with tags 0 to 7.
            int hi = (int)Math.Pow(2, bit_pos_to_int.Length);
            for (int i = 0; i < hi; i++)
            {
                int tag = 0;
                for (int b = 0; b < bit_pos_to_int.Length; b++)
                    if (BitUtils.Is_Bit_Set((byte)i, b))
                        tag += bit_pos_to_int[b];
                // The value is the sum of the set bits' weights, and the tag is the bit pattern.
                Add(tag, (byte)i);
            }
            this.Sort();
        }

        public enum SignMode { OneIsNegative, OneIsPositive };

        /// <summary>
        /// create a sign & magnitude byte lookup table assuming that the MSB is the sign, and the rest of the bits
        /// are magnitude measured from 0x00 = zero; generate output assuming the bit value of sign
        /// </summary>
        /// <param name="sign_mode">the method for encoding sign and magnitude</param>
        /// <param name="num_bits">the number of bits; the maximum magnitude is 2^(num_bits - 1)</param>
        /// <param name="base_value">base_value</param>
        public void Add_Sign_And_Magnitude(SignMode sign_mode, int num_bits, int base_value)
        {
            if (num_bits < 2)
                throw new Exception("num_bits must be a number 2 or greater");
            // For num_bits 4 the sign bit is 8 and magnitudes run 1 to 7.
            byte sign = (byte)Math.Pow(2, num_bits - 1);

            this.Validate_Adds = false;
            // Only one zero row is added, with tag 0; the pattern with just the sign bit set is
            // left out.
            Add(0, (byte)0);
            int done = 0;
            // From num_bits 9 up, the byte casts wrap and the byte loop below cannot end.
            byte max = (byte)BitUtils.Max_Unsigned_Integer(num_bits - 1);
            for (byte i = 1; i <= max; i++)
            {
                // Magnitude i maps to i * base_value: with base 5 and num_bits 3, tags 1 to 3 give
                // 5, 10 and 15.
                done += base_value;
                byte tag2 = (byte)(sign + i);
                // OneIsNegative sets the sign bit on the negative entry; OneIsPositive sets it on
                // the positive one.
                if (sign_mode == SignMode.OneIsNegative)
                {
                    Add(done, i);
                    Add(-done, tag2);
                }
                else
                {
                    Add(done, tag2);
                    Add(-done, i);
                }
            }
            // Rows go in as alternating positive and negative values; sorting orders them and
            // fixes Index before checks are turned back on.
            Sort();
            this.Validate_Adds = true;
        }
    }
}
