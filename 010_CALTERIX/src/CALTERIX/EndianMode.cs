/*
 * Names big or little byte order, with Unknown for neither.
 */
namespace CALTERIX {
	public enum EndianMode {
		Big,
		Little,
		Unknown
	}
}
