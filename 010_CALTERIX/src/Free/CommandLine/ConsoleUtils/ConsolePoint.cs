using System.Runtime.InteropServices;

namespace Free.CommandLine.ConsoleUtils {
	/// <summary>
	/// A character cell position or size; the field order matches the native console structure.
	/// </summary>
	[StructLayout(LayoutKind.Sequential)] public struct ConsolePoint {
		public short X;
		public short Y;
	}
}
