/*
 * Two step directions, Up and Down; Up is the default value.
 */
namespace CALTERIX {
	public enum StepDirection {
		Up,
		Down
	}
}
