using System;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace Com.Elbetec
{
	public class EmailClientInfo
	{
		// which e-mail client does our backend support ...
		private EmailClient _Client;

		public EmailClient Client
		{
			get
			{
				return _Client;
			}
		}
								
		// do we know about this program ...
		public Boolean Has_Email
		{
			get
			{
				return Client != EmailClient.None;
			}
		}
		
		// which API backed do we use for this e-mail client
		public EmailBackend Backend = EmailBackend.MAPI;
		
		// the name of the client as read from the registry
		public String Registry_Name;
		
		// if true then files can be attached to messages sent with this client
		public Boolean Accepts_Attachments = false;
		
		// if true then E-mail Abiding Person can decide if they want to enter HTML or Text messages ...
		public Boolean Accepts_HTML = false;
		
		// default format for this client
		public EmailFormat Default_Format
		{
			get
			{
				if (Accepts_HTML)
				{
					return EmailFormat.Html;
				}
				else
				{
					return EmailFormat.Text;
				}
			}
		}
		
		// if > 0 then it contains the size limit of e-mail messages this program can accept - e.g. AOL = 505 and Opera = 2040
		public Int32 Max_Size = 0;
		
		// true if we're size limited
		public Boolean Size_Limited
		{
			get
			{
				return (Max_Size > 0);
			}
		}

		// true if we need the user to be logged into the site before we compose ...
		public Boolean Must_Be_Logged_In = false;

		// an array of strings that represent which versions e-mail clients that this library has been tested with
		public String[] Tested_Versions = null;

		// if false, the corresponding element is stripped from an HTML body before it is sent
		public Boolean Pass_Html_BODY_Element = true;
		public Boolean Pass_Html_HEAD_Element = true;
		public Boolean Pass_Html_HTML_Element = true;
		
		// used only with webmail backends: do we launch IE?
		public Boolean Use_IE_On_Webmail;
		
		// For Webmail type e-mail clients, this provides the URL which is launched
		// the following text strings are replaced with corresponding parts of the message
		// @s@	= subject
		// @t@	= to:
		// @b@	= body
		public String Webmail_URL_Template;
		
		public EmailClientInfo (EmailClient Client)
		{
			Set_Fields (Client);
		}

		public EmailClientInfo ()
		{
			// The default value of this key names the default mail program. An empty name maps to
			// None below, and a name not listed maps to Unknown.
			Registry_Name = Get_Registry (Registry.LocalMachine, "SOFTWARE\\Clients\\Mail");
			EmailClient Client = EmailClient.None;
			
			switch (Registry_Name)
			{
				case "AOL":
					Client = EmailClient.AOL;
					break;

				case "AOL Communicator Mail":
					Client = EmailClient.AOL_Communicator;
					break;

				case "Eudora":
					Client = EmailClient.Eudora;
					break;

				case "Hotmail":
					Client = EmailClient.Hotmail;
					break;

				case "Mozilla":
					Client = EmailClient.Mozilla;
					break;
				
				case "Netscape":
					Client = EmailClient.Netscape;
					break;

				case "Microsoft Outlook":
				
					// check versioning to see if it is Outlook 97, 98 or XP							
					String Current_Version = Get_Registry (Registry.ClassesRoot, @"Outlook.Application\CurVer");
						
					// Only the first run of digits in CurVer is used as the major version.
					Match Version_Test = Regex.Match (Current_Version, "(\\d+)");
														
					if (! Version_Test.Success)
					{
						// When CurVer has no digits, Client is still None here, so a Registry_Name
						// of Microsoft Outlook is set up as None and Compose rejects it.
						Set_Fields (Client);
						return;
					}
						
					switch (Version_Test.Groups[1].ToString())
					{
						case "8":
							Client = EmailClient.Outlook_97;
							Registry_Name += " 97";
							break;
						
						case "9":
							Client = EmailClient.Outlook_2000;
							Registry_Name += " 2000";
							break;
							
						case "10":
							Client = EmailClient.Outlook_2002;
							Registry_Name += " 2002/XP";
							break;

						case "11":
							Client = EmailClient.Outlook_2003;
							Registry_Name += " 2003";
							break;
							
						// Only the versions listed here are named. Any other number becomes
						// Outlook_Unknown, which still uses the Outlook backend.
						case "14":
							Client = EmailClient.Outlook_2010;
							Registry_Name += " 2010";
							break;

						default:
							Client = EmailClient.Outlook_Unknown;
							Registry_Name += " (Unknown Ver)";
							break;
					}
					break;
				
				case "Outlook Express":
					Client = EmailClient.Outlook_Express;
					break;

				case "Opera":
					Client = EmailClient.Opera;
					break;
				
				case "Yahoo! Mail":
					Client = EmailClient.Yahoo_Mail;
					break;
				
				case "MSN Explorer":
					Client = EmailClient.MSN;
					break;
				
				case "EarthLink TotalAccess MailBox":
					Client = EmailClient.Earthlink;
					break;
			}

			// A blank or whitespace-only registry name means there is no default client, whatever
			// the switch matched.
			if (Regex.IsMatch (Registry_Name, @"^\s*$"))
			{
				Client = EmailClient.None;
			}
			else if (Client == EmailClient.None)
			{
				Client = EmailClient.Unknown;
			}
				
			Set_Fields (Client);
		}
		
		public override String ToString ()
		{
			if (! String.IsNullOrEmpty (Registry_Name))
			{
				return Registry_Name;
			}
			else
			{
				return Client.ToString ();
			}
		}
		
		// set fields by client id
		private void Set_Fields (EmailClient Client)
		{		
			_Client = Client;
				
			switch (Client)
			{
	       	 		case EmailClient.Eudora:
	       	 		
	       	 			Accepts_HTML = true;
	       	 			
	       	 			Set_Tested_Versions ("6.0.0.22");
	       	 			break;
	       	 			
	       	 		case EmailClient.Mozilla:
		
						Accepts_HTML = true;
									
						Set_Tested_Versions ("1.4");
						break;
						
					case EmailClient.Netscape:
						Accepts_HTML = true;
										
						Set_Tested_Versions ("7.1");
						break;
									
					case EmailClient.Outlook_Unknown:
						Accepts_HTML = true;
									
						Backend = EmailBackend.Outlook;
						break;

					case EmailClient.Outlook_2010:
						Accepts_HTML = true;
						
						Backend = EmailBackend.Outlook;
						
						Set_Tested_Versions ("14.0.7166.5000 (Office 2010)");
						break;

					case EmailClient.Outlook_2003:
						Accepts_HTML = true;
						
						Backend = EmailBackend.Outlook;
						
						Set_Tested_Versions ("11.8118.8107 (Office 2003)");
						break;
						
					case EmailClient.Outlook_2002:
						Accepts_HTML = true;
						
						Backend = EmailBackend.Outlook;
						
						Set_Tested_Versions ("10.2627.2625 (Office 2002/XP)");
						break;
	
					case EmailClient.Outlook_2000:
						Accepts_HTML = true;
						
						Backend = EmailBackend.Outlook;
						
						Set_Tested_Versions ("9.0.0.6627 (Office 2000)");
						break;
					
	       	 		// Outlook 97 keeps the MAPI backend and does not accept HTML.
	       	 		case EmailClient.Outlook_97:
						Set_Tested_Versions ("8.04.5619 (Office 97)");
						break;
	      	 	
					case EmailClient.Outlook_Express:
						Accepts_HTML = false;
						
						Set_Tested_Versions ("6.00.2600", "6.00.2800.1123");
						break;
						
					// AOL goes through mailto with a 505-character limit, and its HTML body is
					// stripped of the HTML, HEAD and BODY tags.
					case EmailClient.AOL:
						Backend = EmailBackend.Mailto;
						
						Max_Size = 505;
	
						Accepts_HTML = true;
						Pass_Html_HTML_Element = false;
						Pass_Html_HEAD_Element = false;
						Pass_Html_BODY_Element = false;
						
						Set_Tested_Versions ("8.0.4129.910");
						break;
					
					case EmailClient.AOL_Communicator:
						Accepts_HTML = true;
						Pass_Html_HEAD_Element = false;
						Pass_Html_BODY_Element = false;
	
						Set_Tested_Versions ("2003-07-28.3");
						break;
				
					case EmailClient.Opera:
						Backend = EmailBackend.Mailto;
						
						Max_Size = 2040;
		
						Accepts_HTML = false;
						
						Set_Tested_Versions ("7.11.2887");
						break;
	
					case EmailClient.Earthlink:
						Accepts_HTML = true;
						
						Set_Tested_Versions ("2004.0.129.0");
						break;
						
					case EmailClient.MSN:
						Accepts_HTML = false;
	
						Set_Tested_Versions ("8.5.0017.1202");
						break;
						
					case EmailClient.Hotmail:
						// Webmail clients have the browser URL limited by Max_Size. Their
						// templates carry the @t@, @s@ and @b@ placeholders.
						Backend = EmailBackend.Webmail;
						
						Use_IE_On_Webmail = true;
						
						Max_Size = 900;
						
						Webmail_URL_Template = "http://www.hotmail.com/secure?action=compose&to=@t@&subject=@s@&body=@b@";
										
	       	 			Set_Tested_Versions ("2003-09-21");
	       	 			break;
	       	 			
	       	 		case EmailClient.Yahoo_Mail:
				 		Accepts_HTML = false;
				 		
				 		Backend = EmailBackend.Webmail;
				 		
				 		Pass_Html_HTML_Element = false;
				 		
				 		Max_Size = 2030;
				 		
				 		Webmail_URL_Template = "http://compose.mail.yahoo.com/?To=@t@&Subj=@s@&Body=@b@";
	       	 		
	       	 			Set_Tested_Versions ("2003-09-21");
	       	 			break;
	       	 			
	       	 		case EmailClient.Opera_Webmail:
				 		Backend = EmailBackend.Webmail;
				 		
				 		Max_Size = 2030;
    	 		
						Webmail_URL_Template = "http://mymail.operamail.com/scripts/mail/Outblaze.mail?compose=1&to=@t@&subject=@s@&body=@b@";
	
						Must_Be_Logged_In = true;
						
						Set_Tested_Versions ("2003-09-21");
	       	 			break;

	       	 		case EmailClient.Netscape_Webmail:
				 		Backend = EmailBackend.Webmail;
				 		
				 		Max_Size = 2030;
				 		
						Webmail_URL_Template = "http://ncmail.netscape.com/compose.adp?mailTo=@t@&mailSubject=@s@&mailBody=@b@";
	
						Must_Be_Logged_In = true;

						Set_Tested_Versions ("2003-09-21");
						break;
					
					case EmailClient.Unknown:
						Accepts_HTML = false;
	
						break;
	
			}
			
			// set up for file attachments

                  if (Backend == EmailBackend.MAPI | Backend == EmailBackend.Outlook)
                        Accepts_Attachments = true;
		}

		// generate standard strings from values ...
		private void Set_Tested_Versions (params String[] Versions)
		{
			Tested_Versions = Versions;
		}
		
		private String Get_Registry (RegistryKey Top_Key, String Sub_Key)
		{
			return Get_Registry (Top_Key, Sub_Key, "");
		}
		
		// get a registry value
		private String Get_Registry (RegistryKey Top_Key, String Sub_Key, String Value_Name)
		{
			// OpenSubKey returns null for a missing key. The null then fails inside the try and
			// gives an empty string.
			RegistryKey K = Top_Key.OpenSubKey (Sub_Key);
				
			try
			{
				// The value read is always the key's default, whatever Value_Name is passed in.
				return K.GetValue ("").ToString();
			}
			catch
			{
				return "";
			}
		}
	}
}
