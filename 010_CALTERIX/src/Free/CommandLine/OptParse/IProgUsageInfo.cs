/*
 * Obsolete usage-text contract; the attribute makes the compiler warn callers toward UsageBuilder.
 */
using System;

namespace Free.CommandLine.OptParse
{
	[Obsolete("Use UsageBuilder instead")]
	public interface IProgUsageInfo
	{
		string[] Headers { get; }
		bool IsOptionHeader(string header);
		string GetContents(string header);
	}
}
