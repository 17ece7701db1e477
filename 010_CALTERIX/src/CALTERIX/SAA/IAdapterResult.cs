using System;
using System.Runtime.InteropServices;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Represents the result of any adapter
	/// </summary>
	[ComVisible(true),Guid("639452d2-3df2-4569-bfe1-1e5b7a56905e")]
	public interface IAdapterResult
	{
		/// <summary>
		/// Success summarizes the status as a single flag.
		/// </summary>
		SAAStatus SAA_Status { get; }
		string SAA_Status_String { get; }
		bool Success { get; }
	}
}
