''' <summary>
''' Holds an Integer that must lie within the inclusive range Minimum to Maximum. Setting Value runs
''' Is_Valid first, then either stores the value or throws ApplicationException with the message
''' Is_Valid wrote. The bounds start at the full Integer range, so every value passes until they are
''' narrowed. Changing the bounds later does not recheck the stored value, which the parameterless
''' Is_Valid overload does.
''' </summary>
Public Class IntegerWithBounds
    ''' <summary>
    ''' Bounds and Label are kept out of XML serialization, so only Value round-trips; on
    ''' deserialization Value is checked against the default full range.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Minimum As Integer = Integer.MinValue
    <Xml.Serialization.XmlIgnore()> Public Maximum As Integer = Integer.MaxValue
    <Xml.Serialization.XmlIgnore()> Public Label As String = "Integer"

    Private _Integer As Integer

    Property Value As Integer
        Get
            Return _Integer
        End Get
        Set(ByVal value As Integer)
            Dim Err_Msg As String = ""

            If Is_Valid(value, Err_Msg) Then
                _Integer = value
            Else
                Throw New ApplicationException(Err_Msg)
            End If
        End Set
    End Property

    Function Is_Valid(Optional ByRef Error_Msg As String = "") As Boolean
        Return Is_Valid(Value, Error_Msg)
    End Function

    Function Is_Valid(ByVal value As Integer, Optional ByRef Error_Msg As String = "") As Boolean
        ' Comparisons are strict, so a value equal to a bound passes; with Minimum 0 and Maximum
        ' 10, 11 fails the second test and its message names Maximum 10.
        If value < Minimum Then
            Error_Msg = $"{Label} '{value}' is less than the minimum value allowed, '{Minimum}'"
            Return False
        ElseIf value > Maximum Then
            Error_Msg = $"{Label} '{value}' is greater than the maximum value allowed, '{Maximum}'"
            Return False
        End If

        Error_Msg = ""

        Return True
    End Function

End Class

''' <summary>
''' Same bounded-value pattern as IntegerWithBounds, for TimeSpan; these fields carry no XmlIgnore.
''' </summary>
Public Class TimeSpanWithBounds
    Public Minimum As TimeSpan = TimeSpan.MinValue
    Public Maximum As TimeSpan = TimeSpan.MaxValue
    Public Label As String = "TimeSpan"

    Private _Span As TimeSpan

    Property Value As TimeSpan
        Get
            Return _Span
        End Get
        Set(ByVal value As TimeSpan)
            Dim Err_Msg As String = ""

            If Is_Valid(value, Err_Msg) Then
                _Span = value
            Else
                Throw New ApplicationException(Err_Msg)
            End If
        End Set
    End Property

    Function Is_Valid(ByVal value As TimeSpan, Optional ByRef Error_Msg As String = "") As Boolean
        ' CompareTo returns a negative, zero or positive number, so only the sign is tested.
        If value.CompareTo(Minimum) < 0 Then
            Error_Msg = $"{Label} '{value}' is less than the minimum value allowed, '{Minimum}'"
            Return False
        ElseIf value.CompareTo(Maximum) > 0 Then
            Error_Msg = $"{Label} '{value}' is greater than the maximum value allowed, '{Maximum}'"
            Return False
        End If

        Error_Msg = ""

        Return True
    End Function
End Class
