/*
 * Int-backed choice between shallow and deep cloning; Shallow is zero and the default.
 */
namespace CALTERIX
{
	public enum CloneMode : int {
		Shallow,
		Deep
	}
}
