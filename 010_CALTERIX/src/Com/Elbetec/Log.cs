using System;
using System.Reflection;
using System.Windows.Forms;

namespace Com.Elbetec
{
	#region Enumarations
	/// <summary>
	/// Levels ascend with severity starting at 1. NONE has the highest value.
	/// </summary>
	[Serializable()]
	public enum LogLevel
	{
		DEBUG = 1,
		INFO = 2,
		WARN = 3,
		ERROR = 4,
		FATAL = 5,
		NONE = 6
	}
	#endregion

	#region TypeInformation
	/// <summary>
	/// A Flag enumerator to support masking.
	/// </summary>
	[FlagsAttribute()]
	public enum ObjectTypes : int
	{
		/// <summary>
		/// Only find items that will be used per instance.
		/// </summary>
		Instance = 1,
		/// <summary>
		/// Only find items that will be common among all instances of this type.
		/// </summary>
		Static = 2,
		/// <summary>
		/// Find both Instance and Static items.
		/// </summary>
		Both = 3
	}

	/// <summary>
	/// A Flag enumerator to support masking.
	/// </summary>
	[FlagsAttribute()]
	public enum VisibilityTypes : int
	{
		/// <summary>
		/// Only find items that can be access anywhere.
		/// </summary>
		Public = 1,
		/// <summary>
		/// Only find items that can be accessed by this object or sub objects.
		/// </summary>
		Private = 2,
		/// <summary>
		/// Find both Public and Private items.
		/// </summary>
		Both = 3
	}

	/// <summary>
	/// A Flag enumerator to support masking.
	/// </summary>
	[FlagsAttribute()]
	public enum MemberTypes : int
	{
		/// <summary>
		/// Find constructors (methods to contruct objects).
		/// </summary>
		Constructor = 0x1,
		/// <summary>
		/// Find fields (like int a).
		/// </summary>
		Field = 0x2,
		/// <summary>
		/// Find properties (get/set of some sorts).
		/// </summary>
		Property = 0x4,
		/// <summary>
		/// Find Methods (like function(int i)).
		/// </summary>
		Method = 0x8,
		/// <summary>
		/// Find events (don't like using this one).
		/// </summary>
		Event = 0x10,
		/// <summary>
		/// Find any of the above.
		/// </summary>
		All = 0x1F
	}
	#endregion

	#region Attributes
	/// <summary>
	/// A three-way choice of when the directives are kept.
	/// </summary>
	public enum KeepAdsenseDirectives {
		Always,
		ForGoogleBot,
		Never
	}
	#endregion
}
