namespace Free.CommandLine.OptParse
{
	/// <summary>
	/// This interface is to be read-only, so a consumer uses it for generic information.
	/// </summary>
	public interface IOptionContainer
	{
		/// <summary>
		/// Returns the defined options for read-only inspection.
		/// </summary>
		OptionDefinition[] GetOptions();
	}
}
