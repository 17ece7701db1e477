using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior (DisableTestParallelization = true)]

namespace Com.Elbetec.Tests
{
	public class EmailTests
	{
		static readonly String Outbox = Path.Combine (Path.GetTempPath (), "email-tests-" + Guid.NewGuid ().ToString ("N"));

		[DllImport ("libdl.so.2")]
		static extern IntPtr dlopen (String file, int mode);

		// outbox, a private Mono registry, the URL recorder first on PATH, the COM activation stand-in loaded
		static EmailTests ()
		{
			Environment.SetEnvironmentVariable ("EMAIL_OUTBOX", Outbox);
			Environment.SetEnvironmentVariable ("MONO_REGISTRY_PATH", Outbox + "-registry");
			DirectoryInfo dir = new DirectoryInfo (AppDomain.CurrentDomain.BaseDirectory);
			while (! Directory.Exists (Path.Combine (dir.FullName, "stubs", "Email", "handlers"))) dir = dir.Parent;
			Environment.SetEnvironmentVariable ("PATH", Path.Combine (dir.FullName, "stubs", "Email", "handlers") + Path.PathSeparator + Environment.GetEnvironmentVariable ("PATH"));
			dlopen (Path.Combine (AppDomain.CurrentDomain.BaseDirectory, "libole32.so"), 2);
		}

		static void Set_Default_Client (String name, String outlook_version = null)
		{
			Registry.LocalMachine.DeleteSubKeyTree (@"SOFTWARE\Clients\Mail", false);
			Registry.ClassesRoot.DeleteSubKeyTree (@"Outlook.Application", false);
			if (name != null) Registry.LocalMachine.CreateSubKey (@"SOFTWARE\Clients\Mail").SetValue ("", name);
			if (outlook_version != null) Registry.ClassesRoot.CreateSubKey (@"Outlook.Application\CurVer").SetValue ("", outlook_version);
		}

		static EasyMailer Mailer (EmailClient client)
		{
			SynchronizationContext.SetSynchronizationContext (null);
			EasyMailer m = new EasyMailer (client) { Subject = "Hi there", Body_Text = "text body", Body_Html = "<HTML><BODY>html body</BODY></HTML>" };
			m.Add_Recipients ("a@x.example, b@y.example");
			return m;
		}

		// composes; returns the Exception event's argument, or null and the outbox file made for Sent
		static Exception Compose (EasyMailer m, out String file)
		{
			ManualResetEventSlim done = new ManualResetEventSlim ();
			Exception error = null;
			String[] before = Directory.Exists (Outbox) ? Directory.GetFiles (Outbox) : new String[0];
			m.Sent += () => done.Set ();
			m.Exception += e => { error = e; done.Set (); };
			m.Compose ();
			Assert.True (done.Wait (20000), "neither Sent nor Exception");
			file = null;
			for (int i = 0; error == null && file == null && i < 100; i++, Thread.Sleep (100))
				file = Directory.Exists (Outbox) ? Directory.GetFiles (Outbox).Except (before).FirstOrDefault () : null;
			return error;
		}

		[Fact]
		public void Prefs_controls_show_and_store_the_preferences ()
		{
			Set_Default_Client (null);
			SimpleEmailPrefs prefs = new SimpleEmailPrefs { Email_Client_Use_Default = false, Email_Client = EmailClient.Yahoo_Mail, Email_Format = EmailFormat.Html };
			EmailConfigPrefsUserControl config = new EmailConfigPrefsUserControl { App_Name = "Mailer", Prefs = prefs };
			int modified = 0;
			config.Settings_Modified += () => modified++;
			using (Form form = new Form ())
			{
				form.Controls.Add (config);
				form.Show ();
				Application.DoEvents ();
				RadioButton Radio (String name) => (RadioButton) config.Controls.Find (name, true).Single ();

				Assert.True (Radio ("ClientYahoo").Checked);
				Assert.True (Radio ("FormatHTML").Checked);
				Assert.Equal (" Your default mail program (None)", Radio ("ClientDefault").Text);
				Assert.StartsWith ("Mailer can send", config.Controls.Find ("LabelSub2", true).Single ().Text);

				modified = 0;
				Radio ("ClientHotmail").Checked = true;
				Radio ("FormatText").Checked = true;
				Assert.True (modified > 0);
				Assert.Equal (" Use client default (text)", Radio ("FormatDefault").Text);
				config.Store ();
			}
			Assert.False (prefs.Email_Client_Use_Default);
			Assert.Equal (EmailClient.Hotmail, prefs.Email_Client);
			Assert.Equal (EmailFormat.Text, prefs.Email_Format);
		}

