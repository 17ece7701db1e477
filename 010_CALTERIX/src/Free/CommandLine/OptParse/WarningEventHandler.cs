/*
 * Handler signature that receives the raising Parser and its option warning details.
 */
namespace Free.CommandLine.OptParse
{
	public delegate void WarningEventHandler(Parser sender, OptionWarningEventArgs e);
}
