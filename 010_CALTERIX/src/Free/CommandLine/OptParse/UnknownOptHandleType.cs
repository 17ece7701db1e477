/*
 * Ways to handle an unknown option: NoAction, Warning or Error; NoAction is the default.
 */
namespace Free.CommandLine.OptParse
{
	public enum UnknownOptHandleType {
		NoAction,
		Warning,
		Error
	}

}
