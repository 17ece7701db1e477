' MatLib as mnFrm calls it, on mnFrm's A (rows 1..16 with A(2,2) = 1, A(3,1) = -14) and V1, V2.
Public Class MatLibTests
    Shared ReadOnly A(,) As Double = {{1, 2, 3, 4}, {5, 6, 7, 8}, {9, 10, 1, 12}, {13, -14, 15, 16}}
    Shared ReadOnly I2(,) As Double = {{1, 0}, {0, 1}}
    Shared ReadOnly M2(,) As Double = {{1, 2}, {3, 4}}
    Shared ReadOnly V1(,) As Double = {{1}, {2}, {3}}
    Shared ReadOnly V2(,) As Double = {{4}, {5}, {6}}

    Private Shared Sub Near(expected(,) As Double, actual(,) As Double)
        Assert.Equal(expected.GetLength(0), actual.GetLength(0))
        Assert.Equal(expected.GetLength(1), actual.GetLength(1))
        For i = 0 To expected.GetLength(0) - 1
            For j = 0 To expected.GetLength(1) - 1
                Assert.Equal(expected(i, j), actual(i, j), 9)
            Next
        Next
    End Sub

    <Fact> Sub AddSubtractMultiply()
        Near({{2, 2}, {3, 5}}, MatLib.Add(M2, I2))
        Near({{0, 2}, {3, 3}}, MatLib.Subtract(M2, I2))
        Near({{7, 10}, {15, 22}}, MatLib.Multiply(M2, M2))
        Near({{5}, {11}}, MatLib.Multiply(M2, {{1}, {2}}))
    End Sub

    <Fact> Sub DetByHand()
        ' Expanding A along the first column after elimination: -32 * -105 = 3360.
        Assert.Equal(3360, MatLib.Det(A), 9)
        Assert.Equal(-2, MatLib.Det(M2), 9)
    End Sub

    <Fact> Sub InvTimesMatrixIsIdentity()
        Near({{-2, 1}, {1.5, -0.5}}, MatLib.Inv(M2))
        Dim I4(3, 3) As Double
        For i = 0 To 3 : I4(i, i) = 1 : Next
        Near(I4, MatLib.Multiply(A, MatLib.Inv(A)))
    End Sub

    <Fact> Sub TransposeSwapsRowsAndColumns()
        Near({{1, 2, 3}}, MatLib.Transpose(V1))
        Near({{1, 3}, {2, 4}}, MatLib.Transpose(M2))
    End Sub

    <Fact> Sub VectorOperations()
        Near({{-3}, {6}, {-3}}, MatLib.MultiplyVectors(V1, V2))
        Assert.Equal(Math.Sqrt(14), MatLib.VectorMagnitude(V1), 12)
    End Sub

    <Fact> Sub ScalarFirst()
        Near({{5, 10}, {15, 20}}, MatLib.ScalarMultiply(5, M2))
        Near({{4 / 3}, {5 / 3}}, MatLib.ScalarDivide(3, {{4}, {5}}))
    End Sub

    <Fact> Sub PrintMatRowsAndColumns()
        Assert.Equal("1" & vbTab & "2" & vbCrLf & "3" & vbTab & "4", MatLib.PrintMat(M2))
        Assert.Equal("1.333" & vbCrLf & "-0.5", MatLib.PrintMat({{4 / 3}, {-0.5}}))
    End Sub

    <Fact> Sub SizesThatDoNotFit()
        Assert.Throws(Of ArgumentException)(Function() MatLib.Add(A, M2))
        Assert.Throws(Of ArgumentException)(Function() MatLib.Multiply(A, M2))
        Assert.Throws(Of ArgumentException)(Function() MatLib.Det(V1))
        Assert.Throws(Of ArgumentException)(Function() MatLib.Inv(V1))
        Assert.Throws(Of ArgumentException)(Function() MatLib.MultiplyVectors(A, V2))
    End Sub

    <Fact> Sub SingularMatrix()
        Dim S(,) As Double = {{1, 2}, {2, 4}}
        Assert.Equal(0, MatLib.Det(S))
        Assert.Throws(Of ArithmeticException)(Function() MatLib.Inv(S))
    End Sub

    <Fact> Sub FormLoadsAndCalculates()
        Using f As New mnFrm()
            f.Show()
            Assert.StartsWith("Matix A = " & vbCrLf & "1" & vbTab & "2", f.txtDisplay.Text)
            f.Option7.Checked = True
            f.CalButton.PerformClick()
            Assert.Equal("Answer V1 x V2 = " & vbCrLf & vbCrLf & "-3" & vbCrLf & "6" & vbCrLf & "-3", f.txtSolution.Text)
        End Using
    End Sub
End Class
