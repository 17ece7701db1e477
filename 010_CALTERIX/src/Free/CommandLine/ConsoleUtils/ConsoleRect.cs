/*
 * Sequential-layout structs for console geometry: a rectangle of four short edges, and screen
 * buffer info combining sizes, cursor position, attributes and window. Field order fixes the
 * memory layout used for interop.
 */
using System.Runtime.InteropServices;

namespace Free.CommandLine.ConsoleUtils {
	#region external data structure, ConsoleRect, ConsoleScreenBufferInfo
	[StructLayout(LayoutKind.Sequential)] public struct ConsoleRect {
		public short Left;
		public short Top;
		public short Right;
		public short Bottom;
	}
	#endregion

	[StructLayout(LayoutKind.Sequential)] public struct ConsoleScreenBufferInfo {
		public ConsolePoint Size;
		public ConsolePoint CursorPosition;
		public short Attributes;
		public ConsoleRect Window;
		public ConsolePoint MaximumWindowSize;
	}
}
