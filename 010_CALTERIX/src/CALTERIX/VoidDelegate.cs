/*
 * Delegate type for any method that takes no arguments and returns nothing.
 */
namespace CALTERIX {
	public delegate void VoidDelegate();
}
