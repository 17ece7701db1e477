using System.Drawing;
using CALTERIX;

namespace Free
{
	/// <summary>
	/// A colour held as hue, luminance and saturation (CALTERIX.ColorHSL) that converts back to RGB.
	/// </summary>
	public class HLSRGB : ColorHSL
	{
		public HLSRGB(Color color) : base(color) { }

		/// <summary>
		/// The RGB colour for the current hue, luminance and saturation.
		/// </summary>
		public Color Color
		{
			get { return ToColor(); }
		}
	}
}
