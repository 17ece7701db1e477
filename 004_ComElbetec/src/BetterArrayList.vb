<Serializable()> _
Public Class BetterArrayList
    Inherits ArrayList

    ''' <summary>
    ''' The separator follows every element but the last, so [1, 2, 3] with ", " gives "1, 2, 3";
    ''' an empty list gives "".
    ''' </summary>
    Public Function Join(ByVal Separator As String) As String
        Dim Final As String = ""
        For I As Integer = 0 To Count - 1
            If I > 0 Then Final &= Separator
            Final &= Me(I).ToString
        Next
        Return Final
    End Function

End Class
