using System;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Driver for an SMBus adapter, for use by SMBusAdapter.
	/// </summary>
	public interface IAdapterDriver : IDisposable
	{
		/// <summary>
		/// Gets the firwmare version
		/// </summary>
		SAAStatus Get_Version(out System.Version version);

		/// <summary>
		/// Gets the short name (short enough to use in a file name) of the subclass
		/// </summary>
		string Short_Name { get; }

		/// <summary>
		/// Gets the long name (good for showing to people) of the subclass
		/// </summary>
		string Long_Name { get; }

		/// <summary>
		/// Indicates if the specified SAAFeature is supported
		/// </summary>
		bool Is_Feature_Supported (SAAFeature feature);

	}

}
