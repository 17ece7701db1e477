' Builds and transforms HTML text: it places a fragment on the Windows clipboard in the HTML
' clipboard format with byte offsets, strips or encodes markup, turns colors into hex triples,
' inserts attributes into tags, removes hidden inputs and compacts a page for output. Every member
' is shared and keeps no state, so callers can combine them freely. Encode feeds Text_To_HTML,
' Hex_Pair feeds Color_Triple and Tooltip_Span, and Strip_Markup2 finishes with Strip_Markup. Only
' Compact_Html needs an active web request, because it reads the request's User-Agent header.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Windows.Forms

Public Class HTMLUtils

  ''' <summary>
  ''' A non-breaking space, a bold monospace middle dot and another non-breaking space, used to
  ''' separate inline items.
  ''' </summary>
  Public Const Dot_Sep As String = "&nbsp;<b><tt>&middot;</tt></b>&nbsp;"

  Public Shared Sub Copy_HTML_To_Clipboard( _
                          ByVal HTML As String, _
                          ByVal Text As String)

    ' UTF-8 names the charset in the meta tag and also measures every offset, so the bytes put on
    ' the clipboard must use this same encoding.
    Dim Encoding As System.Text.Encoding = System.Text.Encoding.UTF8

    Dim Template As String

    Template = "Version:0.9" & vbCrLf & _
               "StartHTML:{0:000000}" & vbCrLf & _
               "EndHTML:{1:000000}" & vbCrLf & _
               "StartFragment:{2:000000}" & vbCrLf & _
               "EndFragment:{3:000000}" & vbCrLf

    Dim Pre_HTML As String

    Pre_HTML = StringUtils.Format("<html>\n" & _
                      "<head>\n" & _
                      "<meta http-equiv='Content-Type' content='text/html; charset=" & Encoding.WebName & "'>\n" & _
                      "<title>HTML clipboard</title>\n" & _
                      "</head>\n" & _
                      "<body>\n" & _
                      "<!--StartFragment-->\n")

    Dim Post_HTML As String

    Post_HTML = StringUtils.Format("\n" & _
                       "<!--EndFragment-->\n" & _
                       "</body>\n" & _
                       "</html>\n")

    ' Each "{n:000000}" placeholder is ten characters but prints as six digits, so the filled
    ' header is 4 x 4 = 16 bytes shorter. The 105-byte template gives an 89-byte header, and 89
    ' becomes StartHTML. The fixed width holds only while every offset stays below 1,000,000
    ' bytes.
    Dim Template_Len As Integer = Encoding.GetByteCount(Template) - 16

    Dim Pre_HTML_Len As Integer = Encoding.GetByteCount(Pre_HTML)
    Dim HTML_Len As Integer = Encoding.GetByteCount(HTML)
    Dim Post_HTML_Len As Integer = Encoding.GetByteCount(Post_HTML)

    Dim Clip_HTML As String
    ' StartHTML falls after the header, EndHTML at the very end, StartFragment after Pre_HTML and
    ' EndFragment after the fragment. HTML is passed as argument {4} instead of being part of the
    ' format text, so braces inside it are not read as format items.
    Clip_HTML = StringUtils.Format(Template & Pre_HTML & "{4}" & Post_HTML, Template_Len, Template_Len + Pre_HTML_Len + HTML_Len + Post_HTML_Len, Template_Len + Pre_HTML_Len, Template_Len + Pre_HTML_Len + HTML_Len, HTML)

    Dim dataObject As New DataObject

    'Format the html as a memory stream for transfer into the DataObject
    Dim memoryStream As New System.IO.MemoryStream(Encoding.GetBytes(Clip_HTML))

    dataObject.SetData(DataFormats.Html, memoryStream)
    ' An empty Text adds no plain-text format, so only targets that accept HTML can paste.
    If (Text <> "") Then
      dataObject.SetData(DataFormats.Text, Text)
    End If
    System.Windows.Forms.Clipboard.SetDataObject(dataObject, True)

  End Sub

  Public Shared Sub Copy_HTML_To_Clipboard(ByVal HTML As String)
    Copy_HTML_To_Clipboard(HTML, "")
  End Sub

  ''' <summary>
  ''' Removes each run from "&lt;" to the next "&gt;" that has no other angle bracket inside it:
  ''' "a&lt;b&gt;c&lt;/b&gt;" gives "ac". Entities stay encoded.
  ''' </summary>
  Public Shared Function Strip_Markup(ByVal Str As String) As String
    Return Regex.Replace(Str, "<[^<>]+>", "")
  End Function

  Public Shared Function Strip_Markup2(ByVal Str As String) As String
    ' Only bare <br>, <br/>, <p> and <p/> become line breaks. "<p class='x'>" and "</p>" are
    ' simply removed later by Strip_Markup.
    Str = Regex.Replace(Str, "<br/?>", System.Environment.NewLine, RegexOptions.IgnoreCase)
    Str = Regex.Replace(Str, "<p/?>", System.Environment.NewLine + System.Environment.NewLine, RegexOptions.IgnoreCase)
    Return Strip_Markup(Str)
  End Function

  Public Shared Function Replace_Windows_Special_Chars(ByVal Str As String) As String
    If Str Is Nothing Then Return ""
    StringUtils.Replace(Str, "\x91", "&lsquo;", RegexOptions.None)
    StringUtils.Replace(Str, "\x92", "&rsquo;", RegexOptions.None)
    StringUtils.Replace(Str, "\x93", "&ldquo;", RegexOptions.None)
    StringUtils.Replace(Str, "\x94", "&rdquo;", RegexOptions.None)
    StringUtils.Replace(Str, "\x96", "&mdash;", RegexOptions.None)
    StringUtils.Replace(Str, "\x97", "&mdash;", RegexOptions.None)
    Return Str
  End Function

  Public Shared Function Hex_Pair(ByVal Num As Byte) As String
    ' Hex(10) is "A", and the padding turns it into "0A", so each byte gives exactly two
    ' characters.
    Dim ret As String = Hex(Num)
    If ret.Length = 1 Then ret = "0" & ret
    Return ret
  End Function

  Public Shared Function Text_To_HTML(ByVal text As String) As String
    ' Encoding runs first so the inserted <br> tags are not escaped. Only Environment.NewLine
    ' sequences are converted, so a lone line feed on Windows stays as it is.
    Return Encode(text).Replace(Environment.NewLine, "<br>")
  End Function

  Public Shared Function Color_Triple(ByVal Color As Color) As String
    ' Alpha is dropped: red 255, green 8, blue 0 give "FF0800", ready to follow "#" in CSS.
    Return Hex_Pair(Color.R) & Hex_Pair(Color.G) & Hex_Pair(Color.B)
  End Function

  Public Shared Sub Remove_Hidden_Tag(ByVal Name As String, ByRef HTML As String)
    ' ESC makes a quote optional around each value, so type=hidden, type='hidden' and
    ' type="hidden" all match. The type attribute must come right after "input" and one space, and
    ' before name. Name goes into the pattern as is, so characters such as "." or "[" keep their
    ' regex meaning.
    Dim ESC As String = "['""]?"
    Dim re As String = StringUtils.Format("<input type={}hidden{}[^>]+?name={}{}{}[^>]*?/?\s*>", ESC, ESC, ESC, Name, ESC)
    HTML = Regex.Replace(HTML, re, "", RegexOptions.IgnoreCase)
  End Sub

  Public Shared Function Encode(ByVal Text As String) As String
    Encode = HttpUtility.HtmlEncode(Text)
    ' Apostrophes and double quotes end up as numeric entities, so the result can sit inside an
    ' attribute quoted either way.
    Encode = Regex.Replace(Encode, "'", "&#39;")
    Encode = Regex.Replace(Encode, """", "&#34;")
  End Function

  Public Shared Function Decode(ByVal HTML As String) As String
    Decode = HttpUtility.HtmlDecode(HTML)
  End Function

  Public Shared Function Insert_Attributes(ByVal HTML As String, _
                                           ByVal Tag As String, _
                                           ByVal Attributes As String) _
                                    As String
    ' Doubling $ keeps dollar signs in Attributes literal in the replacement instead of being read
    ' as group references. The attributes go after the tag's own ones and before any closing
    ' slash: <br/> gives <br class='x'/>.
    Attributes = Attributes.Replace("$", "$$")

    ' Tag matches only as a whole name, because whitespace, "/" or ">" must follow it: with Tag
    ' "b", "<br>" is left alone. Closing tags such as "</td>" never match.
    Return Regex.Replace(HTML, _
                         "(<" & Tag & ")((\s+[^>]*?)?(/?))>", _
                         "$1$3 " & Attributes & "$4>", _
                         RegexOptions.IgnoreCase)
  End Function

  Public Shared Function JS_Wrap(ByVal script As String) As String
    Return "<script type='text/javascript'>" + vbNewLine + script + vbNewLine + "</script>"
  End Function

  Public Shared Sub Compact_Html(ByRef html As String, _
                                 ByVal keep_adsense As KeepAdsenseDirectives)
    ' Standardize line endings:
    html = Regex.Replace(html, "[\n\r]+", vbLf)

    ' Remove comments intended for tech consumption:
    Dim re As String = "(?<!<script[^>]*>\s*)" + "<!--(?!\s*(KEEP"
    ' HttpContext.Current is read here, so this method needs an active web request.
    Dim user_agent As String = HttpContext.Current.Request.Headers.Item("User-Agent")
    Dim conscientious_bot As Boolean = _
      user_agent IsNot Nothing AndAlso _
      user_agent.IndexOf("Mediapartners-Google") >= 0
    ' Ad-section comments are kept when keep_adsense is Always, or when it is ForGoogleBot and the
    ' User-Agent contains "Mediapartners-Google".
    If (keep_adsense = KeepAdsenseDirectives.Always) Or _
       (keep_adsense = KeepAdsenseDirectives.ForGoogleBot And _
        conscientious_bot) Then _
      re += "|google_ad_section"
    ' The finished pattern deletes comments except those whose text starts with KEEP, those right
    ' after an opening script tag, and, if the branch above ran, those starting with
    ' google_ad_section. Singleline lets one comment span several lines.
    re += ")).+?-->"
    html = Regex.Replace(html, re, "", RegexOptions.Singleline)

    ' Remove whitespace between block-level tags:
    html = Regex.Replace(html, _
                         ">\s+<(/)?(?=((table)|(tr)|(td)|(div)|(p)|(title)|(link)|(script)|(noscript)|(base)))", _
                         "><$1", _
                         RegexOptions.IgnoreCase)
    html = Regex.Replace(html, _
                         "(?=((table)|(tr)|(td)|(div)|(p)|(title)|(link)|(script)|(noscript)|(base)))>\s+<", _
                         "><", _
                         RegexOptions.IgnoreCase)

    ' Collapse runs of spaces and tabs:
    html = Regex.Replace(html, "[ \t]{2,}", " ")

    ' Remove superfluous quotes around simple attribute values:
    html = Regex.Replace(html, "(<[^>]+ [a-zA-Z]+=)([""'])([A-Za-z0-9_\\-]+)\2", "$1$3")

    ' Ensure single line-breaks:
    html = Regex.Replace(html, "\s+[\n\r]+\s+", vbLf)
    ' With Multiline, "^\s+" strips leading whitespace from each line, and because \s matches line
    ' feeds it also removes blank lines.
    html = Regex.Replace(html, "^\s+", "", RegexOptions.Multiline)
  End Sub

  Public Shared Function Tooltip_Span(ByVal span_body As String, _
                                       ByVal tooltip_title As String, _
                                       ByVal tooltip_text As String, _
                                       ByVal bold As Boolean, _
                                       ByVal color As Color?) _
                         As String
    Dim font_type As String = ""
    If bold Then font_type = "style='font-weight: bold'"

    Dim font_color As String = ""
    ' A Nothing color adds no color style; red 255, green 0, blue 0 gives "style='color:
    ' #FF0000'".
    If color IsNot Nothing Then _
       font_color = "style='color: #" + HTMLUtils.Color_Triple(color.Value) + "'"

    ' The title and text go unchanged into single-quoted custom attributes, and span_body goes
    ' between the tags.
    Return StringUtils.Format("<span {} {} " + _
                      "x-tooltip-title='{}' x-tooltip-text='{}'>{}</span>", _
                  font_type, _
                  font_color, _
                  tooltip_title, _
                  tooltip_text, _
                  span_body)
  End Function

End Class
