Imports System.Xml.XPath

Public Class TextAndDataTests

    Private Shared ReadOnly NL As String = Environment.NewLine

    <Fact>
    Public Sub StringUtils_Formats_Numbered_Placeholders_And_Makes_Random_Words()
        Assert.Equal("a of    7" & vbTab & "a" & NL, StringUtils.Format("{} of {,4}\t{0}\n", "a", 7))
        Assert.Equal("raw {} \n", StringUtils.Format("raw {} \n"))
        Dim Words As String = StringUtils.Gen_Random(40, 4)
        Assert.Matches("^[A-Za-z0-9 ]{40}$", Words)
        Assert.All(Words.Split(" "c), Sub(W) Assert.InRange(W.Length, 0, 4))
        Assert.Equal(",a,", StringUtils.Join(",", "", "a", ""))
        Assert.Equal("a", StringUtils.Join_Non_Empty(",", "", "a", ""))
        Assert.Equal("5 parts, 1 part, 0 parts", String.Join(", ", StringUtils.Pluralize(5, "part", True), StringUtils.Pluralize(1, "part", True), StringUtils.Pluralize(0, "part", True)))
    End Sub

    <Fact>
    Public Sub HTMLUtils_Encodes_Strips_And_Inserts_Attributes()
        Assert.Equal("&lt;a&gt; &amp; &#39;q&#39;<br>&quot;x&quot;", HTMLUtils.Text_To_HTML("<a> & 'q'" & NL & """x"""))
        Assert.Equal("bold" & NL & NL & "text<x", HTMLUtils.Strip_Markup2("<b>bold</b><p>text<x"))
        Assert.Equal("<b id=1 class='c'>x</b>", HTMLUtils.Insert_Attributes("<b id=1>x</b>", "b", "class='c'"))
        Assert.Equal("<br class='c'/>", HTMLUtils.Insert_Attributes("<br/>", "br", "class='c'"))
        Assert.Equal("<b id=7 class='c'/>", HTMLUtils.Insert_Attributes("<b id=7/>", "b", "class='c'"))
        Assert.Equal("<a href='a/b' class='c'>", HTMLUtils.Insert_Attributes("<a href='a/b'>", "a", "class='c'"))
        Assert.Equal("FFA500", HTMLUtils.Color_Triple(Drawing.Color.Orange))
        Dim Form As String = "<input type=hidden name=a /><input type=hidden name=b /><input type='hidden' name='c'><p>x</p>"
        HTMLUtils.Remove_Hidden_Tag("b", Form)
        HTMLUtils.Remove_Hidden_Tag("c", Form)
        Assert.Equal("<input type=hidden name=a /><p>x</p>", Form)
    End Sub

    <Fact>
    Public Sub DateTimeUtils_Writes_Spans_And_Month_Bounds()
        Dim Span As New TimeSpan(1, 2, 0, 4)
        Assert.Equal("1 day, 2 hours and 4 seconds", DateTimeUtils.Timespan_To_Text(Span))
        Assert.Equal("1 day, 2 hours, 4 seconds", DateTimeUtils.Timespan_To_Text(Span, DateTimeUtils.TimespanToTextMode.CommaOnly))
        Assert.Equal("0 seconds", DateTimeUtils.Timespan_To_Text(TimeSpan.Zero))
        Assert.Equal("05:07", DateTimeUtils.Timespan_To_Text2(New TimeSpan(0, 5, 7), DateTimeUtils.TimeSpanFormat2.Compact))
        Assert.Equal(New Date(2024, 2, 29), DateTimeUtils.Last_Day_Of_Month(New Date(2024, 2, 10, 13, 0, 0)))
    End Sub

    <Fact>
    Public Sub DataUtils_And_SimpleDataTable_Build_Clone_And_Select()
        Dim T As New SimpleDataTable("Name", "Kind")
        T.Add_Row("R1", "resistor")
        T.Add_Row(New Hashtable From {{"Name", "O'Hm"}, {"Kind", "resistor"}, {"Extra", 1}})
        T.Add_Row(New ArrayList From {"C1", "capacitor"})
        Assert.Equal({"R1", "O'Hm"}, T.Select(DataUtils.Select_Equal("Kind", "resistor")).Select(Function(R) R("Name")))
        Assert.Single(T.Select(DataUtils.Select_Equal("Name", "O'Hm")))
        Assert.Equal("Id=42", DataUtils.Select_Equal("Id", 42))
        Dim Culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("V=2.5 or W=0.25", DataUtils.Select_Equal("V", 2.5) & " or " & DataUtils.Select_Equal("W", 0.25D))
        Finally
            Thread.CurrentThread.CurrentCulture = Culture
        End Try
        Dim Schema = DataUtils.Clone_Table_Schema(T, No_Clone:=DataUtils.ColumnProperties.ColumnName)
        Assert.Equal(0, Schema.Rows.Count)
        Assert.Equal({"Column1", "Column2"}, Schema.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
        Assert.Equal(3, New SimpleDataTable(T, True).Rows.Count)
        Dim One As New SimpleDataTable("Name")
        One.Add_Row("R1")
        Assert.Equal("R1", One.Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub FileUtils_Writes_Reads_Hashes_And_Copies()
        Dim Name As String = FileUtils.Write_To_Tmpfile("abc")
        Assert.Equal("abc", FileUtils.Slurp_Text_File(Name))
        Dim Split_Text As String = New String("x"c, 2047) & ChrW(&HE9)
        Assert.Equal(Split_Text, FileUtils.Slurp_Stream(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(Split_Text)), System.Text.Encoding.UTF8))
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", FileUtils.MD5Sum(Name))
        Assert.Equal(StringUtils.MD5Sum("abc"), FileUtils.MD5Sum(FileUtils.Stream_To_Tmpfile(File.OpenRead(Name))))
        Assert.Equal(("abc" & NL).Length, FileUtils.File_To_Text_Writer(Name, New StringWriter))
        FileUtils.Delete_If_Exists(Name)
        Assert.False(File.Exists(Name))
        FileUtils.Delete_If_Exists(Name) ' absent: no error
        Assert.Equal({"a.b", "txt", "", ""}, {FileUtils.Basename("a.b.TXT"), FileUtils.Extension("a.b.TXT"), FileUtils.Extension("name."), FileUtils.Basename(".profile")})
    End Sub

    <Fact>
    Public Sub Xml_Navigates_And_Writes()
        Dim Nav As New XMLEasyNav(New XPathDocument(New StringReader("<b n='  a   b '><c>2.5</c><c>4</c></b>")).CreateNavigator())
        Assert.Equal("a b", Nav.GetString("/b/@n"))
        Assert.Equal("  a   b ", Nav.GetString("/b/@n", False))
        Assert.Equal(2, Nav.GetInt("/b/c[1]"))
        Assert.Equal(2, Nav.Count("//c"))
        Assert.False(Nav.HasNodes("//d"))
        Dim SW As New StringWriter
        Using W As New XmlEasyTextWriter(SW)
            W.WriteStartElement("r")
            W.WriteAttributeStrings("a", 1, "b", True)
            W.WriteAttributeString("s", "[{}]", "x")
            W.WriteAttributeString("t", "{}-{}", "x", "y")
            W.WriteElementString("e", "{}+{}", 1, 2)
            W.WriteElementString("f", "[{}]", "x")
            W.WriteElementString("g", "{}-{}", "x", "y")
            Assert.Throws(Of ArgumentException)(Sub() W.WriteAttributeStrings("odd"))
            W.WriteEndElement()
        End Using
        Assert.Equal("<r a=""1"" b=""True"" s=""[x]"" t=""x-y""><e>1+2</e><f>[x]</f><g>x-y</g></r>", SW.ToString())
    End Sub

    <Fact>
    Public Sub EasyResource_Reads_Embedded_Text_And_Reports_A_Missing_One()
        Dim ER As New EasyResource(GetType(TextAndDataTests))
        Assert.Equal("line one" & vbLf & "line two" & vbLf, ER.Embed_String("Data/sample.txt", True))
        Dim Ex = Assert.Throws(Of ApplicationException)(Function() ER.Embed_Stream("Data/none.txt", True))
        Assert.Contains("'ComElbetec.Tests.Data.none.txt'", Ex.Message)
        ' Without a namespace, relative names take the assembly's name; the text is UTF-8.
        Assert.Equal("10 kΩ ±1 %" & vbLf, New EasyResource(GetType(TextAndDataTests).Assembly).Embed_String("Data/utf8.txt", True))
        ' Resource manager lookups read <namespace>.Resources.
        Assert.Equal("hello", ER.RM_String("Greeting"))
    End Sub

    <Fact>
    Public Sub SimpleTextSearcher_Parses_Validates_And_Matches()
        Dim S As New SimpleTextSearcher("+adc ""data  sheet"" -obsolete net*")
        Assert.Equal("(\badc\b)|(\b(?:data\s+sheet)\b)|(\bobsolete\b)|(\bnet\S*\b)", S.RegEx_String)
        Dim M = S.Match("ADC data sheet, network")
        Assert.True(M.Is_Match)
        Assert.Equal(3, M.Num_Matches)
        Assert.False(S.Match("the data sheet").Is_Match)            ' required term missing
        Assert.False(S.Match("obsolete ADC data sheet").Is_Match)   ' forbidden term present
        Assert.False(SimpleTextSearcher.Validate_Query("adc ""open").Is_Valid)
        Assert.False(SimpleTextSearcher.Validate_Query("   ").Is_Valid)
        Dim R As New SimpleTextSearcher With {.Query_Options = New SimpleTextSearcher.QueryOptions With {.RegEx_Terms = True}}
        Assert.Throws(Of ApplicationException)(Sub() R.Query = "a(")
        Dim P As New SimpleTextSearcher("v1.2")
        Assert.True(P.Match("version v1.2 out").Is_Match)
        Assert.False(P.Match("version v1x2 out").Is_Match)
        Dim R2 As New SimpleTextSearcher With {.Query_Options = New SimpleTextSearcher.QueryOptions With {.RegEx_Terms = True}}
        R2.Query = "((a|b)c) +zz"
        Assert.False(R2.Match("bc").Is_Match)                     ' required term zz is missing
        Assert.True(R2.Match("bc zz").Is_Match)
    End Sub

    <Fact>
    Public Sub Urls_Are_Built_And_Decoded()
        Dim U As New UrlBuilder("http://h.invalid/p?q=a+b%26c&x=1")
        U.Add_Query("y", "")
        U.Add_Query("z", "1/2,3 '")
        Assert.Equal({"q", "x", "z"}, U.Get_Query_Keys().OrderBy(Function(K) K))
        Assert.Equal("a b&c", U.Get_Query_Value("q"))
        Assert.Contains("z=1/2,3+%27", U.Url)
        Assert.StartsWith("http://h.invalid/p?", U.Url)
        Dim D As New UrlBuilder("http://h.invalid/p") With {.Allow_Duplicate_Keys = True}
        D.Add_Query("a", 1) : D.Add_Query("ba", 2) : D.Add_Query("a", 3)
        D.Remove_Query("a")
        Assert.Equal("http://h.invalid/p?ba=2", D.Url)
        D.Remove_Query()
        Assert.Equal("http://h.invalid/p", D.Url)
        Dim D2 As New UrlBuilder("http://h.invalid/p?a=1", True)
        D2.Add_Query("a", 2)
        Assert.Equal("http://h.invalid/p?a=1&a=2", D2.Url)
        Assert.Equal("été", BetterUri.Decode_Query_String("q=%C3%A9t%C3%A9")("q"))
        Dim H = BetterUri.Decode_Query_String("?A=1&b=x=y&flag&&A=2", True)
        Assert.Equal({"", "a", "b", "flag"}, H.Keys.Cast(Of String).OrderBy(Function(K) K))
        Assert.Equal({"", "2", "x=y", ""}, {H(""), H("a"), H("b"), H("flag")})
        Assert.Empty(BetterUri.Decode_Query_String("http://h.invalid/p", False, True))
        Dim Mail As New MailtoUri("mailto:a@x.invalid,b@x.invalid?Subject=Hi+there&body=L%201")
        Assert.Equal({"a@x.invalid", "b@x.invalid"}, Mail.To_Addresses_List)
        Assert.Equal("Hi there", Mail.Subject)
        Assert.Equal("L 1", Mail.Body)
        Assert.False(New MailtoUri("http://x.invalid").Is_Mailto)
    End Sub

    <Fact>
    Public Sub StringMacro_Replaces_Each_Macro()
        Dim SM As New StringMacro("@a@ and @b@, @a@")
        SM.Replace("a", 1)
        SM.Replace("b", "two")
        Assert.Equal("1 and two, 1", SM.Replaced)
        SM.Template = "@part+@ costs @price@"
        SM.Replace("part+", "R1")
        SM.Replace("price", "$0.50")
        Assert.Equal("R1 costs $0.50", SM.Replaced)
    End Sub

End Class
