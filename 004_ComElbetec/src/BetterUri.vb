Imports System.Text.RegularExpressions

''' <summary>
''' Query-string helpers for URIs.
''' </summary>
Public Class BetterUri

    ''' <summary>
    ''' Decode a query string into a hashtable of key-value pairs. Keys without a value are stored
    ''' with an empty value, and for a duplicate key the last occurrence wins. Optionally lowers the
    ''' case of the keys. With Is_URL everything after the first "?" is the query (no "?" means no
    ''' arguments); otherwise a leading http(s)://... and any leading "?" are stripped.
    ''' </summary>
    Public Shared Function Decode_Query_String(ByVal Query_String As String, _
            Optional ByVal Lower_Case_Query_Keys As Boolean = False, _
            Optional ByVal Is_URL As Boolean = False) As Hashtable

        If Query_String Is Nothing Then Query_String = ""

        Dim M As Match
        If Is_URL Then
            M = Regex.Match(Query_String, "\?")
            If M.Success Then Query_String = M.Result("$'") Else Query_String = ""
        Else
            Query_String = Regex.Replace(Query_String, "^https?://[^\?]+", "")
            Query_String = Regex.Replace(Query_String, "^\?+", "")
        End If

        Dim Final As New Hashtable
        If Query_String <> "" Then
            For Each KeyValue As String In Query_String.Split("&".ToCharArray)
                ' The key ends at the first "=" and the value keeps any later ones.
                M = Regex.Match(KeyValue, "([^=]+)=(.*)")
                Dim Key, Value As String
                If M.Success Then
                    Key = UnEscapeString(M.Result("$1"))
                    Value = UnEscapeString(M.Result("$2"))
                Else
                    Value = ""
                    Key = UnEscapeString(KeyValue)
                End If
                If Lower_Case_Query_Keys Then Key = Key.ToLower
                Final(Key) = Value
            Next
        End If

        Return Final
    End Function

    ''' <summary>
    ''' "+" becomes a space before %XX decoding, so "a+b%2B" gives "a b+".
    ''' </summary>
    Private Shared Function UnEscapeString(ByVal Escaped_String As String) As String
        Dim S As String = Regex.Replace(Escaped_String, "\+", " ")
        ' A run of escapes is decoded together as UTF-8, so "%C3%A9" gives one character.
        Return Regex.Replace(S, "(?:%[0-9A-Fa-f]{2})+", _
            Function(M As Match) Uri.UnescapeDataString(M.Value))
    End Function

End Class
