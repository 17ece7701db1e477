// Hosts the e-mail settings panel (client and format pickers) on a SimpleEmailPrefs and composes
// a message to the recipients typed in, through the client chosen there.
// Usage: EmailExample.exe [default-mail-program [outlook-curver]] [recipients]
//   The optional first arguments register the PC's default mail program (HKLM\SOFTWARE\Clients\Mail,
//   and for "Microsoft Outlook" HKCR\Outlook.Application\CurVer), as Windows setup would.
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Com.Elbetec;
using Microsoft.Win32;

static class Program
{
	[STAThread]
	static void Main (string[] args)
	{
		if (args.Length > 0 && ! args[0].Contains ("@"))
		{
			Registry.LocalMachine.CreateSubKey (@"SOFTWARE\Clients\Mail").SetValue ("", args[0]);
			if (args.Length > 1 && ! args[1].Contains ("@"))
				Registry.ClassesRoot.CreateSubKey (@"Outlook.Application\CurVer").SetValue ("", args[1]);
		}
		Logger.Enable_Stderr = true;
		Application.Run (new MainForm (args.LastOrDefault (a => a.Contains ("@")) ?? ""));
	}
}

class MainForm : Form
{
	readonly SimpleEmailPrefs Prefs = new SimpleEmailPrefs ();
	readonly EmailConfigPrefsUserControl Config = new EmailConfigPrefsUserControl ();
	readonly TextBox To = new TextBox (), Subject = new TextBox (), Body = new TextBox (), Result = new TextBox ();
	readonly Button Compose = new Button ();

	public MainForm (String recipients)
	{
		Text = "E-mail example";
		ClientSize = new Size (430, 720);
		Config.App_Name = "EmailExample";
		Config.Prefs = Prefs;
		Config.Location = new Point (8, 8);
		Config.Settings_Modified += () => Result.Text = "settings modified";
		To.Text = recipients;
		Subject.Text = "Hello from EmailExample";
		Body.Text = "Plain text body.";
		Body.Multiline = Result.Multiline = Result.ReadOnly = true;
		Body.ReadOnly = false;
		Result.ScrollBars = ScrollBars.Vertical;
		int y = 390;
		foreach (var (label, box, height) in new[] { ("To:", To, 22), ("Subject:", Subject, 22), ("Body:", Body, 60) })
		{
			Controls.Add (new Label { Text = label, Location = new Point (8, y + 3), Size = new Size (60, 20) });
			box.Location = new Point (70, y);
			box.Size = new Size (350, height);
			Controls.Add (box);
			y += height + 8;
		}
		Compose.Text = "Compose";
		Compose.Location = new Point (70, y);
		Compose.Click += (s, e) => Do_Compose ();
		Result.Location = new Point (8, y + 34);
		Result.Size = new Size (412, 720 - y - 42);
		Controls.AddRange (new Control[] { Config, Compose, Result });
	}

	void Do_Compose ()
	{
		Config.Store ();
		EasyMailer mailer = new EasyMailer (Prefs) { Subject = Subject.Text, Body_Text = Body.Text, Body_Html = "<HTML><BODY><p>" + Body.Text + "</p></BODY></HTML>" };
		mailer.Add_Recipients (To.Text);
		mailer.Sent += () => Show_Result ("Sent through " + mailer.Client_Info + " (" + mailer.Client_Info.Backend + ")", true);
		mailer.Exception += ex => Show_Result ("Exception: " + ex.Message + (ex.InnerException != null ? " <- " + ex.InnerException.Message : ""), false);
		Result.Text = "composing through " + mailer.Client_Info + " (" + mailer.Client_Info.Backend + ") ...";
		mailer.Compose ();
	}

	// the result, and after Sent the newest message in the stand-ins' outbox
	void Show_Result (String text, bool sent)
	{
		String outbox = Environment.GetEnvironmentVariable ("EMAIL_OUTBOX") ?? Path.Combine (Path.GetTempPath (), "email-outbox");
		System.Threading.Thread.Sleep (300);
		FileInfo newest = Directory.Exists (outbox) ? new DirectoryInfo (outbox).GetFiles ().OrderBy (f => f.LastWriteTime).LastOrDefault () : null;
		if (sent && newest != null) text += "\r\n\r\nnewest in " + outbox + ":\r\n" + File.ReadAllText (newest.FullName).Replace ("\n", "\r\n");
		Console.WriteLine (text);
		Result.Text = text;
	}
}
