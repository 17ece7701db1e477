using System;
using System.Runtime.InteropServices;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Represents the result of a Receive Byte request.
	/// </summary>
	[ComVisible(true),Guid("DB336394-8F09-11E1-84BA-E328BBE59B18")]
	public interface IReceiveByteResult
	{
		/// <summary>
		/// The value comes from a receive-byte transaction, which sends no command code.
		/// </summary>
		byte Byte { get; }
		SAAStatus SAA_Status { get; }
		string SAA_Status_String { get; }
		bool Success { get; }
		string ToString();
	}
}
