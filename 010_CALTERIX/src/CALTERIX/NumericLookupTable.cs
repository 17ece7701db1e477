using System;
using System.Text;

namespace CALTERIX
{

    /// <summary>
    /// Lookup table mapping double values to tags; base class for the NumericByteLookupTable class.
    /// </summary>
    /// <typeparam name="TTag">The desired type for tag values</typeparam>
    public class NumericLookupTable<TTag> : INumericLookupTable
    {
        #region Public Members

        /// <summary>
        /// internally store a table of rows whereby each row has an integer index
        /// corresponding to the row, a double Value, and an object Tag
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
        /// if not null, round the value to the indicated decimal points on Add
        /// </summary>
        public int? Round_To_Decimal_Places_On_Add;

        /// <summary>
        /// the minimum value of the table
        /// </summary>
        public double Min_Value { get { return Table.First.Value; } }

        /// <summary>
        /// Cached on first read of Min_Tag or Max_Tag and never reset, so tags added or changed
        /// later are not reflected in either.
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
        public double Max_Value { get { return Table.Last.Value; } }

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
            /// Position of the row in Table; Add sets it to the count at append time and Sort
            /// renumbers it, so it only matches the list position after those.
            /// </summary>
            public int Index;
            public double Value;
            public TTag Tag;

            public override string ToString()
            {
                return StringUtils.Format("Index {}: Value={}, Tag={}", Index, Value, Tag);
            }

            public int CompareTo(TableItem other)
            {
                // Orders by Value alone; items with equal values compare as equal, so their
                // relative order after a sort is not defined by this comparison.
                return this.Value.CompareTo(other.Value);
            }
        } // end public class NumericLookupTable<TTag>.TableItem

        public class TableItemList : TIList<TableItem>
        {
            /// <summary>
            /// sort the table by tag, which will allow for binary search
            /// </summary>
            public void Sort_By_Tag()
            {
                // Casts each Tag to IComparable, so a tag type without that interface, or a null
                // tag, throws here.
                this.Sort((item1, item2) =>
                {
                    IComparable compare2 = (IComparable)item1.Tag;
                    IComparable compare1 = (IComparable)item2.Tag;
                    return compare2.CompareTo(compare1);
                });
            }
        }

        /// <summary>
        /// the largest number of decimal places of any value in the table
        /// </summary>
        public int Decimal_Places
        {
            // Scans every row on each read; the result is the largest count that
            // TIUtils.Decimal_Places reports for any value, and 0 on an empty table.
            get
            {
                int dec = 0;
                foreach (TableItem item in Table)
                    dec = Math.Max(dec, TIUtils.Decimal_Places(item.Value));
                return dec;
            }
        }

        #endregion

        #region Public Constructors
        /// <summary>
        /// default constructor
        /// </summary>
        public NumericLookupTable()
        {
        }

