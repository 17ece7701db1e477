/*
 * A WinForms user control that lets the user pick the default mail program, Yahoo! Mail or
 * Hotmail. It reads the saved choice from Prefs on Load and writes it back only when Store is
 * called. All three radio buttons share one CheckedChanged handler, which raises
 * Settings_Modified. At run time, Prefs must be assigned before the control loads.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;

namespace Com.Elbetec {
    public partial class EmailClientPrefsControl : UserControl {
        public IEmailPrefs Prefs;
        private Logger Log = new Logger();

        [DefaultValue(DEFAULT_DEFAULT_CLIENT_LABEL)]
        public string Default_Client_Label = DEFAULT_DEFAULT_CLIENT_LABEL;
        [DefaultValue(true)]
        public bool Append_Current_To_Default_Label = true;

        private const string DEFAULT_DEFAULT_CLIENT_LABEL = "Your default mail program";

        public event Settings_ModifiedEventHandler Settings_Modified;

        public delegate void Settings_ModifiedEventHandler();

        public EmailClientPrefsControl() {
            InitializeComponent();
        }

        /// <summary>
        /// When the default option is checked, only the flag is written and Email_Client keeps its
        /// old value. Otherwise, any choice other than Hotmail is stored as Yahoo_Mail.
        /// </summary>
        public void Store() {
            if (ClientDefault.Checked) {
                Prefs.Email_Client_Use_Default = true;
            } else {
                Prefs.Email_Client_Use_Default = false;
                if (ClientHotmail.Checked) {
                    Prefs.Email_Client = EmailClient.Hotmail;
                } else {
                    Prefs.Email_Client = EmailClient.Yahoo_Mail;
                }
            }
        }

        /// <summary>
        /// The default option is resolved to a concrete client through a new EmailClientInfo.
        /// </summary>
        public EmailClient Selected_Client() {
            if (ClientDefault.Checked) {
                EmailClientInfo info = new EmailClientInfo();
                return info.Client;
            } else {
                if (ClientHotmail.Checked) {
                    return EmailClient.Hotmail;
                } else {
                    return EmailClient.Yahoo_Mail;
                }
            }
        }


        /// <summary>
        /// True only during Load, so the Checked assignments made there do not raise
        /// Settings_Modified.
        /// </summary>
        private bool Loading_Control;
        
        private void EmailClientPrefsControl_Load(object sender, EventArgs e) {
            Loading_Control = true;
            ClientDefault.Text = " " + Default_Client_Label;
            if (Append_Current_To_Default_Label) {
                EmailClientInfo client = new EmailClientInfo();
                ClientDefault.Text += " (" + client.ToString() + ")";
            }
            // Prefs is not read in the designer.
            if (!DesignMode) {
                if (Prefs.Email_Client_Use_Default) {
                    ClientDefault.Checked = true;
                } else {
                    if (Prefs.Email_Client == EmailClient.Yahoo_Mail) {
                        ClientYahoo.Checked = true;
                    } else if (Prefs.Email_Client == EmailClient.Hotmail) {
                        ClientHotmail.Checked = true;
                    } else {
                        // A stored client that is neither Yahoo_Mail nor Hotmail falls back to the
                        // default option.
                        ClientDefault.Checked = true;
                    }
                }
            }
            Loading_Control = false;
        }

        private void ClientDefault_CheckedChanged(object sender, EventArgs e) {
            if (!Loading_Control && Settings_Modified != null) {
                Settings_Modified();
            }
        }
    }
}
