/*
 * Keeps email preferences in memory as plain fields behind the IEmailPrefs properties, with no
 * validation or persistence, so each getter returns what its setter last stored.
 */
namespace Com.Elbetec
{
    public class SimpleEmailPrefs : IEmailPrefs
    {
        /// <summary>
        /// Starts true, so a new instance uses the default client until changed.
        /// </summary>
        private bool _Email_Client_Use_Default =true;
        /// <summary>
        /// Unset, these hold enum zero values: None for the client and ClientDefault for the
        /// format.
        /// </summary>
        private EmailClient _Email_Client;
        private EmailFormat _Email_Format;
        private bool _Send_Page_Add_Preamble;
        private bool _Send_Page_Add_Url;
        /// <summary>
        /// Null until assigned, even when adding a preamble is turned on.
        /// </summary>
        private string _Send_Page_Preamble;
        private bool _Send_Page_Warning_Sent;

        public EmailClient Email_Client { get => _Email_Client; set => _Email_Client = value; }
        public bool Email_Client_Use_Default { get => _Email_Client_Use_Default; set => _Email_Client_Use_Default = value; }
        public EmailFormat Email_Format { get => _Email_Format; set => _Email_Format = value; }
        public bool Send_Page_Add_Preamble { get => _Send_Page_Add_Preamble; set => _Send_Page_Add_Preamble = value; }
        public bool Send_Page_Add_Url { get => _Send_Page_Add_Url; set => _Send_Page_Add_Url = value; }
        public string Send_Page_Preamble { get => _Send_Page_Preamble; set => _Send_Page_Preamble = value; }
        public bool Send_Page_Warning_Sent { get => _Send_Page_Warning_Sent; set => _Send_Page_Warning_Sent = value; }
    }
}
