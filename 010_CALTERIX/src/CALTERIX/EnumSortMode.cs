/*
 * Two sort keys, Numeric and Identifier; Numeric is the default zero value.
 */
namespace CALTERIX {
	public enum EnumSortMode {
		Numeric,
		Identifier
	}
}
