using System;
using System.ComponentModel;

namespace Free.CommandLine.OptParse
{
	/// <summary>
	/// This enumeration is used to specify how an option is to behave when assigning values.
	/// </summary>
	public enum OptValType
	{
		/// <summary>
		/// Calling Boolean on any results for this option result in true and no argument is expected
		/// for it.
		/// </summary>
		[Description("Flag")] Flag,
		/// <summary>
		/// Same as Flag, but each instance of the argument increments the value by one, starting at
		/// 0. So Boolean is always true, but Int32 is how many times the option was specified as an
		/// argument to the program. The incremental flags have no default to overwrite them, and
		/// their starting value is 0.
		/// </summary>
		[Description("Incremental flag")] IncrementalFlag,
		/// <summary>
		/// This type of option means that a seperate value string will be expected.
		/// </summary>
		[Description("Value required")] ValueReq,
		/// <summary>
		/// This option type means that a seperate value string will be allowed, but will not error if
		/// it is not supplied.
		/// </summary>
		[Description("Value optional")] ValueOpt,
		/// <summary>
		/// This option type means that this option can be specified multiple times to the program and
		/// it will be treaded just like any other number. But when a value is found it will be a comma
		/// delimited list and can have zero to many arguments in it, which is an option I picked.
		/// </summary>
		[Description("0 to many values accepted")] MultValue
	}
}
