// Stand-in for the Outlook interop types (Microsoft.Office.Interop.Outlook) and for the Outlook
// program behind them: only the members EasyMailer calls. A message created in the Outbox keeps
// what it is handed (To, Subject, Body/HTMLBody, attachments) and Display() writes it to the
// outbox folder (see Outbox.cs) where Outlook would show its compose window. Outlook is reached
// as a COM object: ole32.c (libole32.so, the stand-in for Windows' COM activation) answers
// CoCreateInstance for Outlook's class id with OutlookServer.Create(), a COM pointer to Application.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Stubs.Email;

namespace Microsoft.Office.Interop.Outlook
{
	public enum OlDefaultFolders { olFolderOutbox }
	public enum OlItemType { olMailItem }
	public enum OlAttachmentType { olByValue }

	[ComImport, ComVisible (true), Guid ("732053c9-5750-44d7-83f4-395e0836c762"), InterfaceType (ComInterfaceType.InterfaceIsIUnknown)]
	public interface Application
	{
		NameSpace GetNamespace (String Type);
		NameSpace Session { get; }
	}

	[ComImport, ComVisible (true), Guid ("bfd186b7-185a-4e5e-b49c-238f3c4da880"), InterfaceType (ComInterfaceType.InterfaceIsIUnknown)]
	public interface NameSpace
	{
		void Logon (String Profile, String Password, bool ShowDialog, bool NewSession);
		MAPIFolder GetDefaultFolder (OlDefaultFolders FolderType);
	}

	[ComImport, ComVisible (true), Guid ("9bb84d7c-ef11-480f-a923-4d9c9ef4f65c"), InterfaceType (ComInterfaceType.InterfaceIsIUnknown)]
	public interface MAPIFolder
	{
		Items Items { get; }
	}

	[ComImport, ComVisible (true), Guid ("31570266-baee-42dc-9d15-8dc85a3c1cbf"), InterfaceType (ComInterfaceType.InterfaceIsIUnknown)]
	public interface Items
	{
		MailItem Add (OlItemType Type);
	}

	[ComImport, ComVisible (true), Guid ("aea7c4ae-eb2f-49b4-ba27-c8acfe371fe1"), InterfaceType (ComInterfaceType.InterfaceIsIUnknown)]
	public interface MailItem
	{
		String To { get; set; }
		String Subject { get; set; }
		String Body { get; set; }
		String HTMLBody { get; set; }
		Attachments Attachments { get; }
		void Display (bool Modal);
	}

	[ComImport, ComVisible (true), Guid ("53a47f7b-a3ed-482c-ba08-40373e258684"), InterfaceType (ComInterfaceType.InterfaceIsIUnknown)]
	public interface Attachments
	{
		void Add (String Source, OlAttachmentType Type, int Position, String DisplayName);
	}
}

namespace Stubs.Email
{
	using Outlook = Microsoft.Office.Interop.Outlook;

	// the running Outlook: one session whose Outbox holds the items created in it
	[ComVisible (true)]
	public class OutlookServer : Outlook.Application, Outlook.NameSpace, Outlook.MAPIFolder, Outlook.Items
	{
		private bool Logged_On;

		// called by libole32.so's CoCreateInstance
		public static IntPtr Create ()
		{
			return Marshal.GetIUnknownForObject (new OutlookServer ());
		}

		public Outlook.NameSpace GetNamespace (String Type) { return Type == "MAPI" ? this : null; }
		public Outlook.NameSpace Session { get { return this; } }
		public void Logon (String Profile, String Password, bool ShowDialog, bool NewSession) { Logged_On = true; }
		public Outlook.MAPIFolder GetDefaultFolder (Outlook.OlDefaultFolders FolderType) { return Logged_On ? this : null; }
		public Outlook.Items Items { get { return this; } }
		public Outlook.MailItem Add (Outlook.OlItemType Type) { return new OutlookMailItem (); }
	}

	[ComVisible (true)]
	public class OutlookMailItem : Outlook.MailItem, Outlook.Attachments
	{
		public String To { get; set; }
		public String Subject { get; set; }
		public String Body { get; set; }
		public String HTMLBody { get; set; }
		public Outlook.Attachments Attachments { get { return this; } }

		private readonly SortedList<int, String> Files = new SortedList<int, String> ();

		public void Add (String Source, Outlook.OlAttachmentType Type, int Position, String DisplayName)
		{
			Files.Add (Position, Source);
		}

		public void Display (bool Modal)
		{
			Outbox.Write ("Outlook", (To ?? "").Split (new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries), Subject, Files.Values, HTMLBody ?? Body);
		}
	}
}
