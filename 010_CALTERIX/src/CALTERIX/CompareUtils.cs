/*
 * Generic comparison helpers over IComparable. Max and Min scan their params list once and return
 * the winning value. Max2 and Min2 also return the winner's position in a ValueAndIndex, and the
 * Is_ predicates wrap CompareTo. The scans use a strict greater or less comparison, so the first
 * of several equal extremes wins.
 */
namespace CALTERIX
{
    //==========================================================================
    //	class ValueAndIndex
    //==========================================================================
    public class ValueAndIndex<T>
    {
        /// <summary>
        /// Holds the extreme value and its zero-based position in the argument list.
        /// </summary>
        public T Value;
        public int Index;
    }

    //==========================================================================
    //	CompareUtils
    //==========================================================================
    static public class CompareUtils
    {
        //======================================================================
        //	Max
        //======================================================================
        static public T Max<T>(params T[] items) where T : System.IComparable
        {
            // A params call with no arguments passes an empty array and reaches this throw. An
            // explicit null array instead fails at the Length check with a NullReferenceException.
            if (items.Length == 0)
                throw new System.Exception("can't determine Max for zero length argument list");

            T max = items[0];
            // The loop starts at the second item because the first one seeds max; a one-item list
            // returns that item.
            for (int i = 1; i < items.Length; i++)
                if (items[i].CompareTo(max) > 0) max = items[i];

            return max;
        }

        //======================================================================
        //	Min
        //======================================================================
        static public T Min<T>(params T[] items) where T : System.IComparable
        {
            if (items.Length == 0)
                throw new System.Exception("can't determine Min for zero length argument list");

            T min = items[0];
            for (int i = 1; i < items.Length; i++)
                if (items[i].CompareTo(min) < 0) min = items[i];

            return min;
        }

        //======================================================================
        //	Max2
        //======================================================================
        static public ValueAndIndex<T> Max2<T>(params T[] items) where T : System.IComparable
        {
            if (items.Length == 0)
                throw new System.Exception("can't determine Max for zero length argument list");

            ValueAndIndex<T> max = new ValueAndIndex<T>();
            max.Index = 0;
            max.Value = items[0];

            // The strict comparison keeps the earliest index: Max2(3, 7, 7) returns Value 7 with
            // Index 1.
            for (int i = 1; i < items.Length; i++)
                if (items[i].CompareTo(max.Value) > 0)
                {
                    max.Index = i;
                    max.Value = items[i];
                }

            return max;
        }

        //======================================================================
        //	Min2
        //======================================================================
        static public ValueAndIndex<T> Min2<T>(params T[] items) where T : System.IComparable
        {
            if (items.Length == 0)
                throw new System.Exception("can't determine Min for zero length argument list");

            ValueAndIndex<T> min = new ValueAndIndex<T>();
            min.Index = 0;
            min.Value = items[0];

            // Likewise, Min2(4, 1, 1) returns Value 1 with Index 1.
            for (int i = 1; i < items.Length; i++)
                if (items[i].CompareTo(min.Value) < 0)
                {
                    min.Index = i;
                    min.Value = items[i];
                }

            return min;
        }

        //======================================================================
        //	Is_Less_Than
        //======================================================================
        static public bool Is_Less_Than<T>(T a, T b) where T : System.IComparable
        {
            // CompareTo is called on a, so a must not be null.
            return a.CompareTo(b) < 0;
        }

        //======================================================================
        //  Is_Greater_Than
        //======================================================================
        static public bool Is_Greater_Than<T>(T a, T b) where T : System.IComparable
        {
            return a.CompareTo(b) > 0;
        }

        //======================================================================
        //  Is_Equal_To
        //======================================================================
        static public bool Is_Equal_To<T>(T a, T b) where T : System.IComparable
        {
            return a.CompareTo(b) == 0;
        }

        //======================================================================
        //	Compare
        //======================================================================
        static public int Compare(byte a, byte b)
        {
            // Returns exactly -1, 0 or 1, never the raw difference a - b.
            if (a < b) return -1;
            if (a > b) return 1;
            return 0;
        }
    }
}
