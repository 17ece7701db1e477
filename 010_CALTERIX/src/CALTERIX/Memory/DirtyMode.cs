/*
 * Serializable dirty-tracking modes; ToWriteSet is first and so the default value.
 */
using System;

namespace CALTERIX.Memory
{
	[Serializable()]
	public enum DirtyMode {
		ToWriteSet,
		ToWriteSetAndDiffers
	}
}
