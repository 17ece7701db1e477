using System.Linq;

namespace CALTERIX
{
    /// <summary>
    /// class to contain a collection of doubles and functions on a collction of doubles where
    /// the implementation uses null to infer missing data
    /// </summary>
    public class NullableDoubles
    {
        /// <summary>
        /// Stays null until the first non-null value is added, so an empty or all-null set gives a
        /// null Sum, Min, Max and Average rather than zero.
        /// </summary>
        public double? Sum;

        public double? Max;

        public double? Min;

        public int Num_Non_Null = 0;

        public int Num_Null = 0;

        /// <summary>
        /// the total of non null and nulls
        /// </summary>
        public int Num_Total { get { return Num_Non_Null + Num_Null; } }

        public double? Average
        {
            get
            {
                if (Sum == null) return null;
                // Sum is non-null only once Num_Non_Null is at least 1, so the division never
                // divides by zero: 2, null, 4 averages to 3.
                return Sum.Value / (double)this.Num_Non_Null;
            }
        }

        /// <summary>
        /// default constructor for object has empty collection
        /// </summary>
        public NullableDoubles()
        {
        }

        /// <summary>
        /// constructor for object with collection pre-filled from params array
        /// </summary>
        public NullableDoubles(params double?[] items)
        {
            foreach (double? item in items)
                Add(item);
        }

        /// <summary>
        /// add a double nullable item (or null if value unknown) to the collection of doubles
        /// </summary>
        public void Add(double? item)
        {
            // Nulls are only counted; they leave Sum, Min and Max untouched and are left out of
            // the Average divisor.
            if (item == null)
            {
                Num_Null++;
                return;
            }

            // Comparisons on double? are false against null, which is why the null checks come
            // first.
            if (Max == null || item > Max) Max = item;
            if (Min == null || item < Min) Min = item;

            Num_Non_Null++;
            if (Sum == null)
                Sum = item;
            else
                Sum = Sum.Value + item.Value;
        }

        /// <summary>
        /// computer the average of the parms passed (if all are null, then the average is null)
        /// </summary>
        public static double? Compute_Average(params double?[] items)
        {
            return new NullableDoubles(items).Average;
        }

        /// <summary>
        /// computer the sum of the parms passed (if all are null, then the sum is null), i.e.
        /// all nulls are treated as zero
        /// </summary>
        public static double? Compute_Sum(params double?[] items)
        {
            return new NullableDoubles(items).Sum;
        }

        /// <summary>
        /// find the largest of the parms passed (if all are null, then the result is null)
        /// </summary>
        public static double? Compute_Max(params double?[] items)
        {
            return new NullableDoubles(items).Max;
        }

        /// <summary>
        /// find the smallest of the parms passed (if all are null, then the result is null)
        /// </summary>
        public static double? Compute_Min(params double?[] items)
        {
            return new NullableDoubles(items).Min;
        }
    }
}
