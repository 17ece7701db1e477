' Shared string helpers: a Format wrapper over String.Format that accepts unnumbered {}
' placeholders and \n, \t escapes, plus random text, repetition, indenting, pluralizing, hex and
' MD5 conversion, trimming and joining. Every Format overload and Append goes through Gen_Format,
' which rewrites the pattern and numbers placeholders with a per-thread counter that it resets on
' each call, so concurrent threads do not share numbering. Join and Join_Non_Empty both feed
' Join_List and differ only in whether empty items are dropped.
Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices
Imports System.Text


Friend Class StringUtils

    ' Thread-specific index for Format macros
    '
    <ThreadStatic()> Private Shared Next_Format_Index As Integer

    Shared Function Format( _
            ByVal Format_String As String, _
            ByVal ParamArray Args() As Object _
        ) As String

        ' With no arguments the string comes back untouched: escapes are not converted and braces
        ' are not rewritten.
        If Args.Length = 0 Then
            Return Format_String

        Else
            Return String.Format(Gen_Format(Format_String), Args)
        End If
    End Function

    Shared Function Format( _
            ByVal Format_String As String, _
            ByVal Args As ArrayList _
        ) As String

        ' Passes the list's contents as separate format arguments.
        Return Format(Format_String, Args.ToArray())
    End Function

    Shared Function Format( _
            ByVal Provider As IFormatProvider, _
            ByVal Format_String As String, _
            ByVal ParamArray Args() As Object _
        ) As String

        If Args.Length = 0 Then
            Return Format_String

        Else
            Return String.Format(Provider, Gen_Format(Format_String), Args)
        End If
    End Function

    Shared Sub Append( _
            ByVal sb As Text.StringBuilder, _
            ByVal Format_String As String, _
            ByVal ParamArray Args() As Object _
        )

        sb.Append(Format(Format_String, Args))
    End Sub

    Shared Function Gen_Random( _
            ByVal Num_Chars As Integer, _
            Optional ByVal Word_Size As Integer = 0 _
        ) As String

        ' Static keeps one generator across calls. Rand.Next(48, 123) yields codes 48 to 122; only
        ' digits and ASCII letters are kept, and the loop keeps drawing until Num_Chars
        ' characters, spaces included, are collected.
        Static Rand As New AutoSeedRandom
        Dim Cnt As Integer 
        Dim SB As New Text.StringBuilder(Num_Chars)
        Dim Num As Integer 

        Do While SB.Length < Num_Chars
            If Word_Size > 0 AndAlso Cnt >= Word_Size Then

                SB.Append(" ")
                Cnt = 0

            Else
                Num = Rand.Next(48, 123)

                ' Cnt counts draws, including rejected ones, so a word between spaces holds at
                ' most Word_Size characters and may hold fewer.
                Cnt += 1
                If (Num >= 48 And Num <= 57 Or _
                        Num >= 65 And Num <= 90 Or _
                        Num >= 97 And Num <= 122 _
                    ) Then

                    SB.Append(Chr(Num))
                End If
            End If

        Loop

        Return SB.ToString()
    End Function

    Shared Function Multiply( _
            ByVal Base_String As String, _
            ByVal Num_Times As Integer _
        ) As String

        Dim SB As New Text.StringBuilder()

        For I As Integer = 1 To Num_Times
            SB.Append(Base_String)
        Next

        Return SB.ToString()
    End Function

    Shared Sub SBMultiAppend(ByVal StringBuilder As System.Text.StringBuilder, ByVal ParamArray Strings() As String)
        For Each Str As String In Strings
            StringBuilder.Append(Str)
        Next
    End Sub

    Shared Function Indent( _
            ByVal orig_text As Object, _
            ByVal indent_text As String _
        ) As String

        ' Multiline makes ^ match at the start of every line, so indent_text is put before each
        ' line.
        Return Regex.Replace(orig_text.ToString, "^", indent_text, RegexOptions.Multiline)
    End Function

    Shared Function Pluralize(ByVal Count As Double, ByVal What As String) As String
        Return Pluralize(Count, What, False)
    End Function

    Shared Function Pluralize(ByVal Count As Double, ByVal What As String, ByVal Prepend_Count As Boolean) As String
        Dim Msg As String

        If Prepend_Count Then
            Msg = Count.ToString() & " " & What
        Else
            Msg = What
        End If

        ' Only counts above 1 or exactly 0 take the s: 0 gives "items", while 1 and 0.5 give
        ' "item", as does any negative count.
        If Count = 0 Or Count > 1 Then Msg &= "s"
        Return Msg
    End Function

    Shared Function Pluralize( _
            ByVal count As Integer, _
            ByVal word_without_s As String, _
            ByVal word_with_s As String _
        ) As String

        If count = 1 Then
            Return word_without_s
        Else
            Return word_with_s
        End If
    End Function

    Shared Sub Replace(ByRef Str As String, ByVal Pattern As String, ByVal Replacement As String, _
        Optional ByVal Options As RegexOptions = RegexOptions.None)

        Str = Regex.Replace(Str, Pattern, Replacement, Options)
    End Sub

    Shared Function Hex_Ascii_To_Char(ByVal Hex As String) As Char
        ' The text is parsed as hexadecimal, so "ff" gives 255, and Chr turns that code into a
        ' character.
        Return Chr(Int32.Parse(Hex, System.Globalization.NumberStyles.HexNumber))
    End Function

    Shared Function To_Byte_Array(ByRef Input_String As String) As Byte()
        ' Encoding.ASCII puts a question mark in place of any character outside ASCII.
        Return System.Text.Encoding.ASCII.GetBytes(Input_String)
    End Function
    Shared Function To_Hex_String(ByVal Byte_Array() As Byte) As String
        Return To_Hex_String_Builder(Byte_Array).ToString()
    End Function

    Shared Function To_Hex_String_Builder(ByVal Byte_Array() As Byte) As Text.StringBuilder
        Dim SB As New Text.StringBuilder()
        Dim Hex_Digits As String

        For Each Byte_Val As Byte In Byte_Array
            Hex_Digits = Byte_Val.ToString("x")

            ' ToString("x") drops the leading zero, so byte 10 gives "a"; padding keeps two digits
            ' per byte, giving "0a".
            If Hex_Digits.Length = 1 Then SB.Append("0")
            SB.Append(Hex_Digits)
        Next

        Return SB
    End Function

    Shared Function MD5Sum(ByRef Input_String As String) As String
        Dim MD5CSP As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim Input_Bytes() As Byte = To_Byte_Array(Input_String)
        Dim Output_Bytes() As Byte

        ' The hash is 16 bytes, so the result is 32 lowercase hex characters computed over the
        ' ASCII bytes of the input.
        Output_Bytes = MD5CSP.ComputeHash(Input_Bytes)

        Return To_Hex_String(Output_Bytes)
    End Function

    Shared Function MD5Sum(ByVal sb As Text.StringBuilder) As String
        Dim text As String = sb.ToString()
        Return MD5Sum(text)
    End Function

    Shared Function Trim_Extra_Whitespace(ByVal str As String) As String
        Dim text As String
        text = Regex.Replace(str, "^\s+", "")
        text = Regex.Replace(text, "\s+$", "")

        Return text
    End Function

    Shared Function Is_Empty_Or_Whitespace(ByVal Text As String) As Boolean
        If Text Is Nothing Then
            Return True
        Else
            ' An empty string also matches, since \s* allows zero characters.
            Return Regex.IsMatch(Text, "^\s*$")

        End If
    End Function

    Shared Function Join(ByVal sep As String, ByVal ParamArray list() As Object) As String
        Return Join_List(sep, list, False)
    End Function

    Shared Function Join(ByVal sep As String, ByVal list As IEnumerable) As String
        Return Join_List(sep, list, False)
    End Function

    Shared Function Join_Non_Empty(ByVal sep As String, ByVal ParamArray list() As Object) As String
        Return Join_List(sep, list, True)
    End Function

    Shared Function Join_Non_Empty(ByVal sep As String, ByVal list As IEnumerable) As String
        Return Join_List(sep, list, True)
    End Function

    Private Shared Function Add_Format_Index(ByVal M As Match) As String
        ' Group 1 holds the optional alignment and format parts, so "{,5:N2}" becomes "{0,5:N2}"
        ' when the counter is 0.
        Dim Index As String = "{" & Next_Format_Index.ToString() & M.Groups(1).ToString() & "}"
        Next_Format_Index += 1
        Return Index
    End Function

    Private Shared Function Join_List( _
            ByVal sep As String, _
            ByVal list As IEnumerable, _
            ByVal Skip_Empty As Boolean _
        ) As String

        Dim builder As New StringBuilder()
        Dim first As Boolean = True

        For Each obj As Object In list
            ' Nothing and any item whose ToString is empty are treated alike.
            Dim is_empty As Boolean = (obj Is Nothing) OrElse (obj.ToString() = "")
            If is_empty And Skip_Empty Then Continue For
            ' A separator goes before every kept item but the first, so empty items keep their
            ' positions. Example: Join(",", "", "a", "") gives ",a,".
            If Not first Then builder.Append(sep)
            first = False
            If is_empty Then builder.Append("") Else builder.Append(obj.ToString())
        Next

        Return builder.ToString()
    End Function

    Private Shared Function Gen_Format(ByVal Format_String As String) As String

        ' These replace the two-character sequences backslash-n and backslash-t; the lookbehind
        ' leaves them alone when another backslash comes before them.
        Format_String = Regex.Replace(Format_String, "(?<!\\)\\n", Environment.NewLine)
        Format_String = Regex.Replace(Format_String, "(?<!\\)\\t", vbTab)

        ' The counter is reset here so each call numbers from 0: "{} of {}" becomes "{0} of {1}".
        ' Placeholders that already carry a number do not match the pattern, so they are left as
        ' they are and do not advance the counter.
        Next_Format_Index = 0
        Format_String = Regex.Replace(Format_String, "\{((,-?\d+)?(:[^\}]+)?)\}", AddressOf Add_Format_Index)

        Return Format_String
    End Function
End Class
