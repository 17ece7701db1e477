/*
 * Contract that finds adapter drivers, either unprompted or from given HID devices.
 */
using System.Collections.Generic;

namespace CALTERIX.SAA
{
	public interface IAdapterDriverFactory
	{
		IList<IAdapterDriver> Discover ();

		IList<IAdapterDriver> Discover (Hid.HidDevice [] devices);
	}
}
