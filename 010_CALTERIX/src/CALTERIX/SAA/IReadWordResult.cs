using System;
using System.Runtime.InteropServices;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Represents the result of a Read Word request.
	/// </summary>
	[ComVisible(true),Guid("0F4AED4F-73B4-4f5a-AF3E-A873052A1E6F")]
	public interface IReadWordResult
	{
		/// <summary>
		/// Word is the 16-bit view of the two bytes in Bytes.
		/// </summary>
		SAAStatus SAA_Status { get; }
		string SAA_Status_String { get; }
		bool Success { get; }
		Byte[] Bytes { get; }
		IWord Word { get; }
		string ToString();
	}
}
