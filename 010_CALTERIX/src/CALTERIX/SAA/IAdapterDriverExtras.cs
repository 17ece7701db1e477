using System;

namespace CALTERIX.SAA
{
	/// <summary>
	/// This interface is used by SMBUSAdapter to connect the IAdapterDriver to the SMBusAdapter.
	/// The class that implements IAdapterDriverExtras tells the SMBUSAdapter that it is detached or reattached.
	/// 
	/// Don't get confused: this is for IAdapterDriver usage, not SMBusAdapter usage.
	/// </summary>
	public interface IAdapterDriverExtras
	{

		/// <summary>
		/// Reports whether the adapter is currently connected.
		/// </summary>
		bool Is_Attached{get;}
		/// <summary>
		/// The detach and reattach events let the SMBusAdapter follow the physical connection.
		/// </summary>
		event EventHandler AdapterDetached;
		event EventHandler AdapterReattached;

		/// <summary>
		/// Adapter is set by the SMBusAdapter
		/// </summary>
		SMBusAdapter Adapter{set;}
		
		/// <summary>
		/// Enables or disables parallel mode.
		/// </summary>
		SAAStatus Set_Parallel_Mode (bool enabled);
		
		/// <summary>
		/// Set SMBus Pull-Up Resistors.
		/// </summary>
		SAAStatus Set_Pull_Ups (SMBusAdapter.PullupValues pullups);
		
		/// <summary>
		/// Read and Write values from the General Purpose IO Pins (GPIO).
		/// </summary>
		SAAStatus GPIO_Read_Write (byte readMask, byte writeData, ref byte readData);

	}
}
