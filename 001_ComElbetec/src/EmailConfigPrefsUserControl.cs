/*
 * Hosts two child editors, one for the e-mail service and one for the e-mail format, which share
 * one preferences object passed in through Prefs. When the service choice changes, the format
 * editor's default label is refreshed for the newly selected client before Settings_Modified is
 * raised. Format changes are only forwarded. Store writes both editors back, and App_Name is put
 * into the labels on Load, so it must be set before the control first loads.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Com.Elbetec
{
	// Control to configure all e-mail settings.
	public class EmailConfigPrefsUserControl : System.Windows.Forms.UserControl
	{
		public delegate void Settings_ModifiedEventHandler();
		// Name of calling program as substituted in the configuration pages.
		public string App_Name = "This Program";
		// Pass in the preferences you want edited.
		public IEmailPrefs Prefs {
			// Both children get the same object, so their Store calls write into one instance. Set
			// it before the control loads, because the format editor reads it in its Load handler.
			set {
				EmailClientPrefsControl.Prefs = value;
				EmailFormatPrefsControl.Prefs = value;
			}
		}
		
		public EmailConfigPrefsUserControl() : base()
		{
			// Required for Windows Form Designer support.
			InitializeComponent();
		}
		
		public void Store()
		{
			EmailClientPrefsControl.Store();
			EmailFormatPrefsControl.Store();
		}
		
		private void EmailConfigPrefsUserControl_Load(object sender, System.EventArgs e)
		{
			Sub_Label(LabelSub1);
			Sub_Label(LabelSub2);
		}
		
		// Something changed, tell our caller.
		private void Email_Client_Settings_Modified()
		{
			// Runs before notifying the caller, so the default label already names the new
			// client's format.
			EmailFormatPrefsControl.Update_Default(EmailClientPrefsControl.Selected_Client());
			if(Settings_Modified != null) {
				Settings_Modified();
			}
		}
		private void Email_Format_Settings_Modified()
		{
			if(Settings_Modified != null) {
				Settings_Modified();
			}
		}
		
		// Replaces @APP_NAME@ with the generic name, allowing us to subsitute in this app's name.
		private void Sub_Label(Label Label)
		{
			// For example, App_Name "Mailer" turns "@APP_NAME@ can send" into "Mailer can send".
			Label.Text = Regex.Replace(Label.Text, @"\@APP_NAME\@", App_Name);
		}
		
		public event Settings_ModifiedEventHandler Settings_Modified;
		
		protected override void Dispose(bool disposing)
		{
			if(disposing && components != null) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}
		
		private System.ComponentModel.IContainer components;
		internal System.Windows.Forms.GroupBox GroupBox4;
		internal EmailFormatPrefsControl EmailFormatPrefsControl;
		internal System.Windows.Forms.GroupBox GroupBox3;
		internal EmailClientPrefsControl EmailClientPrefsControl;
		internal System.Windows.Forms.Label Label5;
		internal System.Windows.Forms.Label LabelSub2;
		internal System.Windows.Forms.Label LabelSub1;
		
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.GroupBox4 = new GroupBox();
			this.EmailFormatPrefsControl = new EmailFormatPrefsControl();
			this.LabelSub2 = new Label();
			this.GroupBox3 = new GroupBox();
			this.EmailClientPrefsControl = new EmailClientPrefsControl();
			this.Label5 = new Label();
			this.LabelSub1 = new Label();
			this.GroupBox4.SuspendLayout();
			this.GroupBox3.SuspendLayout();
			this.SuspendLayout();
			// 
			// GroupBox4
			// 
			this.GroupBox4.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.GroupBox4.Controls.Add(this.EmailFormatPrefsControl);
			this.GroupBox4.Controls.Add(this.LabelSub2);
			this.GroupBox4.Font = new Font("Tahoma", 8F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
			this.GroupBox4.Location = new Point(0, 204);
			this.GroupBox4.Name = "GroupBox4";
			this.GroupBox4.Size = new Size(412, 170);
			this.GroupBox4.TabIndex = 7;
			this.GroupBox4.TabStop = false;
			this.GroupBox4.Text = " E-Mail Format ";
			// 
			// EmailFormatPrefsControl
			// 
			this.EmailFormatPrefsControl.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.EmailFormatPrefsControl.Font = new Font("Tahoma", 7.8F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
			this.EmailFormatPrefsControl.Location = new Point(30, 84);
			this.EmailFormatPrefsControl.Name = "EmailFormatPrefsControl";
			this.EmailFormatPrefsControl.Size = new Size(368, 78);
			this.EmailFormatPrefsControl.TabIndex = 1;
			// 
			// LabelSub2
			// 
			this.LabelSub2.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.LabelSub2.Font = new Font("Tahoma", 7.8F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
			this.LabelSub2.Location = new Point(12, 24);
			this.LabelSub2.Name = "LabelSub2";
			this.LabelSub2.Size = new Size(396, 56);
			this.LabelSub2.TabIndex = 0;
			this.LabelSub2.Text = "@APP_NAME@ can send either plain text or HTML e-mail. By default it picks the format best suited to the e-mail service you are using. To force a given format make a selection below.";
			// 
			// GroupBox3
			// 
			this.GroupBox3.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.GroupBox3.Controls.Add(this.EmailClientPrefsControl);
			this.GroupBox3.Controls.Add(this.Label5);
			this.GroupBox3.Controls.Add(this.LabelSub1);
			this.GroupBox3.Font = new Font("Tahoma", 8F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
			this.GroupBox3.Location = new Point(0, 0);
			this.GroupBox3.Name = "GroupBox3";
			this.GroupBox3.Size = new Size(412, 192);
			this.GroupBox3.TabIndex = 6;
			this.GroupBox3.TabStop = false;
			this.GroupBox3.Text = " E-Mail Service ";
			// 
			// EmailClientPrefsControl
			// 
			this.EmailClientPrefsControl.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.EmailClientPrefsControl.Font = new Font("Tahoma", 7.8F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
			this.EmailClientPrefsControl.Location = new Point(34, 106);
			this.EmailClientPrefsControl.Name = "EmailClientPrefsControl";
			this.EmailClientPrefsControl.Size = new Size(366, 74);
			this.EmailClientPrefsControl.TabIndex = 2;
			// 
			// Label5
			// 
			this.Label5.Font = new Font("Tahoma", 7.8F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
			this.Label5.Location = new Point(12, 80);
			this.Label5.Name = "Label5";
			this.Label5.Size = new Size(388, 19);
			this.Label5.TabIndex = 1;
			this.Label5.Text = "Please select what e-mail service to use:";
			// 
			// LabelSub1
			// 
			this.LabelSub1.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			this.LabelSub1.Font = new Font("Tahoma", 7.8F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
			this.LabelSub1.Location = new Point(12, 24);
			this.LabelSub1.Name = "LabelSub1";
			this.LabelSub1.Size = new Size(394, 50);
			this.LabelSub1.TabIndex = 0;
			this.LabelSub1.Text = "@APP_NAME@'s Send Message feature can use either your favorite PC e-mail program (Outlook, Outlook Express, AOL, Eudora, Netscape, etc.) or a Web-based e-mail program.";
			// 
			// EmailConfigPrefsUserControl
			// 
			this.Controls.Add(this.GroupBox4);
			this.Controls.Add(this.GroupBox3);
			this.Name = "EmailConfigPrefsUserControl";
			this.Size = new Size(412, 374);
			this.GroupBox4.ResumeLayout(false);
			this.GroupBox3.ResumeLayout(false);
			this.ResumeLayout(false);
			
			this.Load += new System.EventHandler(this.EmailConfigPrefsUserControl_Load);
			this.EmailClientPrefsControl.Settings_Modified += this.Email_Client_Settings_Modified;
			this.EmailFormatPrefsControl.Settings_Modified += this.Email_Format_Settings_Modified;
		}
	}
}
