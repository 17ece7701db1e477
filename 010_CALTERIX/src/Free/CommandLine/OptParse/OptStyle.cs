/*
 * Option syntax styles, Windows or Unix; Windows is the default zero value.
 */
namespace Free.CommandLine.OptParse
{
	public enum OptStyle { Windows, Unix }
}
