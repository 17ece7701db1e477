/*
 * Two Unix short-option styles; CollapseShort is first and so the default value.
 */
namespace Free.CommandLine.OptParse
{
	public enum UnixShortOption
	{
		CollapseShort,
		ShortSeparated
	}
}
