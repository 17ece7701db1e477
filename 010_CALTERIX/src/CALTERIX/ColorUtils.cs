/*
 * Picks a color between two colors by moving only the hue. The start color is loaded into an
 * HLSRGB, and only its Hue is replaced by a value a given fraction of the way toward the end
 * color's hue. The second overload first maps a value in a numeric range onto that fraction.
 */
using System.Drawing;
using Free;

namespace CALTERIX
{
	//==========================================================================
	//	class ColorUtils
	//==========================================================================
	public class ColorUtils
	{
		//======================================================================
		//	Within_Range
		//======================================================================
		static public Color Within_Range(Color start_color, Color end_color, float percent)
		{
			HLSRGB hlsrgb = new HLSRGB(start_color);
			// The hue step is truncated to whole degrees. Start hue 0, end hue 120 and percent 0.5
			// give 60, while percent 0.333 gives 39.96, truncated to 39.
			hlsrgb.Hue = start_color.GetHue()	// pick a value between start_color and end_color
				+ (int)((end_color.GetHue() - start_color.GetHue()) * percent);
			return hlsrgb.Color;
		}

		//======================================================================
		//	Within_Range
		//======================================================================
		static public Color Within_Range(Color start_color, Color end_color, float start_value, float end_value,
			float value)
		{
			// Out-of-range values are clamped so the fraction stays within 0..1. For the range
			// 10..30, value 40 gives 1 and value 20 gives 0.5.
			if (value < start_value)
				value = start_value;
			else
				if (value > end_value) value = end_value;

			return Within_Range(start_color, end_color, (value - start_value) / (end_value - start_value));
		}
	}
}
