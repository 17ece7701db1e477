using System;
using System.Linq;
using Free.Sharp3D.Math.Core;

// Runs OtherMatrixFunctions on the command line's input.
// Usage: OtherMatrixFunctionsExample "<row: re,im re,im ...>" "<col: re,im ...>" <rows> <columns> "<elements>" <index>
// Example: OtherMatrixFunctionsExample "1,2 3,-1" "2,-1 1,1" 2 3 "1 2 3 4 5 6" 1
class Program
{
    static ComplexD[] Vector(string text)
    {
        return text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)
                   .Select(p => p.Split(','))
                   .Select(p => new ComplexD(double.Parse(p[0]), double.Parse(p[1])))
                   .ToArray();
    }

    static string Show(ComplexD c)
    {
        return c.Real + (c.Imaginary < 0 ? "-" : "+") + Math.Abs(c.Imaginary) + "i";
    }

    static int Main(string[] args)
    {
        if (args.Length != 6)
        {
            Console.WriteLine("usage: OtherMatrixFunctionsExample \"<row re,im ...>\" \"<col re,im ...>\" <rows> <columns> \"<elements>\" <index>");
            return 1;
        }
        try
        {
            ComplexD[] row = Vector(args[0]), col = Vector(args[1]);
            Console.WriteLine("row x col* = " + Show(OtherMatrixFunctions.Row_1d_Multiply_Col_1d(row, col)));

            int rows = int.Parse(args[2]), columns = int.Parse(args[3]), index = int.Parse(args[5]);
            int[] elements = args[4].Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(int.Parse).ToArray();
            int[,] m = OtherMatrixFunctions.Reshape(elements, rows, columns);
            Console.WriteLine("reshape {0}x{1}:", rows, columns);
            for (int r = 0; r < rows; r++)
                Console.WriteLine("  " + string.Join(" ", OtherMatrixFunctions.Extract_Array(m, r, true)));

            double[,] d = new double[rows, columns];
            Array.Copy(m, d, m.Length);
            Console.WriteLine("length = " + OtherMatrixFunctions.Length(d));
            Console.WriteLine("row {0} = {1}", index, string.Join(" ", OtherMatrixFunctions.Extract_Array(m, index, true)));
            Console.WriteLine("column {0} = {1}", index, string.Join(" ", OtherMatrixFunctions.Extract_Array(m, index, false)));
            return 0;
        }
        catch (Exception ex)
        {
            Console.WriteLine("error: {0}: {1}", ex.GetType().Name, ex.Message);
            return 2;
        }
    }
}
