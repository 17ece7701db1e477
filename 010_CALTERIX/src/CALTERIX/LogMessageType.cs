/*
 * Serializable log message categories, including five custom slots; Normal is the default.
 */
using System;

namespace CALTERIX {
	[Serializable()]
	public enum LogMessageType {
		Normal,
		Warning,
		Error,
		Success,
		Activity,
		Detail,
		Custom1,
		Custom2,
		Custom3,
		Custom4,
		Custom5
	}
}
