/*
 * Serializable hex text layouts, exposed to COM under a fixed Guid that COM clients bind to.
 */
using System;
using System.Runtime.InteropServices;

namespace CALTERIX {
	[Serializable()]
	[ComVisible(true)]
	[Guid("96221B9D-7B1C-48c1-A323-5F19719F6605")]
	public enum HexFormat {
		CoderUpper,
		CompactUpper,
		DashUpper,
		CoderDashUpper,
		ASCIIDump,
		MultiLine,
		CoderUpperCommaSeparatedList,
		NotUsedInConstructorCall
	}
}
