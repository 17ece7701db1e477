Option Strict Off
Option Explicit On
''' <summary>
''' Matrix and vector routines for mnFrm. Matrices are Double(,) indexed (row, column) from 0;
''' vectors are 3 rows by 1 column.
''' </summary>
Module MatLib

    Public Function Add(ByVal A(,) As Double, ByVal B(,) As Double) As Double(,)
        SameSize(A, B)
        Dim C(UBound(A, 1), UBound(A, 2)) As Double
        Dim i, j As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                C(i, j) = A(i, j) + B(i, j)
            Next j
        Next i
        Add = C
    End Function

    Public Function Subtract(ByVal A(,) As Double, ByVal B(,) As Double) As Double(,)
        Subtract = Add(A, ScalarMultiply(-1, B))
    End Function

    Public Function Multiply(ByVal A(,) As Double, ByVal B(,) As Double) As Double(,)
        If UBound(A, 2) <> UBound(B, 1) Then
            Throw New ArgumentException("Columns of the first matrix must equal rows of the second.")
        End If
        Dim C(UBound(A, 1), UBound(B, 2)) As Double
        Dim i, j, k As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(B, 2)
                For k = 0 To UBound(A, 2)
                    C(i, j) = C(i, j) + A(i, k) * B(k, j)
                Next k
            Next j
        Next i
        Multiply = C
    End Function

    ''' <summary>
    ''' Determinant by Gaussian elimination with partial pivoting; each row swap flips the sign.
    ''' </summary>
    Public Function Det(ByVal A(,) As Double) As Double
        Square(A)
        Dim M(,) As Double = A.Clone()
        Dim n As Integer = UBound(M, 1)
        Dim i, j, k, p As Integer
        Dim t As Double
        Det = 1
        For k = 0 To n
            p = Pivot(M, k)
            If M(p, k) = 0 Then Return 0
            If p <> k Then
                SwapRows(M, p, k)
                Det = -Det
            End If
            Det = Det * M(k, k)
            For i = k + 1 To n
                t = M(i, k) / M(k, k)
                For j = k To n
                    M(i, j) = M(i, j) - t * M(k, j)
                Next j
            Next i
        Next k
    End Function

    ''' <summary>
    ''' Inverse by Gauss-Jordan elimination with partial pivoting.
    ''' </summary>
    Public Function Inv(ByVal A(,) As Double) As Double(,)
        Square(A)
        Dim M(,) As Double = A.Clone()
        Dim n As Integer = UBound(M, 1)
        Dim R(n, n) As Double
        Dim i, j, k, p As Integer
        Dim t As Double
        For i = 0 To n
            R(i, i) = 1
        Next i
        For k = 0 To n
            p = Pivot(M, k)
            If M(p, k) = 0 Then Throw New ArithmeticException("The matrix is singular and has no inverse.")
            SwapRows(M, p, k)
            SwapRows(R, p, k)
            t = M(k, k)
            For j = 0 To n
                M(k, j) = M(k, j) / t
                R(k, j) = R(k, j) / t
            Next j
            For i = 0 To n
                If i <> k Then
                    t = M(i, k)
                    For j = 0 To n
                        M(i, j) = M(i, j) - t * M(k, j)
                        R(i, j) = R(i, j) - t * R(k, j)
                    Next j
                End If
            Next i
        Next k
        Inv = R
    End Function

    Public Function Transpose(ByVal A(,) As Double) As Double(,)
        Dim C(UBound(A, 2), UBound(A, 1)) As Double
        Dim i, j As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                C(j, i) = A(i, j)
            Next j
        Next i
        Transpose = C
    End Function

    ''' <summary>
    ''' Cross product of two 3 x 1 vectors.
    ''' </summary>
    Public Function MultiplyVectors(ByVal V1(,) As Double, ByVal V2(,) As Double) As Double(,)
        If UBound(V1, 1) <> 2 Or UBound(V1, 2) <> 0 Or UBound(V2, 1) <> 2 Or UBound(V2, 2) <> 0 Then
            Throw New ArgumentException("The cross product needs two 3 x 1 vectors.")
        End If
        Dim C(2, 0) As Double
        C(0, 0) = V1(1, 0) * V2(2, 0) - V1(2, 0) * V2(1, 0)
        C(1, 0) = V1(2, 0) * V2(0, 0) - V1(0, 0) * V2(2, 0)
        C(2, 0) = V1(0, 0) * V2(1, 0) - V1(1, 0) * V2(0, 0)
        MultiplyVectors = C
    End Function

    Public Function VectorMagnitude(ByVal V(,) As Double) As Double
        Dim s As Double
        Dim x As Double
        For Each x In V
            s = s + x * x
        Next x
        VectorMagnitude = Math.Sqrt(s)
    End Function

    Public Function ScalarMultiply(ByVal s As Double, ByVal A(,) As Double) As Double(,)
        Dim C(UBound(A, 1), UBound(A, 2)) As Double
        Dim i, j As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                C(i, j) = s * A(i, j)
            Next j
        Next i
        ScalarMultiply = C
    End Function

    ''' <summary>
    ''' Divides every element of A by s.
    ''' </summary>
    Public Function ScalarDivide(ByVal s As Double, ByVal A(,) As Double) As Double(,)
        ScalarDivide = ScalarMultiply(1 / s, A)
    End Function

    ''' <summary>
    ''' One line per row, elements separated by tabs and shown to three decimals at most.
    ''' </summary>
    Public Function PrintMat(ByVal A(,) As Double) As String
        Dim i, j As Integer
        PrintMat = ""
        For i = 0 To UBound(A, 1)
            If i > 0 Then PrintMat = PrintMat & vbCrLf
            For j = 0 To UBound(A, 2)
                If j > 0 Then PrintMat = PrintMat & vbTab
                PrintMat = PrintMat & Format(A(i, j), "0.###")
            Next j
        Next i
    End Function

    Private Sub SameSize(ByVal A(,) As Double, ByVal B(,) As Double)
        If UBound(A, 1) <> UBound(B, 1) Or UBound(A, 2) <> UBound(B, 2) Then
            Throw New ArgumentException("The matrices must have the same size.")
        End If
    End Sub

    Private Sub Square(ByVal A(,) As Double)
        If UBound(A, 1) <> UBound(A, 2) Then Throw New ArgumentException("The matrix must be square.")
    End Sub

    ''' <summary>
    ''' The row at or below k with the largest absolute value in column k.
    ''' </summary>
    Private Function Pivot(ByVal M(,) As Double, ByVal k As Integer) As Integer
        Dim i As Integer
        Pivot = k
        For i = k + 1 To UBound(M, 1)
            If Math.Abs(M(i, k)) > Math.Abs(M(Pivot, k)) Then Pivot = i
        Next i
    End Function

    Private Sub SwapRows(ByVal M(,) As Double, ByVal p As Integer, ByVal k As Integer)
        Dim j As Integer
        Dim t As Double
        For j = 0 To UBound(M, 2)
            t = M(p, j)
            M(p, j) = M(k, j)
            M(k, j) = t
        Next j
    End Sub

End Module
