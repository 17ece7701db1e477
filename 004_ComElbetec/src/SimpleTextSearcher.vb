Imports System.Text.RegularExpressions
Public Class SimpleTextSearcher
    ' This class is primarily used to build case-insensitive regular expressions from
    ' simple search terms. Each search term can either be a single word (delimited
    ' by white-space) or a quoted phrase
    '
    ' Example query: c# "noob errors" .net-framework
    '
    ' To see how this class would parse this query, call ToString(). The
    ' resulting string will tell you both the parsed query terms, and the regular expression
    ' which is ready to use against a string.
    ' 
    Public Query_Options As New QueryOptions

    Private _Log As New Logger
    Private _RegEx_String As String
    Private _RegEx As Regex
    Private _Query As String

    ''' <summary>
    ''' The order here is the order of the capture groups in _RegEx. Term n is group n+1, and Match
    ''' relies on that.
    ''' </summary>
    Private _Terms As New ArrayList

    Public Property Query() As String
        Get
            Return _Query
        End Get
        Set( _
                ByVal Q As String _
            )

            ' Parsing uses Query_Options as they are at this moment. Options changed later take
            ' effect only when Query is set again.
            _Query = Q
            Parse_Query()
        End Set
    End Property

    Public ReadOnly Property RegEx_String() As String
        Get
            Return _RegEx_String
        End Get
    End Property

    ''' <summary>
    ''' The array is a shallow copy. Its items are the same SearchTerm objects that Match updates.
    ''' </summary>
    Public ReadOnly Property Terms() As Array
        Get
            Return _Terms.ToArray()
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New( _
            ByVal Query As String _
        )

        Me.Query = Query
    End Sub

    Public Function Match( _
            ByVal str As String _
        ) As MatchResult

        ' clear out the arraylists waiting to hold new matches
        '
        For Each Term As SearchTerm In Terms
            ' Counts are reset on the shared SearchTerm objects. A later Match therefore also
            ' changes the terms seen through an earlier MatchResult's Matched_Term.
            Term.Num_Matches = 0
            Term.Matches.Clear()
        Next

        Dim MR As New MatchResult
        Dim idx As Integer
        Dim Match_Value As String

        ' for each match in str
        '
        For Each m As Match In _RegEx.Matches(str)

            ' for each regular expression group
            '
            For idx = 0 To _Terms.Count - 1
                Dim Term As SearchTerm = DirectCast(_Terms(idx), SearchTerm)

                ' Group 0 is the whole match, so term idx is group idx+1. Only one alternative
                ' matches each time, and an empty capture counts as no hit.
                Match_Value = m.Groups(idx + 1).Value
                If Match_Value <> "" Then

                    ' if the query term matched, increment the number of matches and add
                    ' the term to the list of matched search terms
                    '
                    Term.Num_Matches += 1
                    Term.Matches.Add(Match_Value)

                    MR.Num_Matches += 1
                    MR.Matches.Add(New TermMatch(Match_Value, Term))
                    ' Set on any hit and cleared below by the Required and NotAllowed checks. A
                    ' query made only of forbidden terms never yields True.
                    MR.Is_Match = True
                End If
            Next
        Next

        ' determine whether we actually have a match
        '
        For Each Term As SearchTerm In Terms

            ' a forbidden phrase was matched
            '
            If Term.Mode = SearchTermMode.NotAllowed And Term.Num_Matches > 0 Then
                MR.Is_Match = False
            End If

            ' a required phrase was not matched
            '
            If Term.Mode = SearchTermMode.Required And Term.Num_Matches = 0 Then
                MR.Is_Match = False
            End If
        Next

        Return MR
    End Function

    Public Overrides Function ToString() As String
        Dim str As String

        ' StringUtils.Format numbers each "{}" and turns "\n" into a newline.
        str = StringUtils.Format("Original Query: {}\nRegEx Query: {}\n", Query, RegEx_String)

        str &= "Options:"
        With Query_Options
            If .Case_Insensitive Then str &= " Case_Insensitive"
            If .RegEx_Terms Then str &= " RegEx_Terms"
            If .Whole_Words_Only Then str &= " Whole_Words_Only"
        End With
        str &= Environment.NewLine

        str &= "Parsed Query Terms:" & Environment.NewLine
        For Each Term As SearchTerm In Terms
            str &= StringUtils.Format("   {}\n", Term)
        Next

        Return str
    End Function

    ''' <summary>
    ''' Parses in a throwaway instance with default options. Any exception, such as a missing
    ''' end-quote or an empty query, is reported as invalid.
    ''' </summary>
    Public Shared Function Validate_Query( _
            ByVal Query As String _
        ) As QueryValidateResult

        Dim STS As New SimpleTextSearcher
        Dim QV As New QueryValidateResult

        Try
            STS.Query = Query
            QV.Is_Valid = True

        Catch ex As System.Exception
            QV.Is_Valid = False
            QV.Error_Msg = ex.Message
        End Try

        Return QV
    End Function

    Private Sub Parse_Query()
        _Terms.Clear()
        _RegEx_String = ""

        ' Group 1 is the sign, group 2 a phrase inside quotes, and group 3 a bare word. Either
        ' quote character closes a phrase. Example: -"noob errors" gives sign "-" and phrase "noob
        ' errors".
        Dim RE_1 As New Regex( _
            "^\s*                                 # leading whitespace" & vbLf & _
            "([+\-])? \s* (?:                     # + or - before term" & vbLf & _
            "(?: [""'] \s* ([^""']+?) \s* [""'] ) # phrase term" & vbLf & _
            "|                                    # OR" & vbLf & _
            "(\S+) )                              # word term" & vbCrLf & _
            "\s*                                  # trailing whitespace", RegexOptions.IgnorePatternWhitespace)
        Dim Q As String = _Query
        Dim Whole_RegEx_Opts As RegexOptions

        Do While (Q.Length > 0)
            _Log.Debug("pquery: {}", Q)

            Dim m As Match = RE_1.Match(Q)
            ' A remainder of whitespace only holds no term, so the match fails and parsing ends.
            If Not m.Success Then Exit Do

            ' shorten the query
            Q = m.Result("$'")
            Dim Mode As String = m.Groups(1).Value
            Dim quoted_text As String = m.Groups(2).Value
            Dim unquoted_text As String = m.Groups(3).Value
            _Log.Debug("match: {}", m.Result("mode=$1, quoted=$2, unquoted=$3"))

            Dim Term As New SearchTerm

            ' A bare word that contains a quote means no closing quote followed it. Phrase text
            ' has its inner whitespace collapsed to single spaces.
            If quoted_text <> "" Then
                Term.Text = Regex.Replace(quoted_text, "\s+", " ")
            Else

                ' there's a quote in unquoted_text...missing phrase end-quote
                '
                If Regex.IsMatch(unquoted_text, "['""]") Then _
                    Throw New System.ApplicationException("missing phrase end-quote " & _
                        "for phrase that starts with " & unquoted_text)

                Term.Text = unquoted_text
            End If

            If Mode = "+" Then
                Term.Mode = SearchTermMode.Required
            ElseIf Mode = "-" Then
                Term.Mode = SearchTermMode.NotAllowed
            Else
                Term.Mode = SearchTermMode.Optional
            End If

            _Terms.Add(Term)

            Dim Part As String = Term.Text

            ' quote special characters if necessary
            '
            If Query_Options.RegEx_Terms Then

                ' test whether the regular expression is legal
                '
                Try
                    ' Only checks the syntax. The object is discarded.
                    Dim RE_Test As New Regex(Part)
                Catch ex As System.Exception
                    Throw New System.ApplicationException("the regular expression '" & _
                        Part & "' in your query is not valid: " & ex.Message)
                End Try

                ' Turns the user's groups into non-capturing ones so that each term still owns
                ' exactly one group.
                Part = "(?n:" & Part & ")"

            Else
                ' Example: "noob errors" becomes "noob\s+errors", and "net*" becomes "net\S*".
                ' Other regex metacharacters in the text are matched literally.
                Part = Regex.Escape(Part)
                Part = Regex.Replace(Part, "(?:\\\s)+", "\s+")
                Part = Regex.Replace(Part, "\\\*", "\S*")
            End If

            ' Example: "noob errors" becomes \b(?:noob\s+errors)\b.
            If Query_Options.Whole_Words_Only Then
                ' If the term is a multi-word phrase, enclose it in parens too
                '
                If Regex.IsMatch(Term.Text, " ") Then Part = "(?:" & Part & ")"
                Part = "\b" & Part & "\b"
            End If

            ' Alternatives are tried left to right, so when two terms match at the same position
            ' the earlier term wins.
            _RegEx_String &= "|(" & Part & ")"
        Loop

        ' Drops the leading "|". With no terms the string is empty and this throws.
        _RegEx_String = _RegEx_String.Substring(1)

        Whole_RegEx_Opts = RegexOptions.None
        ' IgnoreCase applies to every term at once.
        If Query_Options.Case_Insensitive Then Whole_RegEx_Opts = RegexOptions.IgnoreCase
        _RegEx = New Regex(_RegEx_String, Whole_RegEx_Opts)
    End Sub

    Public Class MatchResult
        Public Is_Match As Boolean = False
        Public Num_Matches As Integer = 0
        Public Matches As New ArrayList

        Public Overrides Function ToString() As String
            Dim str As String

            str = StringUtils.Format("Is_Match: {}\nNum_Matches: {}\n", Is_Match, Num_Matches)
            If Num_Matches > 0 Then
                str &= "Matches" & Environment.NewLine

                For Each Match As TermMatch In Matches
                    str &= StringUtils.Format("   {}\n", Match)
                Next
            End If

            Return str
        End Function
    End Class

    Public Class TermMatch
        Public Matched_Text As String, Matched_Term As SearchTerm
        Public Sub New( _
                ByVal Text As String, _
                ByVal Term As SearchTerm _
            )

            Matched_Text = Text
            Matched_Term = Term
        End Sub

        Public Overrides Function ToString() As String
            Return StringUtils.Format("'{}' matched '{}'", Matched_Text, Matched_Term)
        End Function
    End Class

    Public Class SearchTerm
        Public Mode As SearchTermMode
        Public Text As String
        Public Num_Matches As Integer = 0
        Public Matches As New ArrayList

        Public Overrides Function ToString() As String
            Return _
                Text & " (" & _
                Mode.ToString() & _
            ")"
        End Function
    End Class

    Public Enum SearchTermMode
        Required
        [Optional]
        NotAllowed
    End Enum


    ''' <summary>
    ''' Read only while parsing the query.
    ''' </summary>
    Public Class QueryOptions
        Public Case_Insensitive As Boolean = True
        Public Whole_Words_Only As Boolean = True
        Public RegEx_Terms As Boolean = False
    End Class

    Public Class QueryValidateResult
        Public Is_Valid As Boolean
        Public Error_Msg As String = ""
    End Class
End Class
