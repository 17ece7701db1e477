using System;

namespace Free.Sharp3D.Math.Core
{
    /// <summary>
    /// General purpose public static functions.  Its not exactly what you
    /// would expect from such a class name, I though the class has a very
    /// differen't connotation when used in physical world concepts.
    /// </summary>
    public class OtherMatrixFunctions
    {
        // row dot col when both row and col are length 1 matrices.
        public static ComplexD Row_1d_Multiply_Col_1d(ComplexD[] mat1, ComplexD[] mat2)
        {
            if (mat1.Length != mat2.Length)
                throw new Exception("matrices are not the same length");

            ComplexD retval = new ComplexD();
            for (int i = 0; i < mat1.Length; i++)
                retval = retval + mat1[i] * mat2[i].Conjugate;
            return retval;
        }

        /// <summary>
        /// forms a 2 dimensional matrix from the input array.  Leftmost
        /// elements are in the first row, top rows always filled first.
        /// </summary>
        /// <param name="elements">Array to be used to generate the 2 dimension matrix</param>
        /// <param name="rows">number of rows in the new array</param>
        /// <param name="columns">number of columns in the new array</param>
        /// <returns>generated 2 dimension matrix</returns>
        public static int[,] Reshape(int[] elements, int rows, int columns)
        {
            if (elements.Length != rows * columns)
                throw new Exception("# of elements must equal rows*columns");

            int[,] retval = new int[rows, columns];
            for (int row_idx = 0; row_idx < rows; row_idx++)
                for (int col_idx = 0; col_idx < columns; col_idx++)
                    retval[row_idx, col_idx] = elements[row_idx * columns + col_idx];

            return retval;
        }

        public static int Length(double[,] metric_count)
        {
            int retval = 0;
            // Rank is always 2 here, so this returns the larger of the row and column counts. A
            // 3x5 grid gives 5.
            for (int dim = 0; dim < metric_count.Rank; dim++)
                if (metric_count.GetLength(dim) > retval) retval = metric_count.GetLength(dim);
            return retval;
        }

        public static E[] Extract_Array<E>(E[,] array, int row_col_index,
                                           bool row)
        {
            // When row is true, a row is taken and its length is the column count. Otherwise a
            // column is taken and its length is the row count.
            E[] retval = new E[array.GetLength(row ? 1 : 0)];
            for (int i = 0; i < retval.Length; i++)
            {
                // An out-of-range row_col_index throws IndexOutOfRangeException here, unless the
                // result is empty and the loop never runs.
                retval[i] = array[row ? row_col_index : i,
                                    row ? i : row_col_index];
            }
            return retval;
        }
    }
}
