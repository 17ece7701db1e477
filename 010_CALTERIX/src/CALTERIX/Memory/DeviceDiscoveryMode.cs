/*
 * Serializable discovery filter with three values; Any is the default zero value.
 */
using System;

namespace CALTERIX.Memory {
	[Serializable()]
	public enum DeviceDiscoveryMode {
		Any,
		Rom,
		Program
	}
}
