using System.Runtime.InteropServices;

namespace Free.ExpressionEvaluation
{
	/// <summary>
	/// Represents a method to handle an event that is raised when the expression parser is attempting to resolve a function that is not supported by default.
	/// </summary>
	[ComVisible(false)]
	public delegate void AdditionalFunctionEventHandler(object sender,   AdditionalFunctionEventArgs e);
}
