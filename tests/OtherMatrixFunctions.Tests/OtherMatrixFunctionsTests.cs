using System;
using Free.Sharp3D.Math.Core;
using Xunit;

public class OtherMatrixFunctionsTests
{
    static readonly int[,] M = OtherMatrixFunctions.Reshape(new[] { 1, 2, 3, 4, 5, 6 }, 2, 3);

    [Fact]
    public void RowTimesConjugatedColumn_RejectsUnequalLengths()
    {
        // (1+2i)(2+1i) + (3-1i)(1-1i) = 5i + (2-4i)
        ComplexD r = OtherMatrixFunctions.Row_1d_Multiply_Col_1d(
            new[] { new ComplexD(1, 2), new ComplexD(3, -1) }, new[] { new ComplexD(2, -1), new ComplexD(1, 1) });
        Assert.Equal((2.0, 1.0), (r.Real, r.Imaginary));
        Assert.Throws<Exception>(() => OtherMatrixFunctions.Row_1d_Multiply_Col_1d(new ComplexD[2], new ComplexD[1]));
    }

    [Fact]
    public void ReshapeFillsRowsFirst_RejectsWrongCount()
    {
        Assert.Equal(new[,] { { 1, 2, 3 }, { 4, 5, 6 } }, M);
        Assert.Throws<Exception>(() => OtherMatrixFunctions.Reshape(new[] { 1, 2, 3, 4, 5 }, 2, 3));
    }

    [Fact]
    public void LengthIsTheLongerSide()
    {
        Assert.Equal(5, OtherMatrixFunctions.Length(new double[3, 5]));
    }

    [Fact]
    public void ExtractsRowOrColumn_RejectsIndexOutOfRange()
    {
        Assert.Equal(new[] { 4, 5, 6 }, OtherMatrixFunctions.Extract_Array(M, 1, true));
        Assert.Equal(new[] { 3, 6 }, OtherMatrixFunctions.Extract_Array(M, 2, false));
        Assert.Throws<IndexOutOfRangeException>(() => OtherMatrixFunctions.Extract_Array(M, 2, true));
    }
}
