using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace CALTERIX.USB2GPIO2 {
	/// <summary>
	/// Unpacks the adapter's native DLL into a temp folder and loads it by full path, so later
	/// DllImport calls by file name bind to that module.
	/// </summary>
	public class DriverLoader {
        public static bool Loaded = false;

        #region Imports

        [DllImport("kernel32.dll")]
        static extern IntPtr LoadLibrary(string dllToLoad);

        #endregion

        private DriverLoader() {
        }

        public static bool Load() {
			// The folder name includes the entry assembly's version, so each build gets its own
			// copy of the DLL.
			string moduletempdir = Path.Combine(Path.GetTempPath(), "USB2GPIOv2-" + Assembly.GetEntryAssembly().GetName().Version.ToString());
			if (!Directory.Exists(moduletempdir)) {
				Directory.CreateDirectory(moduletempdir);
			}

			// The DLL must match the process bitness: an 8-byte pointer means a 64-bit process
			// needs the 64-bit build.
			bool is64BitProcess = IntPtr.Size == 8;
			string dllpath = Path.Combine(moduletempdir, "USB2GPIOv2.dll");
			byte[] dllbytes;

			if (is64BitProcess) {
				dllbytes = SAA.Properties.Resources.USB2GPIOv264;
			} else {
				dllbytes = SAA.Properties.Resources.USB2GPIOv232;
			}

			// Rewriting only on mismatch avoids touching a file that may already be loaded; a
			// write failure is swallowed and caught by the check below.
			try {
				if (!FileMatches(dllpath, dllbytes)) {
					File.WriteAllBytes(dllpath, dllbytes);
				}
			} catch { }

			// Loading stops unless the file on disk is byte-for-byte the embedded resource.
			if (!FileMatches(dllpath, dllbytes)) {
				return Loaded;
			}

            //Load DLL
            if (LoadLibrary(dllpath) != IntPtr.Zero)
            {
                Loaded = true;
            }

            return Loaded;
		}

		/// <summary>
		/// A missing or unreadable file, or any size or content difference, counts as a mismatch.
		/// </summary>
		private static bool FileMatches(string path, byte[] expected) {
			try {
				if (!File.Exists(path)) {
					return false;
				}
				byte[] actual = File.ReadAllBytes(path);
				if (actual.Length != expected.Length) {
					return false;
				}
				for (int i = 0; i < actual.Length; i++) {
					if (actual[i] != expected[i]) {
						return false;
					}
				}
				return true;
			} catch {
				return false;
			}
		}
	}
}
