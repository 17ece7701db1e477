/*
 * Four choices of which text lines to indent; None is the default.
 */
namespace CALTERIX {
	public enum TextBlockIndentModes {
		None,
		AllLines,
		OriginalLinesOnly,
		FirstLineOnly
	}
}
