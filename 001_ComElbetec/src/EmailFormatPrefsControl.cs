/*
 * Edits the e-mail format preference with three radio buttons: the client's default, always HTML,
 * or always plain text. On Load it fills in the default button's label from the current client and
 * checks the button that matches Prefs.Email_Format. Store maps the checked button back into
 * Prefs. The parent calls Update_Default whenever the selected client changes, and every
 * CheckedChanged from the buttons is forwarded as Settings_Modified.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Com.Elbetec
{

	// Configure email format.
	public class EmailFormatPrefsControl : System.Windows.Forms.UserControl
	{
		private Logger Log = new Logger();
		
		
		// Preference to modify. :P
		public IEmailPrefs Prefs;
		
		// Labels for default setting.
		private const string DEFAULT_DEFAULT_FORMAT_LABEL = "Use client default";
		
		[DefaultValue(DEFAULT_DEFAULT_FORMAT_LABEL)]
		public string Default_Format_Label = DEFAULT_DEFAULT_FORMAT_LABEL;
		
		[DefaultValue(true)]
		public bool Append_Current_To_Default_Label = true;
		
		
		public EmailFormatPrefsControl() : base()
		{
			// Required for Windows Form Designer support.
			InitializeComponent();
		}
		
		public void Store()
		{
			// If no button is checked, the preference falls through to Text.
			if(FormatDefault.Checked) {
				Prefs.Email_Format = EmailFormat.ClientDefault;
			}
			else if(FormatHTML.Checked) {
				Prefs.Email_Format = EmailFormat.Html;
			}
			else {
				Prefs.Email_Format = EmailFormat.Text;
			}
		}
		
		private bool Loading_Control;
		
		// Name of calling client.
		public void Update_Default(EmailClient Client)
		{
			// The label is rebuilt from scratch on each call, so repeated client changes don't
			// stack suffixes. For example, a client whose default format is Html gives " Use
			// client default (html)".
			FormatDefault.Text = " " + Default_Format_Label;
			if(Append_Current_To_Default_Label) {
				EmailClientInfo ClientInfo = new EmailClientInfo(Client);
				FormatDefault.Text += " (" + ClientInfo.Default_Format.ToString().ToLower() + ")";
			}
		}
		
		private void EmailFormatPrefsControl_Load(System.Object sender, System.EventArgs e)
		{
			Loading_Control = true;
			if(! DesignMode) {
				// Outside design mode, Prefs must already be set, because it is read here with no
				// null check.
				if(Prefs.Email_Client_Use_Default) {
				    EmailClientInfo ClientInfo = new EmailClientInfo();
				    Update_Default(ClientInfo.Client);
				}else {
					Update_Default(Prefs.Email_Client);
				}
				// Any format other than ClientDefault or Html checks the plain-text button.
				if(Prefs.Email_Format == EmailFormat.ClientDefault) {
					FormatDefault.Checked = true;
				}else if (Prefs.Email_Format == EmailFormat.Html) {
					FormatHTML.Checked = true;
				}else {
					FormatText.Checked = true;
				}
			}
			Loading_Control = false;
		}
		
		
		/// <summary>
		/// Switching buttons raises this for both the unchecked and the checked button, so one user
		/// choice notifies twice. Checking a button during Load also raises it.
		/// </summary>
		private void CheckedChanged(System.Object sender, System.EventArgs e)
		{
			if(Settings_Modified != null) {
				Settings_Modified();
			}
		}
		
		public event Settings_ModifiedEventHandler Settings_Modified;
		public delegate void Settings_ModifiedEventHandler();
		
		protected override void Dispose(bool disposing)
		{
			if(disposing && components != null) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}
		
		private System.ComponentModel.IContainer components;
		internal System.Windows.Forms.RadioButton FormatText;
		internal System.Windows.Forms.RadioButton FormatHTML;
		internal System.Windows.Forms.RadioButton FormatDefault;
		
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.FormatText = new RadioButton();
			this.FormatHTML = new RadioButton();
			this.FormatDefault = new RadioButton();
			this.SuspendLayout();
			// 
			// FormatText
			// 
			this.FormatText.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.FormatText.Location = new Point(2, 50);
			this.FormatText.Name = "FormatText";
			this.FormatText.Size = new Size(230, 24);
			this.FormatText.TabIndex = 5;
			this.FormatText.Text = " Always send plain text e-mail";
			// 
			// FormatHTML
			// 
			this.FormatHTML.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.FormatHTML.Location = new Point(2, 23);
			this.FormatHTML.Name = "FormatHTML";
			this.FormatHTML.Size = new Size(232, 26);
			this.FormatHTML.TabIndex = 4;
			this.FormatHTML.Text = " Always send HTML e-mail";
			// 
			// FormatDefault
			// 
			this.FormatDefault.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.FormatDefault.Checked = true;
			this.FormatDefault.Location = new Point(2, 0);
			this.FormatDefault.Name = "FormatDefault";
			this.FormatDefault.Size = new Size(232, 20);
			this.FormatDefault.TabIndex = 3;
			this.FormatDefault.TabStop = true;
			this.FormatDefault.Text = " <Filled in>";
			// 
			// EmailFormatPrefsControl
			// 
			this.Controls.Add(this.FormatText);
			this.Controls.Add(this.FormatHTML);
			this.Controls.Add(this.FormatDefault);
			this.Name = "EmailFormatPrefsControl";
			this.Size = new Size(238, 76);
			this.ResumeLayout(false);
			
			this.Load += new System.EventHandler(this.EmailFormatPrefsControl_Load);
			this.FormatDefault.CheckedChanged += new System.EventHandler(this.CheckedChanged);
			this.FormatHTML.CheckedChanged += new System.EventHandler(this.CheckedChanged);
			this.FormatText.CheckedChanged += new System.EventHandler(this.CheckedChanged);
		}
	}
}
