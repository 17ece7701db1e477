// Stand-in helper shared by the Simple MAPI and Outlook stand-ins of this folder: where a mail
// program would open its compose window, the message is written as a text file to the outbox
// folder ($EMAIL_OUTBOX, else <temp>/email-outbox), one file per message, for the example and
// the tests to read.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace Stubs.Email
{
	internal static class Outbox
	{
		private static int Count;

		public static String Folder
		{
			get
			{
				String dir = Environment.GetEnvironmentVariable ("EMAIL_OUTBOX");
				return String.IsNullOrEmpty (dir) ? Path.Combine (Path.GetTempPath (), "email-outbox") : dir;
			}
		}

		// writes one message and returns the file's path
		public static String Write (String via, IEnumerable<String> to, String subject, IEnumerable<String> attachments, String body)
		{
			StringBuilder text = new StringBuilder ();
			text.Append ("Via: ").Append (via).Append ('\n');
			foreach (String t in to) text.Append ("To: ").Append (t).Append ('\n');
			text.Append ("Subject: ").Append (subject).Append ('\n');
			foreach (String a in attachments) text.Append ("Attachment: ").Append (a).Append ('\n');
			text.Append ('\n').Append (body);

			Directory.CreateDirectory (Folder);
			String file = Path.Combine (Folder, String.Format ("{0}-{1:yyyyMMdd-HHmmss-fff}-{2}.txt", via, DateTime.Now, Interlocked.Increment (ref Count)));
			File.WriteAllText (file, text.ToString ());
			return file;
		}
	}
}
