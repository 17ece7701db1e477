/*
 * Serializable write modes; ToWriteSetAndDiffers is first and so the default zero value.
 */
using System;

namespace CALTERIX.Memory
{
	[Serializable()]
	public enum WriteMode {
		ToWriteSetAndDiffers,
		ToWriteSet,
		Force
	}
}
