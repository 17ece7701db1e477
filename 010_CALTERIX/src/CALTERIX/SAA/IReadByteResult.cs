using System;
using System.Runtime.InteropServices;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Represents the result of a Read Byte request.
	/// </summary>
	[ComVisible(true),Guid("5F8C4EB9-EABF-4126-AFD3-F169BB255F9E")]
	public interface IReadByteResult
	{
		/// <summary>
		/// The received value is valid only when Success is true.
		/// </summary>
		Byte Byte { get; }
		SAAStatus SAA_Status { get; }
		string SAA_Status_String { get; }
		bool Success { get; }
		string ToString();
	}
}
