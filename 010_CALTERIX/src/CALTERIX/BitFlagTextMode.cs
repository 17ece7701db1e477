/*
 * Enumerates the text styles taken by the bit-flag array's Text, ToString and ToHTML methods.
 */
namespace CALTERIX
{
	public enum BitFlagTextMode {
		LabelLong,
		LabelShort,
		Name,
		Binary,
		IndexIfSet
	}
}
