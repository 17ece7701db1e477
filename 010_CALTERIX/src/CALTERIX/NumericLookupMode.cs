/*
 * Lookup search modes; the first four are grouped as external, the last four as internal.
 */
namespace CALTERIX {
	public enum NumericLookupMode {
		#region External
		ExactOnly,
		Nearest,
		ExactOrOver,
		ExactOrUnder,
		#endregion
		#region Internal
		Next,
		Previous,
		NextOrLast,
		PreviousOrFirst
		#endregion
	}
}
