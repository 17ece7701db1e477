using System;
using System.Runtime.InteropServices;

namespace Free.ExpressionEvaluation
{
	/// <summary>
	/// Represents the public interface of the <see cref="ExpressionParser"/> object.
	/// </summary>
	[ComVisible(false)]
	public interface IExpression
	{
		/// <summary>
		/// Gets or sets the expression to evaluate.
		/// </summary>
		string Expression
		{
			// Setting the expression replaces what the next Evaluate call computes.
			get;
			set;
		}

		/// <summary>
		/// Gets the evaluated value for the <see cref="Expression"/>"/>.
		/// </summary>
		/// <returns>An <see cref="System.Object"/> containing the evaluated <see cref="Expression"/>.</returns>
		object Evaluate();
	}

}
