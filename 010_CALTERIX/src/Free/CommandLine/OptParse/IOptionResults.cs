namespace Free.CommandLine.OptParse
{
	/// <summary>
	/// Variables of type IOptionContainer allow the containter's contents to be changed, so
	/// it is not to be used as the means for passing them around. IOptionResult was created
	/// to simulate the read-only container type for the user.
	/// </summary>
	public interface IOptionResults : IOptionContainer
	{
		/// <summary>
		/// Used to get or set the OptionResult for an option definition.
		/// </summary>
		OptionResult this[OptionDefinition def] { get; set; }

		/// <summary>
		/// Used to get the option definition from the user's options if a Option Character is passed in.
		/// </summary>
		OptionDefinition GetOptionDefinition(char optionName, bool caseSensitive);

		/// <summary>
		/// Used to get the option definition from the user's options if an Option Name is passed in.
		/// </summary>
		OptionDefinition GetOptionDefinition(string optionName, bool caseSensitive);
	}
}
