using System;
using System.Runtime.InteropServices;

namespace Free.ExpressionEvaluation
{
	/// <summary>
	/// Passed to <see cref="AdditionalFunctionEventHandler"/> when the expression parser meets a function it does not support.
	/// </summary>
	[ComVisible(false)]
	public class AdditionalFunctionEventArgs : EventArgs
	{
	}
}
