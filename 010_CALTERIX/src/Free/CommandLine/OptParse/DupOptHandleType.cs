/*
 * Ways to handle a duplicated option: Allow, Warning or Error; Allow is the default.
 */
namespace Free.CommandLine.OptParse
{
	public enum DupOptHandleType {
		Allow,
		Warning,
		Error
	}
}