        /// <summary>
        /// create a range table with the given start and end value and increment
        /// </summary>
        /// <param name="start_value"></param>
        /// <param name="end_value"></param>
        /// <param name="increment"></param>
        /// <param name="always_create_end_value">if true, always create the end value, even if it exceeds the start plus x * increment; for example
        /// if you wante table from 1 to 100 by 32 and always_create_end_value is false, the table is [1, 33, 65, 97]; with always_create_end_value == true,
        /// the table is [1, 33, 65, 97, 100]</param>
        public NumericLookupTable(double start_value, double end_value, double increment, bool always_create_end_value)
        {
            // Start and end are rounded the same way as each generated value so that the end
            // comparison below sees matching representations.
            start_value = Round(start_value);
            end_value = Round(end_value);
            // Equal start and end also throws, even though the message says "not >=".
            if (end_value <= start_value) throw new TIException("end_value {} is not >= start_value {}", end_value, start_value);
            if (increment <= 0) throw new Exception("increment must be > 0");
            double value;
            // The loop variable is reassigned to its rounded form each pass, so accumulated
            // floating error in value += increment is trimmed before the next step and the next
            // comparison.
            for (value = start_value; value <= end_value; value += increment)
            {
                value = Round(value);
                Add(value);
            }
            // With start 1, end 100, increment 32 the loop adds 1, 33, 65, 97; 97 differs from
            // 100, so 100 is appended only when always_create_end_value is true.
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
        public NumericLookupTable(double start_value, double increment, int num_items)
        {
            // The increment is added before the first Add, so start_value itself is never in the
            // table: start 33, increment 2, num_items 5 gives 35, 37, 39, 41, 43.
            start_value = Round(start_value);
            if (increment <= 0) throw new Exception("increment must be > 0");
            // A num_items of zero or less leaves the table empty.
            for (int index = 1; index <= num_items; index++)
                Add(Round(start_value += increment));
        }
        #endregion

        #region Public Instance Methods

        /// <summary>
        /// append an item to the table
        /// </summary>
        /// <param name="value">the numeric value to use for matching</param>
        /// <returns>this new item</returns>
        public TableItem Add(double value)
        {
            return Add(value, default(TTag));
        }

        /// <summary>
        /// append an item to the table with Value and Tag
        /// </summary>
        /// <param name="value">the numeric value to use for matching</param>
        /// <param name="tag">the decoded form of the value, e.g. a string</param>
        /// <returns>this new item</returns>
        public TableItem Add(double value, TTag tag)
        {
            // The check runs on the value as passed, before the rounding below, so two values that
            // differ only past the rounding can both pass and end up equal.
            if (Validate_Adds && Length > 0 && value <= Table[Length - 1].Value)
                throw new TIException("items must be added to the lookup table in increasing value; trying to add {} after {}", value, this[Length - 1].Value);
            TableItem item = new TableItem();
            // Index is the count before the append, so it equals the item's position in Table
            // until a Sort renumbers it.
            item.Index = Length;
            if (Round_To_Decimal_Places_On_Add != null)
                value = TIUtils.Round(value, Round_To_Decimal_Places_On_Add.Value);
            // Every stored value is rounded to 7 significant digits even when no decimal-place
            // rounding is set; exact lookups compare against this rounded value.
            item.Value = TIUtils.Round_Scientific(value, 7);

            item.Tag = tag;
            this.Table.Add(item);
            return item;
        }

        /// <summary>
        /// look up a mapping from value to tag reacording to the mode specified, which can specify
        /// how to handle case when the value is not found exactly, or when the value is beyond the
        /// range of the table
        /// </summary>
        /// <param name="find_value">the value to find in effect, double? (nullable double), which is
        /// only allwed when the mode is "next" or "previous"; the intent is to get the first or last
        /// itemn if the value is missing</param>
        /// <param name="mode">exact only, nearest, or exact-or-under</param>
        /// <returns>the tag (if found)</returns>
        public TableItem Find(double? find_value, NumericLookupMode mode)
        {
            // An empty table returns null for every mode, before the null check, so a null
            // find_value with any mode gives null rather than an exception here.
            if (Length == 0) return null;
            // Only Next and Previous may take null; NextOrLast and PreviousOrFirst also accept a
            // nullable value but are rejected here when it is null.
            if (find_value == null && mode != NumericLookupMode.Next && mode != NumericLookupMode.Previous)
                throw new TIException("mode {} does not support a null find_value");
            switch (mode)
            {
                case NumericLookupMode.ExactOnly: return Find_Exact((double)find_value);
                case NumericLookupMode.Nearest: return Find_Nearest((double)find_value);
                case NumericLookupMode.ExactOrOver: return Find_Exact_Or_Over((double)find_value);
                case NumericLookupMode.ExactOrUnder: return Find_Exact_Or_Under((double)find_value);
                case NumericLookupMode.Next: return Find_Next(find_value);
                case NumericLookupMode.Previous: return Find_Previous(find_value);
                case NumericLookupMode.NextOrLast: return Find_Next_Or_Last(find_value);
                case NumericLookupMode.PreviousOrFirst: return Find_Previous_Or_First(find_value);
                default: throw new TIException("unknown mode {}", mode);
            }
        }

        /// <summary>
        /// same as previous routine, except specifying nullable double for the find_value, and returning the decoded Value or null
        /// </summary>
        /// <param name="find_value"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public double? Find_Value(double? find_value, NumericLookupMode mode)
        {
            TableItem item = Find(find_value, mode);
            if (item == null) return null;
            return item.Value;
        }

        /// <summary>
        /// same as Find_Decoded, except returns an item if the value is found, or the nearest value in the case
        /// that it is not found exactly
        /// </summary>
        /// <param name="find_value"></param>
        /// <returns>the tag (if found) or the entry with the nearest matching value (if not found); null
        /// if there are no entries in the table</returns>
        public virtual TableItem Find_Nearest(double find_value)
        {
            // Assumes the table is sorted ascending by Value; the first and last checks make the
            // clamp to the ends cheap and guarantee index - 1 below is never negative.
            if (Table.Count == 0)
                return null;
            else if (find_value <= Table.First.Value)
                return Table.First;
            else if (find_value >= Table.Last.Value)
                return Table.Last;
            // Linear scan; the first item above find_value is compared with the one before it.
            for (int index = 0; index < this.Length; index++)
            {
                TableItem item = Table[index];
                if (find_value == item.Value)
                    return item;
                if (item.Value > find_value)
                {
                    TableItem item_prev = Table[index - 1];
                    // Ties go to the higher item: for 10 and 20, find 15 returns 20.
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
        public TableItem Find_Exact(double find_value)
        {
            // Exact double equality against values already rounded by Add, so a caller's value
            // must round to the same double to match.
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
        public TableItem Find_Exact_Or_Under(double find_value)
        {
            // Throws on an empty table since Table.First is read directly; Find guards that case
            // but direct callers do not.
            if (find_value < Table.First.Value) return null;
            // Scans from the end so the largest value not above find_value is returned; relies on
            // ascending order.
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
        public TableItem Find_Exact_Or_Over(double find_value)
        {
            // As with Find_Exact_Or_Under, an empty table is not guarded when this is called
            // directly.
            if (find_value > Table.Last.Value) return null;
            // Scans from the start so the smallest value not below find_value is returned.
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
        public TableItem Find_Next(double? current_value)
        {
            // Null means start from the beginning, so the first item is returned.
            if (current_value == null) return Table.First;
            double current_no_null = (double)current_value;
            if (current_no_null >= Table.Last.Value)
                return null;
            // A value below the table start yields the first item rather than null.
            if (current_no_null < Table.First.Value) return Table.First;
            // Exact_Or_Over returns a value that is equal or greater than the current_value
            TableItem over_item = Find_Exact_Or_Over(current_no_null);
            // On an exact match the next strictly greater value is wanted, skipping any later rows
            // with the same value.
            if (over_item.Value == current_no_null)
            {
                for (int i = over_item.Index + 1; i < this.Table.Length; i++)
                    if (Table[i].Value > current_no_null)
                        return Table[i];
                // Unreachable in a sorted table since current_no_null is below the last value,
                // which must be greater.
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
        public TableItem Find_Next_Or_Last(double? current_value)
        {
            TableItem next_item = Find_Next(current_value);
            if (next_item == null) return Table.Last;
            return next_item;
        }

        /// <summary>
        /// find the item just before the current value, or null if current value is the beginning; if the current_value is null,
        /// the last item is returned
        /// </summary>
        /// <param name="current_value"></param>
        /// <returns>the item just before the current value (which may not already be in the table), or
        /// null if the current value is at or before the first value in the table</returns>
        public TableItem Find_Previous(double? current_value)
        {
            // Null means start from the end, so the last item is returned.
            if (current_value == null) return Table.Last;
            double current_no_null = (double)current_value;
            if (current_no_null <= Table.First.Value)
                return null;
            // A value past the table end yields the last item rather than null.
            if (current_no_null > Table.Last.Value) return Table.Last;
            // Exact_Or_Under returns a value that is equal or less than the current_value
            TableItem under_item = Find_Exact_Or_Under(current_no_null);
            // On an exact match the previous strictly smaller value is wanted, skipping earlier
            // duplicates.
            if (under_item.Value == current_no_null)
            {
                // Walks from the matched row's Index, which only matches its position in Table
                // after Add or Sort has set it.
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
        public TableItem Find_Previous_Or_First(double? current_value)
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
            // Calls Equals on each stored tag, so a null stored tag throws when TTag is a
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
            // Throws InvalidCastException if the object is not exactly TTag; a boxed int does not
            // unbox to byte.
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
            // typeof comparisons pick the conversion for the tag type; any other TTag falls
            // through to the exception.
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
        /// if the tag cannot be found, return NaN
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public Double Find_Tag_Or_NaN(TTag tag)
        {
            TableItem item = Find_Tag(tag);
            if (item == null) return Double.NaN;
            return item.Value;
        }

        /// <summary>
        /// if the tag cannot be found, return null
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public double? Find_Tag_Or_Null(TTag tag)
        {
            TableItem item = Find_Tag(tag);
            if (item == null) return null;
            return item.Value;
        }

        /// <summary>
        /// if the tag cannot be found, return the specified default value
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        public Double Find_Tag_Or_Default(TTag tag, double default_value)
        {
            TableItem item = Find_Tag(tag);
            if (item == null) return default_value;
            return item.Value;
        }

        /// <summary>
        /// return true if the value is between the minimum and maximum
        /// of the table
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public bool In_Table(double value)
        {
            // Checks only the range between first and last, not membership; with a gap, a value
            // inside the range but absent still returns true. An empty table throws.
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
            // Sorting moves rows without touching Index, so the loop below restores Index to each
            // row's new position.
            Table.Sort();
            for (int i = 0; i < this.Length; i++)
                this[i].Index = i; // force the index back to be correct
        }

        /// <summary>
        /// output the lookup table
        /// </summary>
        public void Write_Table(String outfile, LineOutputFormat format)
        {
            // Close is skipped if Write_Table throws, since there is no try/finally.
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
            // A null tag prints the row index in hex as the encoded column in place of Format_Tag.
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
        public virtual string Format_Value(double value)
        {
            return value.ToString();
        }

        public double Value(int i)
        {
            return this[i].Value;
        }

        public object Tag(int i)
        {
            return this[i].Tag;
        }

        #endregion

        #region Private Methods

        private void Validate(double start_value, double end_value)
        {
            if (end_value <= start_value) throw new TIException("end_value {} is snot >= start_value {}", end_value, start_value);
        }

        /// <summary>
        /// Range constructors round to 5 significant digits, while Add then applies 7.
        /// </summary>
        private double Round(double value)
        {
            return TIUtils.Round_Scientific(value, 5);
        }

        /// <summary>
        /// if the Min and Max Tag have not been calulated, calculate them
        /// </summary>
        private void Calc_Min_Max_Tag_If_Needed()
        {
            if (!Min_Max_Tag_Calculated)
            {
                // Sorting a copy of the tags leaves the table order untouched; an empty table or
                // tags with no ordering make this fail.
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

    public class NumericByteLookupTable : NumericLookupTable<byte>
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
        public void Add_Next(double value)
        {
            // The tag is the row count before the add, so the tags run 0, 1, 2 and so on; the cast
            // wraps to 0 after 255 rows.
            Add(value, (byte)this.Length);
        }

        /// <summary>
        /// add the next value described as 0b, e.g. "0b0011110", and the value (analog)
        /// </summary>
        public TableItem Add_Binary(double value, string tag_as_binary_string)
        {
            // Parsing is done by BitUtils before the add, so a bad string throws without changing
            // the table.
            byte tag = BitUtils.Parse_Binary_Byte(tag_as_binary_string);
            return Add(value, tag);
        }

        /// <summary>
        /// SWITCHED ORDER FOR BACKWARDS COMPATIBILITY
        /// </summary>
        public TableItem Add_Binary(string tag_as_binary_string, double value)
        {
            return Add_Binary(value, tag_as_binary_string);
        }

        /// <summary>
        /// create a byte lookup table for 2^bit_pos_to_value.Length entries, where the bit position indicates
        /// the binary value to add to the accumulated tag, e.g. a bit table with the value of 1, 10, and 1000
        /// would result in values 0, 1, 10, 11, 100, 101, 110, 111, 1000, 1001, 1100, 1101, 1110, 1111
        /// </summary>
        /// <param name="bit_pos_to_double">the value of having the indexed (LSB=0) bit in the array which will have 2^length entries</param>
        /// <returns></returns>
        public void Add_Bit_Table(params double[] bit_pos_to_double)
        {
            // The sums do not come out in ascending order of i, so order checks are turned off and
            // the table is sorted at the end; Validate_Adds stays false afterwards.
            this.Validate_Adds = false;
            // For values 1, 10 and 1000 this makes 8 rows, with tags 0 to 7 and values from 0 to
            // 1011.
            int hi = (int)Math.Pow(2, bit_pos_to_double.Length);
            for (int i = 0; i < hi; i++)
            {
                double tag = 0;
                for (int b = 0; b < bit_pos_to_double.Length; b++)
                    if (BitUtils.Is_Bit_Set((byte)i, b))
                        tag += bit_pos_to_double[b];
                // The value is the sum of weights for the set bits, and the tag is the bit pattern
                // i itself.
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
        public void Add_Sign_And_Magnitude(SignMode sign_mode, int num_bits, double base_value)
        {
            if (num_bits < 2)
                throw new Exception("num_bits must be a number 2 or greater");
            // For num_bits 8 the sign bit is 128 and magnitudes run 1 to 127.
            byte sign = (byte)Math.Pow(2, num_bits - 1);

            this.Validate_Adds = false;
            // Only one zero row is added, tagged 0x00; the negative-zero pattern with only the
            // sign bit set gets no row.
            Add(0, (byte)0);
            double done = 0;
            // With num_bits 9 or more, both the sign and max wrap when cast to byte, and the loop
            // condition i <= 255 never ends.
            byte max = (byte)BitUtils.Max_Unsigned_Integer(num_bits - 1);
            for (byte i = 1; i <= max; i++)
            {
                // done grows by base_value each step, so magnitude i maps to i * base_value: with
                // base 0.5, tag 3 is 1.5.
                done += base_value;
                byte tag2 = (byte)(sign + i);
                // OneIsNegative puts the sign bit on the negative value; OneIsPositive puts it on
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
            // Rows are added as alternating positive and negative values, so sorting orders them
            // and renumbers Index before adding checks are turned back on.
            Sort();
            this.Validate_Adds = true;
        }
    }
}
