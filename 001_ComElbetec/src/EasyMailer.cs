using System;
using System.Collections.Generic;
using System.Threading;
using System.Text.RegularExpressions;
using System.Web;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Diagnostics;
using Win32Mapi;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace Com.Elbetec
{
	public class EasyMailer
	{
		public class EmailClientUndefinedException : ApplicationException
		{
			public EmailClientUndefinedException (String error_msg) : base (error_msg)
			{
			}
		}
		
		public EmailClientInfo Client_Info;
		public EmailFormat Format;

		public bool Prefers_Html
		{
			get
			{
				// HTML is preferred when set explicitly, or when the format is Default and the
				// client accepts HTML.
				return (Format == EmailFormat.Html || (Format == EmailFormat.ClientDefault && Client_Info.Accepts_HTML));
			}
		}
		
		private String _Body_Used = null;
		
		public String Body_Used
		{
			get
			{
				return  this._Body_Used;
			}
		}
		
		// the subject of the email message
		public String Subject = "";
		
		// the plaintext body of the message
		public String Body_Text = "";
		
		// if set to a non-empty value, send this body to AOL clients instead of Body_Text when using mailto:
		public String Body_AOL = "";

		// the html body of the message
		public String Body_Html = "";

		// all the recipients combined as a comma-delimited string (really belongs to Client_Info)
		public String Recipients_As_String
		{
			get
			{
				return Recipients.Join(",");
			}
		}
		
		// array of all recipients - each is a string
		public BetterArrayList Recipients = new BetterArrayList();
		
		// string to append on bodies that are truncated (or to strip HTML close tags from in which case the string is never used)
		public String Truncated_Body_Sufix = " ... [truncated]";
		
		// list of the files to attach to the message
		public List<string> Attachments = new List<String>();

		// logging handle
		Logger Log = new Logger ();

		// constructor to use the default e-mail program
		public EasyMailer ()
		{
			// The caller's SynchronizationContext is captured so events raised on worker threads
			// can be posted back to it. When it is null, events fire on the worker thread.
			Context = SynchronizationContext.Current;
			Client_Info = new EmailClientInfo();
			Log.Debug ("client is " + Client_Info.ToString());
		}

		// constructor to use a specific e-mail program
		public EasyMailer (EmailClient client)
		{
			Context = SynchronizationContext.Current;
			Client_Info = new EmailClientInfo (client);
			Log.Debug ("client is " + Client_Info.ToString());
		}

		// constructor from the e-mail preferences
		public EasyMailer (IEmailPrefs Prefs)
		{
			Context = SynchronizationContext.Current;
			
			if (Prefs.Email_Client_Use_Default)
			{
				Client_Info = new EmailClientInfo();
			}
			else
			{
				Client_Info = new EmailClientInfo (Prefs.Email_Client);
			}

			Format = Prefs.Email_Format;
			
			Log.Debug ("client is {}", Client_Info);
		}

		// email client exceptions delegate
		public delegate void ExceptionEventHandler (Exception ex);
		
		// email client exception event
		public event ExceptionEventHandler Exception;
		
		// email message sent delegate
		public delegate void SentEventHandler ();
		
		// email message sent event
		public event SentEventHandler Sent;

		// -----------------------------------------
		// method: Add_Recipient
		// params: Address, address to add to message
		// this method adds an address to the mail message
		// -----------------------------------------
		public void Add_Recipient (String Address)
		{
			Log.Debug ("Add_Recipient({})", Address);
			Recipients.Add(Address);
		}
		
		// -----------------------------------------
		// method: Add_Recipients
		// params: Addresses, address to add to message
		// this method adds an comma-delimited set of addresses to the mail message
		// -----------------------------------------
		public void Add_Recipients (String Addresses)
		{
			// strip out whitespace
			Addresses = Regex.Replace(Addresses, @"\s+", "");
			
			// split around the commas and add each one
			foreach(String Address in Addresses.Split (",".ToCharArray()))
			{
				Add_Recipient (Address);
			}
		}

		public void Add_Attachments (params String[] filenames)
		{
			Attachments.AddRange(filenames);
		}
		
		// -----------------------------------------
		// method: Compose
		// params: void
		// this method launches the e-mail program using the backend of the client
		// and passes it the email addresses and message content
		// -----------------------------------------
		public void Compose ()
		{
			Log.Debug ("Compose() with Format={}, Prefers_Html={}, Backend={}", Format, Prefers_Html, Client_Info.Backend);
				
			try
			{
				// The non-short-circuit & evaluates both sides, with the same result here as &&.
				if (! Client_Info.Accepts_Attachments & Attachments.Count > 0)
				{
					throw new Exception ("attachments are not supported when sending mail with your e-mail client, " + Client_Info.ToString ());
				}
				
				foreach (String f in Attachments)
				{
					if (! File.Exists(f))
					{
						throw new Exception ("attachment file " + f + " does not exist");
					}
				}

				// Attachment checks run before the client check, so a missing file is reported
				// even when no client is set up.
				if (Client_Info.Client == EmailClient.None)
				{
					throw new EmailClientUndefinedException ("there is no default e-mail client setup for this PC");
				}
					
				if (Client_Info.Backend == EmailBackend.Mailto)
				{
					Compose_Mailto();
				}
				else if (Client_Info.Backend == EmailBackend.Webmail)
				{
					Compose_Webmail();
				}
				else if (Client_Info.Backend == EmailBackend.Outlook)
				{
					Compose_Outlook ();
			  	}
			  	else
			  	{
					Compose_MAPI();
				}
			}
			catch (Exception ex)
			{
				Log.Error (ex, "Compose() error");
				
				if (Exception != null)
				{
					Exception (ex);
				}
			}
		}

		// compose a message using MAPI
		private void Compose_MAPI ()
		{
			Log.Debug ("Composing a MAPI message");
			
			// The first client used over MAPI is kept for the whole process in a static field. If
			// the default client changes later, MAPI is not used again until the application
			// restarts.
			if (First_MAPI_Client == EmailClient.None)
			{
				First_MAPI_Client = Client_Info.Client;
			}
			else if (First_MAPI_Client != Client_Info.Client)
			{
				MessageBox.Show ("You recently switched your default e-mail program from " +
					First_MAPI_Client.ToString () + " to " + Client_Info.Client.ToString () +
					Environment.NewLine + Environment.NewLine +
					"You must quit and restart this application for this change to take effect.", 
					"Default Mail Program Change Detected", MessageBoxButtons.OK, MessageBoxIcon.Information);
				
				return ;
			}
			
			// MAPI runs on its own thread so the caller is not blocked while the compose window is
			// open.
			Thread T = new Thread(MAPI_Send);
			// MAPI is set to single-threaded apartment before any MAPI call on this thread.
			T.SetApartmentState(ApartmentState.STA);
           	
           	T.Start();
           	
           	Log.Debug ("Thread started");
		}

		// what was the first email program to use MAPI since the app was launched
		private static EmailClient First_MAPI_Client = EmailClient.None;
		
		private SynchronizationContext Context;
		private Exception Context_Exception;

		// this function is run as a seperate thread in order that two MAPI message
		// can be created at the same time
		private void MAPI_Send ()
		{
			try
			{
				Mapi mapi = new Mapi();
				
				if (! mapi.Logon(0))
				{
					Log.Debug ("Mapi.Error={}", mapi.Error());
					throw new ApplicationException ("MAPI logon failed");
				}
               	
				foreach(String Address in Recipients)
				{
					Log.Debug ("mapi.AddRecip({})", Address);
					mapi.AddRecip(Address, Address, true);
				}

				foreach (String attachment in this.Attachments)
				{
					Log.Debug ("mapi.Attach({})", Path.GetFullPath (attachment));
					mapi.Attach (attachment);
				}

           		if (! mapi.Send(Subject, Gen_API_Body()))
           		{
           			Log.Debug ("Mapi.Error={}", mapi.Error());
					throw new ApplicationException ("MAPI send failed");
           		}
           			
           		// Logoff only happens after a successful send. When the send fails, the exception
           		// skips it.
           		mapi.Logoff();
           		
           		Raise_Sent_Event();
           	}
           	catch (Exception ex)
			{
				Log.Error (ex, "Mapi.Send error");
				//Fire the Exception event
				Raise_Exception_Event (new ApplicationException ("there was an error creating a new " + Client_Info.ToString() + " mail message using MAPI", ex));
			}
		}

		private void Compose_Outlook ()
		{
			Log.Debug ("Composing an Outlook message");
			
			Thread T = new Thread(Outlook_Send);
           	
           	T.Start();
           	
           	Log.Debug ("Thread started");
		}

		// accesses the Outlook object and managers starting the process if necessary
		private Outlook.Application Outlook_App
		{
			get
			{
				Outlook.Application O = null;
				
				// attach to outlook if it is already running, otherwise start it
				if (Process.GetProcessesByName ("OUTLOOK").Length != 0)
				{
					 O = Marshal.GetActiveObject("Outlook.Application") as Outlook.Application;
				}
				else
				{
					O = Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("0006F03A-0000-0000-C000-000000000046"))) as	Outlook.Application;
				}
				
				return O;
			}
		}
		
		private void Outlook_Send ()
		{
			try
			{
				Outlook.Application O = Outlook_App;

				// Logon to Outlook

				Outlook.NameSpace ns = null;
				Outlook.MAPIFolder mf = null;

				if (O==null)
				{
					Raise_Exception_Event (new ApplicationException ("Outlook: Cannot open Outlook"));
					return;
				}
				
				// near-blind logon
				ns = O.GetNamespace("MAPI");
				if (ns == null)
				{
					ns = O.Session;
				}
				if (ns == null)
				{
					Raise_Exception_Event (new ApplicationException ("Outlook: cannot access Outlook"));
					return;
				}

				// The logon uses the current profile, with no dialog and no new session.
				ns.Logon(null,null,false,false);
				
				// Get the Outbox (where messages pending send get queued)

				mf = ns.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderOutbox);
				if (mf == null || mf.Items == null)
				{
					Raise_Exception_Event (new ApplicationException ("Outlook: cannot log on Outlook"));
					return;
				}

				// The item is created in the Outbox and only shown to the user, never sent from
				// here.
				Outlook.MailItem m = mf.Items.Add(Outlook.OlItemType.olMailItem) as Outlook.MailItem;
				if (m == null)
				{
					Raise_Exception_Event (new ApplicationException ("Outlook: cannot compose message using Outlook"));
					return;
				}

				// Set the TO: recipients
				m.To = Recipients_As_String;

				// Set the Subject
				m.Subject = Subject;
				
				// Set the UseHtml property and load the Body appropriately
				if (Prefers_Html) m.HTMLBody = Gen_API_Body ();
				else m.Body = Gen_API_Body ();

				if (this.Attachments == null)
				{
					Raise_Exception_Event (new ApplicationException ("Outlook_Send: Attachments is null"));
				}
				
				// attach the files
				for (int I = 0; I < Attachments.Count; I++)
				{
					// The attachment position is numbered from 1, following the list order.
					m.Attachments.Add(Path.GetFullPath (Attachments [I]), Outlook.OlAttachmentType.olByValue, I+1, "");
				}
				
				// Compose the message.
				m.Display(false);
				
				Raise_Sent_Event();
			}
			catch (Exception ex)
			{
				Log.Error (ex, "Outlook.MailItem.Display error");
				// Fire the Exception event
				Raise_Exception_Event (new ApplicationException ("there was an error composing a new " + Client_Info.ToString() + " mail message", ex));
			}
		}

		private void Compose_Webmail ()
		{
			Log.Info ("Composing a Webmail message");
			
			MatchEvaluator Replacer = new MatchEvaluator (Webmail_URL_Replace);
			
			// Each @s@, @t@ or @b@ in the template is replaced by the encoded subject, recipients
			// or body.
			String URL = Regex.Replace (Client_Info.Webmail_URL_Template, @"@([sbt])@", Replacer);
			
			try
			{
				Log.Debug ("URL Length: " + URL.Length.ToString());
				
				if (Client_Info.Use_IE_On_Webmail)
				{
					Process.Start("iexplore.exe", URL);
				}
				else
				{
					Process.Start (URL);
				}

				if (Sent != null)
				{
					Sent ();
				}
			}
			catch (Exception ex)
			{
				Log.Error (ex, "Webmail URL launch error");
				
				if (Exception != null)
				{
					Exception (new ApplicationException ("there was an error launching a browser to compose a new " + Client_Info.ToString () + " mail message", ex));
				}
			}
		}
		
		private String Webmail_URL_Replace (Match M)
		{
			String Tag = M.Result ("$1");
			
			if (Tag == "s")
			{
				return HttpUtility.UrlEncode (Subject);
			}
			else if (Tag == "t")
			{
				return HttpUtility.UrlEncode (Recipients_As_String);
			}
			else // body
			{
				String Body = Body_Text;
				
				if (Prefers_Html && Body_Html != "")
				{
					Body = Fixup_HTML (Body_Html);
				}
				
				// The body recorded here is the text before encoding and truncation, not what
				// actually goes into the URL.
				_Body_Used = Body;
				
				// Every part is URL-encoded before measuring, so the limit applies to the encoded
				// length. The 9 removed from the template length is the three @x@ placeholders of
				// three characters each; Truncate_Body counts the recipients unencoded, so the
				// overhead adds what encoding them adds.
				return Truncate_Body (HttpUtility.UrlEncode (Body), HttpUtility.UrlEncode (Subject), HttpUtility.UrlEncode (Truncated_Body_Sufix), HttpUtility.UrlEncode ("</BODY>"), (Client_Info.Webmail_URL_Template.Length - 9 + HttpUtility.UrlEncode (Recipients_As_String).Length - Recipients_As_String.Length));
			}
		}
		
		private void Compose_Mailto ()
		{
			String Body = null;
			String Subject_Quoted = null;

			Log.Info ("Composing a mailto: message");
				
			// AOL gets its own body only when Body_AOL is non-empty. Otherwise it falls through to
			// the HTML or text choice.
			if (Client_Info.Client == EmailClient.AOL & Body_AOL != "")
			{
				Body = Body_AOL;
			}
			else if (Prefers_Html && Body_Html != "")
			{
				Body = Fixup_HTML (Body_Html);
			}
			else
			{
				Body = Body_Text;
			}			
				
			_Body_Used = Body;

			// An empty subject is sent as a single space rather than left empty.
			if (Subject == "")
			{
				Subject_Quoted = " ";
			}
			else
			{
				Subject_Quoted = Escape_Mailto (Subject);
			}
							
			// The overhead counts only the fixed text of the link. Truncate_Body adds the
			// recipients, so the link built on the next line stays within Max_Size.
			Body = Truncate_Body (Escape_Mailto (Body), Subject_Quoted, Escape_Mailto (Truncated_Body_Sufix), "</BODY>", ("mailto:?subject=&body=".Length));
		
			String Mailto = "mailto:" + Recipients_As_String + "?subject=" + Subject_Quoted + "&body=" + Body;

			// This check only fails if the truncation arithmetic and the link built here disagree.
			// It is not a limit on user input.
			if (Client_Info.Size_Limited && Mailto.Length > Client_Info.Max_Size)
			{
				throw new ApplicationException ("code error in mailto computation; contact support");
			}
				
			Log.Debug ("Mailto Length: " + Mailto.Length.ToString());
				
			try
			{
				Process.Start (Mailto);
					
				if (Sent != null)
				{
					Sent ();
				}
			}
			catch (Exception ex)
			{
				Log.Error (ex, "mailto: URL launch error");
				
				if (Exception != null)
				{
					Exception (new ApplicationException ("there was an error launching " + Client_Info.ToString () + " to compose an e-mail message", ex));
				}
			}
		}
			
		// -----------------------------------------
		// method: Escape_Mailto
		// params: text, the text to do a URLEncode on
		// return: URL Encoded text
		// -----------------------------------------
		private String Escape_Mailto (String text)
		{
			String ret = null;
			
			if (text == null)
			{
				text = "";
			}
			
			ret = text;

			// The percent sign is escaped first. If it were escaped later, the % of the escapes
			// added below would be escaped a second time.
			ret = Regex.Replace (ret, @"\%", "%25");
			ret = Regex.Replace (ret, "&", "%26");
			ret = Regex.Replace (ret, "#", "%23");
			ret = Regex.Replace (ret, @"\?", "%3F");
			ret = Regex.Replace (ret, @"\+", "%2B");
			ret = Regex.Replace (ret, "=", "%3D");
			ret = Regex.Replace (ret, "\"", "%22");
			// Carriage returns are dropped and line feeds are encoded, so a CRLF line ending
			// becomes a single %0A.
			ret = Regex.Replace (ret, "\r", "");
			ret = Regex.Replace (ret, "\n", "%0A");

			return ret;
		}
		
		// perform formatting fix-up on html in body before sending
		private String Fixup_HTML (String body)
		{
			// these get applied to all the body input since if the regex doesn't exist it is simply unchanged ...
			RegexOptions Opts = RegexOptions.IgnoreCase | RegexOptions.Singleline;
			
			if (! Client_Info.Pass_Html_HEAD_Element)
			{
				// These patterns are lazy and run in single-line mode, so a tag's contents may
				// span several lines. HEAD is removed together with its contents, while BODY and
				// HTML keep their contents. The HEAD and HTML tags only match with no attributes.
				body = Regex.Replace (body, @"<HEAD>.*?</HEAD>", "", Opts);
			}
			if (! Client_Info.Pass_Html_BODY_Element)
			{
				body = Regex.Replace (body, @"<BODY.*?>(.*?)</BODY>", "$1", Opts);
			}
			if (! Client_Info.Pass_Html_HTML_Element)
			{
				body = Regex.Replace (body, @"<HTML>(.*?)</HTML>", "$1", Opts);
			}
			
			return body;
		}
		
		// handle truncation of a URL encoded email body
		private String Truncate_Body (String body, String subject, String truncate_msg, String body_close, Int32 overhead_size)
		{
			String Body = null;
			
			// size is already encoded ...
		  	Body = body;
			
			// do we care about truncation ...
			if (Client_Info.Size_Limited)
			{
				// is the message too big ...
				Int32 N = Body.Length + subject.Length + overhead_size - Client_Info.Max_Size + Recipients_As_String.Length;
				
				if (N > 0)
				{
					// amount to truncate ...
					String S = ".{" + (N + truncate_msg.Length).ToString() + "}";
						
					// When the body ends in a closing body tag, the cut is made just before the
					// tag and the tag is kept, so the truncated HTML still closes.
					if (Regex.IsMatch(Body, body_close, RegexOptions.IgnoreCase))
					{
						Body = Regex.Replace (Body, S + body_close, truncate_msg + body_close, RegexOptions.IgnoreCase);
					}
					else
					{
						// With no closing tag, the last characters of the body are removed. If the
						// body is shorter than the pattern, nothing matches and only the suffix is
						// appended.
						Body = Regex.Replace (Body, S + "$", "");
						Body = Body + truncate_msg;
					}
				}
			}
			
			return Body;
		}

				// generate the correct body for API-based clients
		private String Gen_API_Body ()
		{
			String Body = null;
			
			if (Prefers_Html && Body_Html != "")
			{
				Body = Fixup_HTML (Body_Html);

				// When the client passes the HTML element but the body has none, it is wrapped in
				// one. The test is case-sensitive, so a lower-case tag gets wrapped again.
				if (Client_Info.Pass_Html_HTML_Element && ! Regex.IsMatch(Body, "<HTML>"))
				{
					Body = "<HTML>" + Body + "</HTML>";
				}
			}
			else
			{
				Body = Body_Text;
			}
				
			_Body_Used = Body;

			return Body;
		}
		
		// fire the exception event in a thread-compatible way
		private void Raise_Exception_Event (Exception ex)
		{
			try
			{
				if (Context != null)
				{
					// Only one exception is stored at a time. A second post before the first is
					// handled replaces it, and both handlers see the newer one.
					Context_Exception = ex;
					Context.Post (Do_Raise_Exception_Event, null);
				}
				else if (Exception != null)
				{
					Exception (ex);
				}
			}
			catch
			{
			}
		}

		private void Do_Raise_Exception_Event (Object state)
		{
			if (Exception != null)
			{
				Exception (Context_Exception);
			}
		}

		// fire the sent event in a thread-compatible way
		private void Raise_Sent_Event ()
		{
			try
			{
				if (Context != null)
				{
					Context.Post (Do_Raise_Sent_Event, null);
				}
				else if (Sent != null)
				{
					Sent ();
				}
			}
			catch
			{
			}
		}

		private void Do_Raise_Sent_Event (Object state)
		{
			if (Sent != null)
			{
				Sent ();
			}
		}
	}
}
