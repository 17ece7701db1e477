/*
 * Builds one text or HTML status line from several bit-flag arrays. Each added component pairs an
 * array with the bit indexes to inspect. Both formatters walk the components in insertion order,
 * keep the bits that are set and pass Show_In_Html, and join their descriptions with a separator.
 * They return one of three results: a fixed text when nothing was added, an ok label when no bit
 * qualifies, or the joined items.
 */
using System.Drawing;

namespace CALTERIX
{
    //==========================================================================
    //	BitFlagArrayMultiFormatter
    //==========================================================================
    public class BitFlagArrayMultiFormatter
    {
        //======================================================================
        //	Accessors
        //======================================================================
        public string No_Components_Text = "no registers";

        /// <summary>
        /// One array together with the subset of its bits that the formatters check.
        /// </summary>
        public class Component
        {
            public IBitFlagArray Bit_Flag_Array;
            public int[] Bit_Indexes;
        }

        //======================================================================
        //	Attributes
        //======================================================================
        private System.Collections.Generic.List<Component> Components = new System.Collections.Generic.List<Component>();

        //======================================================================
        //	Add
        //======================================================================
        public void Add(IBitFlagArray bit_flag_array) { Add(bit_flag_array, null); }

        public void Add(IBitFlagArray bit_flag_array, params int[] bit_indexes)
        {
            if (bit_flag_array == null) return;
            // The one-argument Add passes a null literal, which binds as a null int[] and not as
            // an empty params list. It lands here, so every index the array reports from Indexes()
            // is used.
            if (bit_indexes == null) bit_indexes = bit_flag_array.Indexes();

            Component c = new Component();
            c.Bit_Flag_Array = bit_flag_array;
            c.Bit_Indexes = bit_indexes;

            // Duplicates are not filtered: adding the same array twice lists its set bits twice.
            Components.Add(c);
        }

        //======================================================================
        //	ToString
        //======================================================================
        public virtual string ToString(BitFlagTextMode mode, string seperator, string ok_label)
        {
            if (Components.Count == 0) return No_Components_Text;

            TIList<string> items = new TIList<string>();

            foreach (Component component in Components)
            {
                foreach (int i in component.Bit_Indexes)
                    if (component.Bit_Flag_Array[i] && component.Bit_Flag_Array.Show_In_Html(i))
                        items.Add(component.Bit_Flag_Array.ToString(i, mode));
            }

            // With components present but no bit set and visible, the result is ok_label. With
            // zero components, No_Components_Text is returned before ok_label is ever considered.
            if (items.Count == 0) return ok_label;

            return StringUtils.Join(seperator, items);
        }

        //======================================================================
        //	ToHTML
        //======================================================================
        public string ToHTML(BitFlagTextMode mode, int use_id, string seperator, string ok_label, Color ok_color)
        {
            // An empty formatter shows No_Components_Text in red, apart from ok_color, which is
            // used when arrays exist but no bit qualifies.
            if (Components.Count == 0) return Make_Html(No_Components_Text, Color.Red);

            TIList<string> items = new TIList<string>();

            foreach (Component component in Components)
            {
                foreach (int i in component.Bit_Indexes)
                    if (component.Bit_Flag_Array[i] && component.Bit_Flag_Array.Show_In_Html(i))
                        items.Add(component.Bit_Flag_Array.ToHTML(i, mode, use_id));
            }

            if (items.Count == 0) return Make_Html(ok_label, ok_color);

            // Item HTML comes from each array's own ToHTML and is joined as it is, without the
            // Make_Html wrapper.
            return StringUtils.Join(seperator, items);
        }

        //======================================================================
        //	Make_Html
        //======================================================================
        public virtual string Make_Html(string text, Color color)
        {
            // Color_Triple's output gets a '#' prefix, and the text is placed unescaped inside the
            // bold font tags.
            return StringUtils.Format("<font color='#{}'><b>{}</b></font>",
                Com.Elbetec.HTMLUtils.Color_Triple(color), text);
        }
    }
}