		[Theory]
		[InlineData (null, null, EmailClient.None, "None", EmailBackend.MAPI)]
		[InlineData ("Microsoft Outlook", "Outlook.Application.11", EmailClient.Outlook_2003, "Microsoft Outlook 2003", EmailBackend.Outlook)]
		[InlineData ("Microsoft Outlook", "Outlook.Application.16", EmailClient.Outlook_Unknown, "Microsoft Outlook (Unknown Ver)", EmailBackend.Outlook)]
		[InlineData ("AOL", null, EmailClient.AOL, "AOL", EmailBackend.Mailto)]
		[InlineData ("Pine", null, EmailClient.Unknown, "Pine", EmailBackend.MAPI)]
		public void Client_info_reads_the_default_client (String name, String outlook_version, EmailClient client, String shown, EmailBackend backend)
		{
			Set_Default_Client (name, outlook_version);
			EmailClientInfo info = new EmailClientInfo ();
			Assert.Equal (client, info.Client);
			Assert.Equal (shown, info.ToString ());
			Assert.Equal (backend, info.Backend);
		}

		[Theory]
		[InlineData (EmailClient.Eudora, "MAPI", "<HTML><BODY>html body</BODY></HTML>")]
		[InlineData (EmailClient.Outlook_2003, "Outlook", "<HTML><BODY>html body</BODY></HTML>")]
		[InlineData (EmailClient.Outlook_2010, "Outlook", "text body")]
		public void Compose_hands_the_message_to_the_API_back_ends (EmailClient client, String via, String body)
		{
			String attachment = Path.GetTempFileName ();
			EasyMailer m = Mailer (client);
			m.Add_Attachments (attachment);
			if (client == EmailClient.Outlook_2010) m.Format = EmailFormat.Text;
			Assert.Null (Compose (m, out String file));
			Assert.Equal ("Via: " + via + "\nTo: a@x.example\nTo: b@y.example\nSubject: Hi there\nAttachment: " + attachment + "\n\n" + body, File.ReadAllText (file));
		}

		// Hotmail starts iexplore.exe by name; the mailto: and bare-URL links go through
		// Process.Start(url) to xdg-open (the test host runs with libshell32.so preloaded)
		[Theory]
		[InlineData (EmailClient.Hotmail, "iexplore.exe", "http://www.hotmail.com/secure?action=compose&to=a%40x.example%2cb%40y.example&subject=Hi+there&body=text+body")]
		[InlineData (EmailClient.Yahoo_Mail, "xdg-open", "http://compose.mail.yahoo.com/?To=a%40x.example%2cb%40y.example&Subj=Hi+there&Body=text+body")]
		[InlineData (EmailClient.AOL, "xdg-open", "mailto:a@x.example,b@y.example?subject=Hi there&body=html body")]
		[InlineData (EmailClient.AOL, "xdg-open", "mailto:a@x.example,b@y.example?subject=Q%231%3F a%2Bb&body=html body", "Q#1? a+b")]
		public void Compose_opens_the_link_in_its_handler (EmailClient client, String via, String link, String subject = "Hi there")
		{
			EasyMailer m = Mailer (client);
			m.Subject = subject;
			Assert.Null (Compose (m, out String file));
			Assert.Equal ("Via: " + via + "\n\n" + link + "\n", File.ReadAllText (file));
		}

		[Theory]
		[InlineData (EmailClient.Hotmail, 900, "+...+%5btruncated%5d")]
		[InlineData (EmailClient.Yahoo_Mail, 2030, "+...+%5btruncated%5d")]
		[InlineData (EmailClient.AOL, 505, " ... [truncated]")]
		public void Bodies_past_the_size_limit_are_truncated (EmailClient client, int limit, String suffix)
		{
			EasyMailer m = Mailer (client);
			m.Body_Text = new String ('x', 3000);
			m.Format = EmailFormat.Text;
			Assert.Null (Compose (m, out String file));
			String url = File.ReadAllLines (file)[2];
			Assert.True (url.Length <= limit, url.Length + " > " + limit);
			Assert.EndsWith (suffix, url);
		}

		[Fact]
		public void Compose_errors_raise_the_Exception_event ()
		{
			Set_Default_Client (null);
			SynchronizationContext.SetSynchronizationContext (null);
			Assert.IsType<EasyMailer.EmailClientUndefinedException> (Compose (new EasyMailer (), out _));

			EasyMailer m = Mailer (EmailClient.Eudora);
			m.Add_Attachments ("no-such-file.txt");
			Assert.Equal ("attachment file no-such-file.txt does not exist", Compose (m, out _).Message);

			m = Mailer (EmailClient.Hotmail);
			m.Add_Attachments (Path.GetTempFileName ());
			Assert.StartsWith ("attachments are not supported", Compose (m, out _).Message);

			m = Mailer (EmailClient.Eudora);
			m.Recipients.Clear ();
			m.Add_Recipients (" ");
			Exception error = Compose (m, out _);
			Assert.Equal ("there was an error creating a new Eudora mail message using MAPI", error.Message);
			Assert.Equal ("MAPI send failed", error.InnerException.Message);
		}
	}
}
