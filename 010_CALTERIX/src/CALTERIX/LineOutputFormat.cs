using System;

namespace CALTERIX {
	/// <summary>
	/// Selects the separator style used for written table lines.
	/// </summary>
	[Serializable()]
	public enum LineOutputFormat {
		Tab,
		CSV,
		HTML
	}
}
