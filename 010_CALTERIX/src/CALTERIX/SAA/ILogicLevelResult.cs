using System;
using System.Runtime.InteropServices;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Represents the result of a logic level request.
	/// </summary>
	[ComVisible(true),Guid("44fbed9b-5307-4254-b28b-a9e37b89858a")]
	public interface ILogicLevelResult
	{
		/// <summary>
		/// These setters let the result be adjusted after creation.
		/// </summary>
		SAAStatus SAA_Status { get; set; }
		string SAA_Status_String { get; }
		bool Success { get; set; }
		/// <summary>
		/// The sampled line level, meaningful only when Success is true.
		/// </summary>
		LogicLevel Level { get; }
	}
}
