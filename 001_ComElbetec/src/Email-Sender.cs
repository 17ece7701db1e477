/*
 * Defines enumerations naming email clients, sending mechanisms and message formats, plus a
 * read-write preferences contract that pairs the chosen client and format with page-sending
 * options.
 */
using System;
using System.Web;
using Microsoft.Office.Interop.Outlook;
using System.Windows.Forms;
using Microsoft.Win32;
using Exception = System.Exception;

namespace Com.Elbetec
{
    public enum EmailClient
    {
        /// <summary>
        /// None is the first member, so an unassigned EmailClient value equals None.
        /// </summary>
        None, Outlook_97, Outlook_2000, Outlook_2002, Outlook_2003, Outlook_2010, Outlook_Unknown,
        Outlook_Express, Eudora, Netscape, Mozilla, Hotmail, MSN, Yahoo_Mail, Opera_Webmail, Netscape_Webmail,
        AOL, AOL_Communicator, Opera, Earthlink, Unknown
    }
    public enum EmailBackend
    {
        MAPI, Mailto, Webmail, Outlook
    }

    public enum EmailFormat
    {
        /// <summary>
        /// ClientDefault is the zero value, so an unassigned EmailFormat means ClientDefault.
        /// </summary>
        ClientDefault, Text, Html
    }
    public interface IEmailPrefs
    {
        bool Email_Client_Use_Default { get; set; }
        EmailClient Email_Client { get; set; }
        EmailFormat Email_Format { get; set; }
        bool Send_Page_Add_Url { get; set; }
        bool Send_Page_Add_Preamble { get; set; }
        string Send_Page_Preamble { get; set; }
        bool Send_Page_Warning_Sent { get; set; }
    }
}
