// Stand-in for the Win32Mapi wrapper of Windows Simple MAPI (MAPI32.dll: logon, recipients,
// attachments, send with the compose dialog), which does not exist outside Windows. Only the
// members EasyMailer calls. It keeps what it is handed and, on Send, writes the message to the
// outbox folder (see Outbox.cs) where the mail program's compose window would open.
using System;
using System.Collections.Generic;
using System.IO;
using Stubs.Email;

namespace Win32Mapi
{
	public class Mapi
	{
		private bool Logged_On;
		private String Last_Error = "";
		private readonly List<String> Recipients = new List<String> ();
		private readonly List<String> Attachments = new List<String> ();

		public bool Logon (int hwnd)
		{
			Logged_On = true;
			Last_Error = "";
			return true;
		}

		public String Error ()
		{
			return Last_Error;
		}

		public void AddRecip (String name, String address, bool flag)
		{
			Recipients.Add (name == address ? address : name + " <" + address + ">");
		}

		public void Attach (String path)
		{
			Attachments.Add (Path.GetFullPath (path));
		}

		// the message goes out as one piece; recipients and attachments are cleared after it
		public bool Send (String subject, String body)
		{
			if (! Logged_On)
			{
				Last_Error = "not logged on";
				return false;
			}
			if (Recipients.Exists (r => r.Trim () == ""))
			{
				Last_Error = "unknown recipient: empty address";
				return false;
			}
			foreach (String a in Attachments)
			{
				if (! File.Exists (a))
				{
					Last_Error = "attachment not found: " + a;
					return false;
				}
			}
			Outbox.Write ("MAPI", Recipients, subject, Attachments, body);
			Recipients.Clear ();
			Attachments.Clear ();
			return true;
		}

		public void Logoff ()
		{
			Logged_On = false;
		}
	}
}
