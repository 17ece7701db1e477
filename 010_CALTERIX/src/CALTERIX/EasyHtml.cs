/*
 * Builds an HTML fragment in one StringBuilder that later calls append to in order. Add escapes
 * text only while Auto_Escape is set, while Add_Markup always appends raw HTML; element, paragraph
 * and blockquote helpers write the tags as markup and the body through Add. A stack records each
 * open list so End_List writes the closing tag that matches the most recent Begin_List. ToString
 * returns everything appended since the last Clear.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace CALTERIX
{
public class EasyHtml
{
StringBuilder Html = new StringBuilder ();

public bool Auto_Escape;
public bool Break_On_Punctuation = true;

/// <summary>
/// Clearing the buffer leaves Lists_Stack as it was, so lists still open stay on the stack.
/// </summary>
public void Clear ()		{  Html.Length = 0;  }

public void Add (string text_or_html)
{
    if (Auto_Escape)
	Html.Append (Encode (text_or_html));
    else
	Html.Append (text_or_html);
}

public void Add_Markup (string html)
{
    Html.Append (html);
}

public void Add_Markup (string format, params object[] args)
{
    Html.Append (StringUtils.Format (format, args));
}

public string Encode (string text)
{
    // The ampersand must be replaced first, or the & inside &lt; and &gt; would be escaped again.
    text = Regex.Replace (text, "&", "&amp;");
    text = Regex.Replace (text, "<", "&lt;");
    text = Regex.Replace (text, ">", "&gt;");
    if (Break_On_Punctuation)
	text = Regex.Replace (text, @"[/\\\-]", "<WBR>$&</WBR>");
    return text;
}

public void Add_Element (string tag, string text_or_html)
{
    Add_Element (tag, "", text_or_html);
}

public void Add_Element (string tag, string tag_attributes, string text_or_html)
{
    Add_Markup ("<" + tag);
    // An empty attribute string adds nothing, which keeps the output as "<P>" and not "<P >".
    if (tag_attributes != "")  Add_Markup (" " + tag_attributes);
    Add_Markup (">");
    // Only the body goes through Add, so Auto_Escape affects the content and never the tags
    // written around it.
    Add (text_or_html);
    Add_Markup ("</" + tag + ">");
}

public void Add_Element (string tag, string tag_attributes, string format, params object[] args)
{
    Add_Element (tag, tag_attributes, StringUtils.Format (format, args));
}

public void Add_Para (string text_or_html)
{
    Add_Element ("P", text_or_html);
}

/// <summary>
/// The format string comes before tag_attributes here, the reverse of the order in Add_Element.
/// </summary>
public void Add_Para (string format, string tag_attributes, params object[] args)
{
    Add_Element ("P", tag_attributes, format, args);
}

public void Add_Blockquote (string text_or_html)
{
    Add_Element ("BLOCKQUOTE", text_or_html);
}

public void Add_Blockquote (string format, string tag_attributes, params object[] args)
{
    Add_Element ("BLOCKQUOTE", tag_attributes, format, args);
}

public enum ListType  {  Ordered, Unordered  }

Stack<ListType> Lists_Stack = new Stack<ListType> ();

public void Begin_List ()
{
    Begin_List (ListType.Unordered);
}

public void Begin_List (ListType list_type)
{
    Html.Append (list_type == ListType.Unordered  ?  "<UL>\n"  :  "<OL>\n");
    Lists_Stack.Push (list_type);
}

public void Add_List_Item (string text_or_html)
{
    // No closing LI is written; the item ends at the next LI or at the list's closing tag.
    Add_Markup ("<LI>");
    Add (text_or_html);
}

public void Add_List_Item (string format, params object[] args)
{
    Add_List_Item (StringUtils.Format (format, args));
}

public void End_List ()
{
    // End_List without an open list throws here, before anything is appended.
    if (Lists_Stack.Count == 0)
	throw new Exception ("no corresponding list started with Begin_List at level 0");
    Add_Markup (Lists_Stack.Pop () == ListType.Unordered  ?  "</UL>\n"  :  "</OL>\n");
}

public override string ToString ()
{
    return Html.ToString ();
}

}
}
