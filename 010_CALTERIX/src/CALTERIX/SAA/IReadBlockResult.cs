using System;
using System.Runtime.InteropServices;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Represents the result of a Read Block request.
	/// </summary>
	[ComVisible(true),Guid("61DDDEF2-024E-4ec8-A6FA-1F4E3124266C")]
	public interface IReadBlockResult
	{
		/// <summary>
		/// Bytes holds the raw data, and Block wraps the same read.
		/// </summary>
		SAAStatus SAA_Status { get; }
		string SAA_Status_String { get; }
		bool Success { get; }
		/// <summary>
		/// Holds the data only when Success is true.
		/// </summary>
		Byte[] Bytes { get; }
		IBlock Block { get; }
		string ToString();
	}
}
