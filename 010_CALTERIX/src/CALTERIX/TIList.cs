/*
 * Extends List<T> with end accessors, padding, shallow or deep cloning, reordering by reference
 * and joined string output. It also adds StringList, a list of strings built from arbitrary
 * objects. String output runs through one ToString overload that walks the indices, keeps the
 * items a delegate accepts and formats each one by index. Derived lists change that output by
 * overriding ToItemString, ToItemHTML, IncludeInToString and the empty-text hooks. After_Clone
 * lets them finish a clone.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using CALTERIX;


namespace CALTERIX {
    public class TIList<T> : List<T>, ICloneable {
        /// <summary>
        /// Both ends go through the List&lt;T&gt; indexer, so on an empty list they throw
        /// ArgumentOutOfRangeException rather than returning a default.
        /// </summary>
        public T Last {
            get { return this[Count - 1]; }
            set { this[Count - 1] = value; }
        }


        public T First {
            get { return this[0]; }
            set { this[0] = value; }
        }


        public int Length {
            get { return Count; }
        }


        public TIList() : base() { } //Using these base classes prevents the use of "items.Add(<item_array_containing_one_item>)"

        public TIList(int capacity) : base(capacity) { }

        /// <summary>
        /// With create_null_elements, the list is padded to capacity with default(T) values, so
        /// TIList&lt;int&gt;(3, true) holds 0, 0, 0 and indexes up to capacity - 1 can be assigned
        /// at once.
        /// </summary>
        public TIList(int capacity, bool create_null_elements) : base(capacity) {
            if (create_null_elements) Grow(capacity);
        }

        public TIList(params T[] initial_elements) : base() {
            AddRange(initial_elements);
        }

        /// <summary>
        /// Copy builds a plain TIList&lt;T&gt; with the same items, so ICloneable callers get a
        /// shallow copy whose type is TIList&lt;T&gt; even for derived lists.
        /// </summary>
        object ICloneable.Clone() {
            return Copy();
        }
        public TIList<T> Copy() {
            TIList<T> Return = new TIList<T>();
            foreach (T item in this) Return.Add(item);
            return Return;
        }
        /// <summary>
        /// Unlike Copy, this creates an instance of the list's own runtime type through its
        /// parameterless constructor (non-public allowed), so a derived list needs one. Deep mode
        /// clones each item with TIUtils.Clone, and After_Clone then runs on the filled clone.
        /// </summary>
        public IList<T> Clone(CloneMode mode) {
            IList<T> Return = (IList<T>)Activator.CreateInstance(this.GetType(), true);
            foreach (T item in this) {
                if (mode == CloneMode.Shallow) Return.Add(item);
                else Return.Add(TIUtils.Clone<T>(CloneMode.Deep, item));
            }
            After_Clone(mode, Return);
            return Return;
        }

        public delegate string FormatItemDelegate(int index);
        public delegate bool IncludeItemDelegate(int index);

        /// <summary>
        /// Each new T[1] is a one-element array holding default(T), which the params Add adds as
        /// one item. Nothing happens when size is at most Count.
        /// </summary>
        public virtual void Grow(int size) {
            for (int x = Count; x < size; x++) this.Add(new T[1]);
        }

        /// <summary>
        /// A null array adds one default(T) item rather than throwing; otherwise every element is
        /// added in order.
        /// </summary>
        public virtual void Add(params T[] item_list) {
            if (item_list == null) {
                base.Add(default(T)); return;
            } foreach (T item in item_list) base.Add(item);
        }
        public virtual string Join(string sep) {
            return Join(sep, sep);
        }
        /// <summary>
        /// Joins the items up to the second-to-last with standard_sep and attaches the last with
        /// sep_for_last_string, so a, b, c with ", " and " and " give "a, b and c". An empty list
        /// gives "" and a single item gives just that item. Unlike ToString, every item is
        /// included.
        /// </summary>
        public virtual string Join(string standard_sep, string sep_for_last_string) {
            if (Length == 0) return "";
            if (Length == 1) return ToItemString(0);
            TIStringBuilder Return = new TIStringBuilder();
            for (int x = 0; x <= Length - 2; x++) {
                if (x != 0) Return.Append(standard_sep);
                Return.Append(ToItemString(x));
            }
            Return.Append(sep_for_last_string);
            Return.Append(ToItemString(Length - 1));
            return Return.ToString();
        }
        public override string ToString() {
            return ToString(", ", EmptyString());
        }
        public virtual string ToString(string join_string, string empty_string, TIList<T>.FormatItemDelegate format_item_delegate) {
            return ToString(join_string, empty_string, format_item_delegate, IncludeInToString);
        }
        /// <summary>
        /// Puts join_string only between kept items, using first to track whether any item has been
        /// written. If no item was kept, empty_string is returned instead of "".
        /// </summary>
        public virtual string ToString(string join_string, string empty_string, TIList<T>.FormatItemDelegate format_item_delegate, TIList<T>.IncludeItemDelegate include_item_delegate) {
            bool first = true;
            TIStringBuilder Return = new TIStringBuilder();
            for (int count = 0; count < Count; count++) {
                if (include_item_delegate(count) == false) continue;
                if (first == false) Return.Append(join_string);
                Return.Append(format_item_delegate(count));
                first = false;
            }
            if (first == true) return empty_string;
            return Return.ToString();
        }
        public virtual string ToString(string join_string, string empty_string) {
            return ToString(join_string, empty_string, ToItemString);
        }
        public virtual string ToHTML() {
            return ToHTML(", ", EmptyHtmlString());
        }
        public virtual string ToHTML(string join_string, string empty_string) {
            return ToString(join_string, empty_string, ToItemHTML);
        }
        /// <summary>
        /// Convert.ToString turns a null item into an empty string instead of throwing.
        /// </summary>
        public virtual string ToItemString(int index) {
            return Convert.ToString(this[index]);
        }
        public virtual string ToItemHTML(int index) {
            return this.ToItemString(index); //Lists must override this to get a custom HTML string format.
        }
        /// <summary>
        /// Compares boxed references, so for value types each side is boxed separately and never
        /// matches; Replace uses FindIndexByValue for them instead.
        /// </summary>
        public int FindIndexByReference(T item) {
            for (int x = 0; x < Count; x++) if ((object)base[x] == (object)item) return x;
            return -1;
        }
        public int FindIndexByValue(T item) {
            for (int x = 0; x < Count; x++) if (object.Equals(base[x], item)) return x;
            return -1;
        }
        public bool Replace(T old_item, T new_item) {
            int index = typeof(T).IsValueType ? FindIndexByValue(old_item) : FindIndexByReference(old_item);
            if (index == -1) return false;
            this[index] = new_item;
            return true;
        }
        public bool Move_Backward(T item) {
            return Move_Backward(item, 1);
        }
        /// <summary>
        /// Inserting first shifts the item one place right, so the old copy is removed at index1 +
        /// 1. For example, moving c in [a, b, c] back by 1 gives [a, c, b, c] and then [a, c, b].
        /// </summary>
        public bool Move_Backward(T item, int num_steps) {
            int index1 = FindIndexByReference(item);
            if (index1 == -1) return false;
            int new_pos = index1 - num_steps;
            if (new_pos < 0) throw new TIException("item, found at position {}, can not be moved back {} spots", index1, num_steps);
            this.Insert(new_pos, item);
            RemoveAt(index1 + 1);
            return true;
        }
        public bool Move_Forward(T item) {
            return Move_Forward(item, 1);
        }
        /// <summary>
        /// The target is index1 + num_steps + 1 because the item is inserted before its old copy at
        /// index1 is removed. For example, moving a in [a, b, c] forward by 2 inserts at 3, giving
        /// [a, b, c, a], and then [b, c, a]. A target equal to Count is allowed, since it appends.
        /// </summary>
        public bool Move_Forward(T item, int num_steps) {
            int index1 = FindIndexByReference(item);
            if (index1 == -1) return false;
            int new_pos = index1 + num_steps + 1;
            if (new_pos > Count) throw new TIException("item, found at position {}, can not be moved forward {} spots", index1, num_steps);
            Insert(new_pos, item);
            RemoveAt(index1);
            return true;
        }
        /// <summary>
        /// Each item removes at most its first equal occurrence, and items not in the list are
        /// ignored.
        /// </summary>
        public void Remove(IEnumerable<T> items_to_remove) {
            foreach (T item in items_to_remove) base.Remove(item);
        }
        /// <summary>
        /// Both removal methods throw on an empty list; otherwise they return the removed item.
        /// </summary>
        public T Remove_First() {
            if (Length == 0) throw new Exception("list is empty: nothing to remove");
            T Return = First;
            RemoveAt(0);
            return Return;
        }
        public T Remove_Last() {
            if (Length == 0) throw new Exception("list is empty: nothing to remove");
            T Return = Last;
            RemoveAt(Count - 1);
            return Return;
        }


        //Internal functions that should rarely or never be used.
        internal void Add_oItem(object item) {
            Add((T)(item));
        }

        //Should be used by all derived lists (inheriting from TIList), and not altered:
        protected virtual bool IncludeInToString(int index) { return true; }
        protected virtual string EmptyString() {
            return "<empty>";
        }
        protected virtual string EmptyHtmlString() {
            return "&lt;empty&gt;";
        }
        protected virtual void After_Clone(CloneMode mode, IList<T> clone) { }
    }

    public class StringList : TIList<string> {
        public StringList() : base() { }
        public StringList(params object[] objects) : base() {
            AddRange(objects);
        }
        public void Add(string format, params object[] args) {
            base.Add(StringUtils.Format(format, args));
        }
        public StringList(IEnumerable enumerable) :
            base() {
            // A string is itself enumerable as chars, so it is added as one entry instead of one
            // entry per character.
            if (enumerable is string) Add((string)enumerable);
            else AddRange(enumerable);
        }
        public void AddRange(params object[] objects) {
            foreach (object obj in objects) Add(obj.ToString());
        }
        /// <summary>
        /// Null elements stay null entries instead of being converted to text.
        /// </summary>
        public void AddRange(IEnumerable enumerable) {
            foreach (object obj in enumerable) {
                if (obj == null) Add(null);
                else Add(obj.ToString());
            }
        }
        public override string ToString() {
            return ToString(true);
        }
        public string ToString(bool add_newline_to_end_of_last_element) {
            return ToString(Environment.NewLine, add_newline_to_end_of_last_element);
        }
        /// <summary>
        /// Joins with sep and, when asked, adds sep once more after the last element, so [a, b]
        /// with "\n" gives "a\nb\n". If the joined text equals EmptyString(), it is returned
        /// without the extra sep.
        /// </summary>
        public string ToString(string sep, bool add_sep_to_end_of_last_element) {
            string temp = base.Join(sep);
            //Don't add sep to empty list
            if (temp == EmptyString() || add_sep_to_end_of_last_element == false) return temp;
            return temp + sep;
        }
    }
}
