using System;

namespace CALTERIX {
	/// <summary>
	/// Selects the separator style used for written table lines.
	/// </summary>
	[Serializable()]
	public enum LineOutputFormat {
		Tab,
		CSV,
		HTML,
		/// <summary>
		/// The name task callers use for comma-separated output (they give it a .csv file).
		/// </summary>
		Tabular = CSV
	}
}
