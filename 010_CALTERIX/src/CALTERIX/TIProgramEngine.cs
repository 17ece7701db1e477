/*
 * Describes the running program from its entry assembly: display names, version strings, assembly
 * attributes, a build date and a folder of auxiliary items. The constructor seeds both names from
 * the assembly title and takes the date from the entry file's last write time. It then lets
 * Define_Paths choose the auxiliary folder. Reflective members read GetEntryAssembly afresh
 * through the Assembly property rather than caching it.
 */
using System;
using System.IO;
using Com.Elbetec;

namespace CALTERIX {
	public class TIProgramEngine {
		/// <summary>
		/// Any scope other than Public is appended to displayed names by its enum name, and Alpha
		/// also adds a test-build note.
		/// </summary>
		public enum ApplicationScope {
			Alpha,
			Beta,
			Public,
			AutomationTest
		};

		#region Public Fields
		public String Vendor_URL;
		public String Support_URL;
		public String History_URL;
		public String Support_Email = "support@vendor.example";
		public ApplicationScope Application_Scope = ApplicationScope.Public;
		#endregion

		#region Protected Fields
		protected DateTime         _Assembly_Date;
		protected String           _Aux_Items_Dir;
		#endregion

		#region Properties
		public virtual String Aux_Items_Dir {
			get { return _Aux_Items_Dir; }
		}

		public virtual Boolean Running_In_Source_Dir {
			get {
				if (Assembly == null)
					return true;
				// A missing entry assembly counts as running from source; otherwise the decision
				// is a plain substring test on the assembly file path.
				return Assembly.Location.Contains(@"\Workspaces\");
			}
		}

		#region Application Names
		String _Long_Name;
		public String Long_Name {
			get { return _Long_Name; }
			set { _Long_Name = Fix_Name(value); }
		}

		String _Short_Name;
		public String Short_Name {
			get { return _Short_Name; }
			set { _Short_Name = Fix_Name(value); }
		}
		#endregion

		#region Application Versions
		public Version Version {
			get { return Assembly.GetName().Version; }
		}

		public String Short_Version {
			get {
				return TIUtils.Compact_Version(Version);
			}
		}
		#endregion
		#region Application App Name With Versino and Timestamp

		public System.Reflection.Assembly Assembly {
			get {
				return System.Reflection.Assembly.GetEntryAssembly();
			}
		}

		public String App_Name_With_Version_And_Timestamp {
			get {
				String result = Long_Name + " v" + Version.ToString();
				if (Application_Scope != ApplicationScope.Public) {
					result += "." + Application_Scope.ToString();
					if (Application_Scope == ApplicationScope.Alpha)
						result += " (Test Built)";
				}
				String stamp = Assembly_Date.ToString("yyyy-MM-dd");
				result += " [" + stamp + "]";
				return result;
			}
		}

		public String Short_App_Name_With_Version_And_Timestamp {
			get {
				// Same scope suffix as the long form, but with the compact version from TIUtils
				// and no date.
				String result = Short_Name + " v" + Short_Version;
				if (Application_Scope != ApplicationScope.Public) {
					result += "." + Application_Scope.ToString();
					if (Application_Scope == ApplicationScope.Alpha)
						result += " (Test Built)";
				}
				return result;
			}
		}

		public String Verson_And_Timestamp {
			get {
				return TIUtils.Compact_Version_And_Timestamp(Version, Assembly_Date);
			}
		}
		#endregion

		#region Assembly Info
		public String Assembly_Title {
			get {
				// Uses the title attribute when present and non-empty, else the entry file name
				// without extension; any exception, including one from a null assembly, yields the
				// fixed placeholder, so the constructor always gets a name.
				try {
					System.Object[] attributes
						= Assembly.GetCustomAttributes(
								typeof(System.Reflection.AssemblyTitleAttribute), false);
					if (attributes.Length > 0) {
						System.Reflection.AssemblyTitleAttribute titleAttribute
							= (System.Reflection.AssemblyTitleAttribute)attributes[0];
						if (titleAttribute.Title != "")
							return titleAttribute.Title;
					}
					/* If no Title is defined,
					 * default to the file name.
					 */
					return System.IO.Path.GetFileNameWithoutExtension(Assembly.CodeBase);
				} catch {
					return "<Can Not Determine Assembly>";
				}
			}
		}

		public String Assembly_Product {
			get {
				System.Object[] attributes
					= Assembly.GetCustomAttributes(
							typeof(System.Reflection.AssemblyProductAttribute), false);
				if (attributes.Length == 0)
					return "";
				return ((System.Reflection.AssemblyProductAttribute)attributes[0]).Product;
			}
		}

		public String Assembly_Description {
			get {
				System.Object[] attributes
					= Assembly.GetCustomAttributes(
							typeof(System.Reflection.AssemblyDescriptionAttribute), false);
				if (attributes.Length == 0)
					return "";
				return ((System.Reflection.AssemblyDescriptionAttribute)attributes[0]).Description;
			}
		}

		public String Assembly_Copyright {
			get {
				System.Object[] attributes
					= Assembly.GetCustomAttributes(
							typeof(System.Reflection.AssemblyCopyrightAttribute), false);
				if (attributes.Length == 0)
					return "";
				return ((System.Reflection.AssemblyCopyrightAttribute)attributes[0]).Copyright;
			}
		}

		public String Assembly_Company {
			get {
				if (Assembly == null)
					return "";
				System.Object[] attributes = Assembly.GetCustomAttributes(
					typeof(System.Reflection.AssemblyCompanyAttribute), false);
				if ((attributes == null) || (attributes.Length == 0))
					return "";
				return ((System.Reflection.AssemblyCompanyAttribute)attributes[0]).Company;
			}
		}

		public DateTime Assembly_Date {
			get { return _Assembly_Date; }
		}
		#endregion
		#endregion

		public TIProgramEngine() {
			Long_Name = Short_Name
				= Assembly_Title;
			// Without an entry assembly the date stays DateTime.MinValue and Define_Paths is
			// skipped, leaving Aux_Items_Dir null.
			if (Assembly != null) {
				_Assembly_Date = File.GetLastWriteTime(
					Assembly
						.Location);
				Define_Paths();
			}
		}

		protected virtual void Define_Paths() {
			// In source runs the folder is searched for near the build output; otherwise it is the
			// parent of ConsoleApp.Program_Directory.
			if (Running_In_Source_Dir) {
				_Aux_Items_Dir = "";
				if (Assembly == null)
					return;
				// Probes one to five levels above the assembly folder and stops at the first
				// candidate that exists; if none does, the field keeps the last, five-level
				// candidate.
				foreach (String relative_path in
					OldToArray.String("..", 
								   @"..\..",
								   @"..\..\..", 
								   @"..\..\..\..", 
								   @"..\..\..\..\..")
					) {
					_Aux_Items_Dir = Path.GetFullPath(
						Path.GetDirectoryName(Assembly.Location) + @"\" + relative_path + @"\InstallItems\Program Folder Top");
					if (Directory.Exists(_Aux_Items_Dir))
						break;
				}
				return;
			} else
				_Aux_Items_Dir = Path.GetFullPath(
					ConsoleApp.Program_Directory + "/..");
		}

		/// <summary>
		/// Removes, ignoring case, each match of the pattern through the end of its line, so that
		/// text never reaches Long_Name or Short_Name; a null name makes Regex.Replace throw.
		/// </summary>
		String Fix_Name(String name) {
			return System.Text.RegularExpressions.Regex.Replace(name, "Obfuscated with.*",
				"", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
		}
	}
}
