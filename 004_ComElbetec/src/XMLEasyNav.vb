' Provides two XML helpers. XMLEasyNav answers typed questions about a document by wrapping the
' caller's XPath in an XPath function (normalize-space, string, number or count) before Evaluate,
' so a scalar comes back instead of a node set. XmlEasyTextWriter extends XmlTextWriter with
' overloads that write element and attribute text from any object's ToString or from a format
' string expanded by StringUtils.Format. It also has a helper that writes several attributes from
' alternating name and value arguments.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath

Public Class XMLEasyNav

    Public Navigator As XPathNavigator

    Sub New(ByVal newXPathNavigator As XPathNavigator)
        Me.Navigator = newXPathNavigator
    End Sub

    Function GetString(ByVal xPath As String, Optional Normalize As Boolean = True) As String
        ' For "/a/b" this evaluates "normalize-space(/a/b)": the first matched node's text with
        ' whitespace collapsed and trimmed, or an empty string when nothing matches.
        xPath = $"{IIf(Normalize, "normalize-space", "string")}({xPath})"
        Return CStr(Me.Navigator.Evaluate(xPath))
    End Function

    Function GetInt(ByVal xPath As String) As Integer
        xPath = $"number({xPath})"
        ' CInt rounds a fractional number to the nearest integer, with halves going to the even
        ' one, so 2.5 becomes 2.
        Return CInt(Me.Navigator.Evaluate(xPath))
    End Function

    Function Count(ByVal xPath As String) As Integer
        xPath = $"count({xPath})"
        Return CInt(Me.Navigator.Evaluate(xPath))
    End Function

    Function HasNodes(ByVal xPath As String) As Boolean
        ' True when the expression selects at least one node.
        Return Me.Count(xPath) > 0
    End Function
End Class

Public Class XmlEasyTextWriter
    Inherits XmlTextWriter

    Dim Log As New Logger

    Sub New(ByVal w As IO.TextWriter)
        MyBase.New(w)
    End Sub 'New

    Sub New(ByVal w As IO.Stream, ByVal encoding As Text.Encoding)
        MyBase.New(w, encoding)
    End Sub 'New

    Sub New(ByVal filename As String, ByVal encoding As Text.Encoding)
        MyBase.New(filename, encoding)
    End Sub 'New

    Public Overloads Sub WriteElementString(ByVal localName As String, ByVal obj As Object)
        MyBase.WriteElementString(localName, obj.ToString())
    End Sub 'WriteElementString

    Public Overloads Sub WriteElementString(ByVal localName As String, ByVal format As String, ByVal ParamArray args() As Object)
        MyBase.WriteElementString(localName, StringUtils.Format(format, args))
    End Sub 'WriteElementString

    ' One or two String arguments would otherwise bind to the inherited namespace and prefix
    ' overloads, which take them as a namespace, prefix or value and leave format unformatted.
    Public Overloads Sub WriteElementString(ByVal localName As String, ByVal format As String, ByVal arg As String)
        WriteElementString(localName, format, New Object() {arg})
    End Sub 'WriteElementString

    Public Overloads Sub WriteElementString(ByVal localName As String, ByVal format As String, ByVal arg1 As String, ByVal arg2 As String)
        WriteElementString(localName, format, New Object() {arg1, arg2})
    End Sub 'WriteElementString

    Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal obj As Object)
        MyBase.WriteAttributeString(localName, obj.ToString())
    End Sub 'WriteAttributeString

    Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal format As String, ByVal ParamArray args() As Object)
        MyBase.WriteAttributeString(localName, StringUtils.Format(format, args))
    End Sub 'WriteAttributeString

    Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal format As String, ByVal arg As String)
        WriteAttributeString(localName, format, New Object() {arg})
    End Sub 'WriteAttributeString

    Public Overloads Sub WriteAttributeString(ByVal localName As String, ByVal format As String, ByVal arg1 As String, ByVal arg2 As String)
        WriteAttributeString(localName, format, New Object() {arg1, arg2})
    End Sub 'WriteAttributeString

    ''' <summary>
    ''' ("id", 5, "class", "x") writes id="5" and class="x"; names and values both go through
    ''' ToString.
    ''' </summary>
    Public Sub WriteAttributeStrings(ByVal ParamArray name_value_pairs() As Object)
        If name_value_pairs.Length = 0 Then
            Throw New ArgumentException("must specify at least two arguments")
        ElseIf name_value_pairs.Length Mod 2 <> 0 Then
            Throw New ArgumentException("you must specify an even number of arguments")
        End If

        For i As Integer = 0 To name_value_pairs.Length - 2 Step 2
            ' The value is typed Object, so it binds to the ToString overload above rather than a
            ' format overload.
            Me.WriteAttributeString(name_value_pairs(i).ToString(), name_value_pairs(i + 1))
        Next i
    End Sub 'WriteAttributeStrings

End Class
