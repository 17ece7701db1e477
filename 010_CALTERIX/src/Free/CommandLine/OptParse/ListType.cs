/*
 * Ordered or unordered list style; Ordered is the default zero value.
 */
namespace Free.CommandLine.OptParse {
	public enum ListType {
		Ordered,
		Unordered
	}
}
