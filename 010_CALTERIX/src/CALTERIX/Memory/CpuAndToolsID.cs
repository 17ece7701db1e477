/*
 * Serializable processor and toolchain identifier; Unknown is the default zero value.
 */
using System;

namespace CALTERIX.Memory
{
	[Serializable()]
	public enum CpuAndToolsID {
		Unknown,
		CodeComposerARM7,
		CodeComposerMSP430
	}
}
