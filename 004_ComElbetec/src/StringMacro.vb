Imports System.Text.RegularExpressions

Public Class StringMacro
    ' This class allows you to replace pieces of your string with arbitrary values.
    ' Templates can contain named macros which take the form <tt>@<I>macro_name</I>@</tt>.
    '
    Private _Template As String = ""
    ''' <summary>
    ''' Holds the running result. Setting Template resets it, and each Replace then works on the
    ''' output of the previous one.
    ''' </summary>
    Private _Replaced As String = ""

    Public Property Template() As String
        Get
            Return _Template
        End Get
        Set( _
                ByVal Template As String _
            )
            _Template = Template
            _Replaced = Template
        End Set
    End Property

    Public ReadOnly Property Replaced() As String
        Get
            Return _Replaced
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal Template As String)
        Me.Template = Template
    End Sub

    Public Sub Replace( _
            ByVal Macro_Name As String, _
            ByVal Value As Object _
        )

        ' Macro_Name is escaped before it goes into the pattern, so it matches literally.
        ' A "$" in the value is kept as literal text.
        _Replaced = Regex.Replace(_Replaced, _
            "@" & Regex.Escape(Macro_Name) & "@", _
            Value.ToString().Replace("$", "$$") _
        )
    End Sub

End Class
