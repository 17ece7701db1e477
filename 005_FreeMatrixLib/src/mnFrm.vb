Option Strict Off
Option Explicit On
Imports System.math
Friend Class mnFrm
#Region "Upgrade Support "
    ''' <summary>
    ''' A Reference to an instance of this form.
    ''' </summary>
    Private Shared m_vb6FormDefInstance As mnFrm

    ''' <summary>
    ''' Used to determine if the default instance has been set.
    ''' </summary>
    Private Shared m_InitializingDefInstance As Boolean

    Public Sub New()
        MyBase.New()
        If m_vb6FormDefInstance Is Nothing Then
            ' This flag is set only while DefInstance is constructing a form, so that new form
            ' registers itself.
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    ' Outside DefInstance, only the form whose class holds the entry point claims
                    ' the default instance. When the assembly has no entry point, EntryPoint is
                    ' Nothing and the resulting exception is swallowed.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Initialize the form's default instance.
    ''' </summary>
    ''' <remarks>
    ''' An instance of the form is automatically created
    ''' the first time it is called.
    ''' For all practical purposes there is no difference
    ''' between this instance of the form and any other
    ''' instance that may be created.
    ''' </remarks>
    Public Shared Property DefInstance() As mnFrm
        Get
            ' A closed form is disposed, so the next access builds a fresh form instead of
            ' returning the dead one.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                ' The flag must be raised before New runs so the constructor stores Me, and
                ' cleared after so later forms do not overwrite it.
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New mnFrm()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get

        Set(ByVal value As mnFrm)
            m_vb6FormDefInstance = Value
        End Set
    End Property

#End Region
    '
    Dim A(3, 3) As Double
    ''' <summary>
    ''' Bounds are upper indices, so (3, 3) gives a 4 x 4 array.
    ''' </summary>
    Dim B(3, 3) As Double
    ''' <summary>
    ''' Vectors are held as 3 rows by 1 column and indexed (row, 0).
    ''' </summary>
    Dim V1(2, 0) As Double
    Dim V2(2, 0) As Double
    '
    Private Sub CalButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CalButton.Click
        '
        ' If Option1 is Selected, Add both matricies
        '
        Dim C(,) As Double
        Dim d As Double
        '
        If Option1.Checked = True Then
            C = MatLib.Add(A, B)
            ' Each branch assigns Text before appending, which clears the previous answer.
            txtSolution.Text = "Answer A + B = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
            '
            ' If Option2 is selected, then subtract matricies
            '
        ElseIf Option2.Checked = True Then
            C = MatLib.Subtract(A, B)
            txtSolution.Text = "Answer A - B = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
            '
            ' If Option3 is selected, then multiply the matricies
            '
        ElseIf Option3.Checked = True Then
            C = MatLib.Multiply(A, B)
            txtSolution.Text = "Answer A x B = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
            '
            ' If Option4 is selected, then Find deterimant of A
            '
        ElseIf Option4.Checked = True Then
            d = MatLib.Det(A)
            txtSolution.Text = "Answer Determinant of A = " & vbCrLf & vbCrLf
            ' The & operator turns the Double into text using the current culture's decimal
            ' separator.
            txtSolution.Text = txtSolution.Text & d
            '
            ' If Option5 is selected, the find inverse of A
            '
        ElseIf Option5.Checked = True Then
            C = MatLib.Inv(A)
            txtSolution.Text = "Answer Inverse of A = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)

            '
            ' If Option6 is selected, then find Transpose of B
            '
        ElseIf Option6.Checked = True Then
            C = MatLib.Transpose(B)
            txtSolution.Text = "Answer Transpose of B = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
            '
            ' If Option7 is selected, perform a vector cross product
            '
        ElseIf Option7.Checked = True Then
            ' For the sample vectors, (1,2,3) x (4,5,6) = (-3, 6, -3).
            C = MatLib.MultiplyVectors(V1, V2)
            txtSolution.Text = "Answer V1 x V2 = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
            '
            ' If Option8 is selected
            '
        ElseIf Option8.Checked = True Then
            ' For V1 = (1,2,3) the magnitude is sqrt(14), about 3.742.
            d = MatLib.VectorMagnitude(V1)
            txtSolution.Text = "Answer |V1| = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & d
            '
            ' If Option9 is selected
            '
        ElseIf Option9.Checked = True Then
            C = MatLib.ScalarMultiply(5, A)
            txtSolution.Text = "Answer 5A = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
            '
            ' If Option10 is selected
            '
        ElseIf Option10.Checked = True Then
            ' For V2 = (4,5,6) this gives about (1.333, 1.667, 2).
            C = MatLib.ScalarDivide(3, V2)
            txtSolution.Text = "Answer V2 / 3 = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
            '
            ' If Option11 is selectes
            '
        ElseIf Option11.Checked = True Then
            ' Mathematically this is the identity, but B is random, so entries may differ from 0
            ' and 1 by rounding.
            C = MatLib.Multiply(B, MatLib.Inv(B))
            txtSolution.Text = "Answer B x Inverse(B) = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
            '
            ' If Option 12 is selected
            '
        ElseIf Option12.Checked = True Then
            ' This is evaluated inside out: Transpose(B) first, then A times it, then Inv(A) is
            ' added.
            C = MatLib.Add(MatLib.Multiply(A, MatLib.Transpose(B)), MatLib.Inv(A))
            txtSolution.Text = "Answer A x Transpose(B)+Inverse(A) = " & vbCrLf & vbCrLf
            txtSolution.Text = txtSolution.Text & MatLib.PrintMat(C)
        End If
    End Sub


    Private Sub mnFrm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Find some random values for A and B
        Dim i, j As Short

        A(0, 0) = 1
        A(0, 1) = 2
        A(0, 2) = 3
        A(0, 3) = 4
        A(1, 0) = 5
        A(1, 1) = 6
        A(1, 2) = 7
        A(1, 3) = 8
        A(2, 0) = 9
        A(2, 1) = 10
        ' A(2,2) and A(3,1) break the 1..16 run. A strict run would have rank 2, making Det zero
        ' and the inverse undefined.
        A(2, 2) = 1
        A(2, 3) = 12
        A(3, 0) = 13
        A(3, 1) = -14
        A(3, 2) = 15
        A(3, 3) = 16

        For i = 0 To 3
            For j = 0 To 3
                ' Rnd with a positive argument returns the next value in [0,1), so entries fall in
                ' [0,2). Without Randomize the sequence repeats each run.
                B(i, j) = 2.0F * Rnd(1)
            Next j
        Next i

        V1(0, 0) = 1
        V1(1, 0) = 2
        V1(2, 0) = 3
        V2(0, 0) = 4
        V2(1, 0) = 5
        V2(2, 0) = 6

        ' Display the two matricies onto the screen
        '
        txtDisplay.Text = "Matix A = " & vbCrLf
        txtDisplay.Text = txtDisplay.Text & MatLib.PrintMat(A) & vbCrLf & vbCrLf
        txtDisplay.Text = txtDisplay.Text & "Matix B = " & vbCrLf
        txtDisplay.Text = txtDisplay.Text & MatLib.PrintMat(B) & vbCrLf & vbCrLf
        ' Display Vectors V1 and V2
        txtDisplay.Text = txtDisplay.Text & "Vector V1 = " & vbCrLf
        txtDisplay.Text = txtDisplay.Text & MatLib.PrintMat(V1) & vbCrLf & vbCrLf
        txtDisplay.Text = txtDisplay.Text & "Vector V2 = " & vbCrLf
        txtDisplay.Text = txtDisplay.Text & MatLib.PrintMat(V2)
    End Sub


End Class
