/*
 * Represents colors as RGB, HSV or HSL objects that convert into one another and to and from
 * System.Drawing.Color. The conversion constructors do the math. ColorHSV(ColorRGB) finds the hue
 * sector from the largest channel, and ColorRGB(ColorHSV) maps the hue sextant back to channel
 * levels. ColorHSL borrows its hue from an HSV conversion, and ColorRGB(ColorHSL) samples a
 * piecewise hue ramp for each channel. Channels are bytes and float results are truncated when
 * stored, so a round trip can lose a step.
 */
using System;
using System.Drawing;
using Free;

namespace CALTERIX
{
    /// <summary>
    /// base class for all System.Drawing.Color alternatives
    /// </summary>
    public abstract class ColorBase
    {
        /// <summary>
        /// Range 0-255, default of 255
        /// </summary>
        public byte Alpha = 255;

        //======================================================================
        //	Force_In_Range
        //======================================================================
        protected void Force_In_Range<T>(ref T value, T min, T max) where T : IComparable
        {
            // Clamps through IComparable by reference, so it serves float and byte alike. Example:
            // clamping 400f to 0..360 leaves 360.
            if (CompareUtils.Is_Less_Than(value, min)) value = min;
            if (CompareUtils.Is_Greater_Than(value, max)) value = max;
        }
    }

    /// <summary>
    /// RGB
    /// </summary>
    public class ColorRGB : ColorBase
    {
        /// <summary>
        /// Range 0-255
        /// </summary>
        public byte Red;

        /// <summary>
        /// Range 0-255
        /// </summary>
        public byte Green;

        /// <summary>
        /// Range 0-255
        /// </summary>
        public byte Blue;

        //======================================================================
        //	Constructors
        //======================================================================
        public ColorRGB() { }
        /// <summary>
        /// Copies alpha as well as the three channels.
        /// </summary>
        public ColorRGB(Color color)
        {
            Alpha = color.A;
            Red = color.R;
            Green = color.G;
            Blue = color.B;
        }
        public ColorRGB(byte red, byte green, byte blue) { Red = red; Green = green; Blue = blue; }
        public ColorRGB(byte alpha, byte red, byte green, byte blue) { Alpha = alpha; Red = red; Green = green; Blue = blue; }
        public ColorRGB(ColorHSL hsl)
        {
            float m1, m2;

            // m1 and m2 are the lowest and highest channel levels. Example: L 0.25 and S 0.5 give
            // m1 0.125 and m2 0.375; L 0.75 and S 0.5 give m2 0.875 and m1 0.625.
            if (hsl.Luminance <= 0.5)
            {
                m1 = hsl.Luminance * (1.0f - hsl.Saturation);
                m2 = 2 * hsl.Luminance - m1;
            }
            else
            {
                m2 = hsl.Luminance + hsl.Saturation - hsl.Luminance * hsl.Saturation;
                m1 = 2 * hsl.Luminance - m2;
            }

            // Red samples the ramp 120 degrees ahead and blue 120 degrees behind, so one function
            // produces all three channels.
            Red = RGB_Quant(m1, m2, hsl.Hue + 120);
            Green = RGB_Quant(m1, m2, hsl.Hue);
            Blue = RGB_Quant(m1, m2, hsl.Hue - 120);
        }

        //======================================================================
        //	RGB_Quant
        //======================================================================
        private byte RGB_Quant(float q1, float q2, float h)
        {
            // The empty-bodied loops wrap h into the range from 0 up to but not including 360, so
            // 480 becomes 120 and -120 becomes 240.
            for (; h < 0; h += 360f) ;
            for (; h >= 360; h -= 360f) ;
            float value;

            // The ramp rises from q1 to q2 over 0-60, stays at q2 up to 180, falls back over
            // 180-240, and stays at q1 after that. Example: h 30, q1 0.125 and q2 0.375 give 0.25.
            if (h < 60f) value = q1 + ((q2 - q1) * h / 60);
            else if (h < 180f) value = q2;
            else if (h < 240f) value = q1 + ((q2 - q1) * (240f - h) / 60f);
            else value = q1;

            // The cast truncates: 0.25 times 255 is 63.75, which is stored as 63.
            return (byte)(value * 255);
        }

        //======================================================================
        //  Constructor
        //======================================================================
        public ColorRGB(ColorHSV hsv)
        {
            // A hue of exactly 360 wraps to 0, which keeps the sextant index in the range 0 to 5.
            float hue = hsv.Hue;
            while (hue < 0) hue += 360f;
            while (hue >= 360f) hue -= 360f;

            hue /= 60f;

            // i is the sextant and f the fraction within it. p, q and t are the channel levels for
            // the bottom, falling and rising edges.
            int i = (int)System.Math.Floor(hue);
            float f = hue - i;
            // Example: hue 90, saturation 0.5 and Value_255 200 give i 1, f 0.5, p 100, q 150 and
            // t 150, and hence red 150, green 200 and blue 100.
            byte p = (byte)(hsv.Value_255 * (1.0f - hsv.Saturation));
            byte q = (byte)(hsv.Value_255 * (1.0f - hsv.Saturation * f));
            byte t = (byte)(hsv.Value_255 * (1.0f - hsv.Saturation * (1.0f - f)));

            Alpha = hsv.Alpha;

            if (i == 0)
            {
                Red = hsv.Value_255;
                Green = t;
                Blue = p;
            }
            else if (i == 1)
            {
                Red = q;
                Green = hsv.Value_255;
                Blue = p;
            }
            else if (i == 2)
            {
                Red = p;
                Green = hsv.Value_255;
                Blue = t;
            }
            else if (i == 3)
            {
                Red = p;
                Green = q;
                Blue = hsv.Value_255;
            }
            else if (i == 4)
            {
                Red = t;
                Green = p;
                Blue = hsv.Value_255;
            }
            else
            {
                // Reached for i equal to 5, the sextant from 300 to 360 degrees.
                Red = hsv.Value_255;
                Green = p;
                Blue = q;
            }
        }

        //======================================================================
        //	ToColor
        //======================================================================
        public System.Drawing.Color ToColor() { return System.Drawing.Color.FromArgb(Alpha, Red, Green, Blue); }

        //======================================================================
        //	ToHSV
        //======================================================================
        public ColorHSV ToHSV()
        {
            return new ColorHSV(this);
        }

        //======================================================================
        //  ImportHSV
        //======================================================================
        public void ImportHSV(ColorHSV hsv)
        {
            // Only the three channels are taken from the conversion; this object's Alpha keeps its
            // own value.
            ColorRGB rgb = hsv.ToColorRGB();

            Red = rgb.Red;
            Green = rgb.Green;
            Blue = rgb.Blue;
        }

        //======================================================================
        //  ToString
        //======================================================================
        public override string ToString() { return StringUtils.Format("R={}, G={}, B={}", Red, Green, Blue); }
    }

    /// <summary>
    /// base for hsv and hsl since both have hue and saturation
    /// </summary>
    public abstract class ColorHueSaturationBase : ColorBase
    {
        /// <summary>
        /// Written only by the Hue and Saturation setters below, after their range checks.
        /// </summary>
        private float hue;
        private float saturation;

        /// <summary>
        /// Range 0-360
        /// </summary>
        virtual public float Hue
        {
            get { return hue; }
            set
            {
                // Both ends are allowed, so 360 is stored as it is; the RGB conversions treat it
                // as 0.
                if (value < 0 || value > 360)
                    throw new ArgumentOutOfRangeException("Hue", "Hue must be between 0.0 and 360.0");
                hue = value;
            }
        }

        /// <summary>
        /// Clamps instead of throwing: -10 is stored as 0 and 400 as 360.
        /// </summary>
        public void Fit_Hue(float hue)
        {
            Force_In_Range(ref hue, 0f, 360f);
            Hue = hue;
        }

        /// <summary>
        /// Range 0-1
        /// </summary>
        virtual public float Saturation
        {
            get { return saturation; }
            set
            {
                if (value < 0 || value > 1.0)
                    throw new ArgumentOutOfRangeException("Saturation", "Saturation must be between 0.0 and 1.0");
                saturation = value;
            }
        }

        /// <summary>
        /// Range 0-100
        /// </summary>
        virtual public float Saturation_Percentage
        {
            get { return Saturation * 100f; }
            set
            {
                if (value < 0 || value > 100.0)
                    throw new ArgumentOutOfRangeException("Saturation_Percentage",
                        "Saturation_Percentage must be between 0.0 and 100.0");
                // Example: 40 percent is stored as 0.4.
                Saturation = value / 100f;
            }
        }

        /// <summary>
        /// Clamps to 0..1 before the checked setter, so 1.5 becomes 1.
        /// </summary>
        public void Fit_Saturation(float saturation)
        {
            Force_In_Range(ref saturation, 0f, 1.0f);
            Saturation = saturation;
        }
    }

    /// <summary>
    /// HSV
    /// </summary>
    public class ColorHSV : ColorHueSaturationBase
    {
        //======================================================================
        //	Attributes
        //======================================================================
        private byte _Value_255 = 0;

        //======================================================================
        //	Value
        //======================================================================
        virtual public float Value
        {
            // Derived from the byte on every read, so Value can only take 256 distinct values.
            get { return Value_255 / 255f; }
            set
            {
                if (value < 0 || value > 1.0)
                    throw new ArgumentOutOfRangeException("Value", "Value must be between 0.0 and 1.0");

                // Truncates: 0.5 becomes 127, which reads back as about 0.498.
                Value_255 = (byte)(value * 255f);
            }
        }

        public void Fit_Value(float value)
        {
            Force_In_Range(ref value, 0f, 1.0f);
            Value = value;
        }

        virtual public byte Value_255
        {
            get { return _Value_255; }
            set
            {
                if (value < 0 || value > 255)
                    throw new ArgumentOutOfRangeException("Value_255", "Value_255 must be between 0.0 and 255.0");

                _Value_255 = value;
            }
        }

        public void Fit_Value_255(byte value)
        {
            Force_In_Range<byte>(ref value, 0, 255);
            Value_255 = value;
        }

        virtual public float Value_Percentage
        {
            get { return Value * 100f; }
            set
            {
                if (value < 0 || value > 100)
                    throw new ArgumentOutOfRangeException("Value_Percentage", "Value_Percentage must be between 0.0 and 100.0");

                // Example: 50 percent gives Value 0.5, and therefore Value_255 127.
                Value = value / 100f;
            }
        }

        public void Fit_Value_Percentage(float value)
        {
            // Clamps to 0..100 before the checked setter, so 120 becomes 100.
            Force_In_Range(ref value, 0f, 100.0f);
            Value_Percentage = value;
        }

        //======================================================================
        //	Constructors
        //======================================================================
        public ColorHSV() { }
        /// <summary>
        /// Goes through the throwing setters, so out-of-range arguments raise
        /// ArgumentOutOfRangeException.
        /// </summary>
        public ColorHSV(float h, float s, float v) { Hue = h; Saturation = s; Value = v; }

        /// <summary>
        /// Chains through ColorRGB, so alpha and the channels all come from the Color.
        /// </summary>
        public ColorHSV(System.Drawing.Color color) : this(new ColorRGB(color)) { }

        public ColorHSV(ColorRGB rgb)
        {
            byte min = CompareUtils.Min(rgb.Red, rgb.Blue, rgb.Green);
            byte max = CompareUtils.Max(rgb.Red, rgb.Blue, rgb.Green);
            Alpha = rgb.Alpha;
            Value_255 = max;
            // delta is a float, so the byte differences below divide as floats and not as
            // integers.
            float delta = max - min;

            // Example: red 255, green 0 and blue 128 give min 0, max 255, delta 255 and saturation
            // 1. A gray has delta 0, so hue and saturation are set to 0 and the sector math, which
            // would divide by zero, is skipped.
            if (delta != 0) Saturation = delta / max;
            else
            {
                Saturation = 0;
                Hue = 0;
                return;
            }
            // The sector is chosen by the channel that holds the maximum, checked red first, then
            // green. Ties go to the earlier channel, so yellow 255, 255, 0 counts as red-max and
            // gets sector 1, which is 60 degrees.
            if (rgb.Red == max)
            {
                try { Hue = (rgb.Green - rgb.Blue) / delta + (rgb.Green < rgb.Blue ? 6 : 0); }
                catch
                {
                    // If assigning the red-sector hue throws, all three values are taken from
                    // System.Drawing.Color instead, and the degree conversion below is skipped.
                    System.Drawing.Color color = System.Drawing.Color.FromArgb(rgb.Red, rgb.Green, rgb.Blue);
                    Hue = color.GetHue();
                    Saturation = color.GetSaturation();
                    Value = color.GetBrightness();
                    return;
                }
            }
            else if (rgb.Green == max) Hue = 2 + (rgb.Blue - rgb.Red) / delta;
            else Hue = 4 + (rgb.Red - rgb.Green) / delta;

            // The sector value from 0 to 6 becomes degrees; a negative red sector was wrapped by 6.
            // Example: red 255, green 0, blue 128 gives -0.502, then 5.498, then 329.9.
            Hue = Hue * 60;
            if (Hue < 0) Hue = Hue + 360;
        }

        //======================================================================
        //	ToString
        //======================================================================
        public override string ToString()
        {
            return StringUtils.Format("H={}, S={}, V={}", Hue, Saturation, Value);
        }

        public ColorRGB ToColorRGB() { return new ColorRGB(this); }

        public System.Drawing.Color ToColor() { return ToColorRGB().ToColor(); }
    }

    /// <summary>
    /// HSL
    /// </summary>
    public class ColorHSL : ColorHueSaturationBase
    {
        /// <summary>
        /// Written only through the checked Luminance setter.
        /// </summary>
        private float luminance;    // 0-1

        /// <summary>
        /// Range 0-1
        /// </summary>
        virtual public float Luminance
        {
            get { return luminance; }
            set
            {
                if (value < 0 || value > 1.0)
                    throw new ArgumentOutOfRangeException("Luminance", "Luminance must be between 0.0 and 1.0");
                luminance = value;
            }
        }

        public void Fit_Luminance(float luminance)
        {
            Force_In_Range(ref luminance, 0f, 1.0f);
            Luminance = luminance;
        }

        /// <summary>
        /// Range 0-100
        /// </summary>
        virtual public float Luminance_Percentage
        {
            get { return Luminance * 100f; }
            set
            {
                if (value < 0 || value > 100.0)
                    throw new ArgumentOutOfRangeException("Luminance_Percentage",
                        "Luminance_Percentage must be between 0.0 and 100.0");
                Luminance = value / 100f;
            }
        }

        /// <summary>
        /// All three values pass through throwing setters.
        /// </summary>
        public ColorHSL(float h, float s, float l)
        {
            Hue = h;
            Saturation = s;
            Luminance = l;
        }

        public ColorHSL(ColorRGB rgb)
        {
        }

        public ColorHSL(System.Drawing.Color color)
        {
            // The HSV conversion is used only for its hue; luminance and saturation are computed
            // from the channels below.
            ColorHSV hsv = new ColorHSV(color);

            float min = CompareUtils.Min(color.R, color.G, color.B) / 255f;
            float max = CompareUtils.Max(color.R, color.G, color.B) / 255f;
            float delta = max - min;

            // Example: color 200, 100, 100 gives max 0.784, min 0.392 and luminance 0.588. That is
            // above 0.5, so saturation is 0.392 / 0.824, about 0.476.
            Luminance = (max + min) / 2;

            // Grays are caught before the saturation formulas, whose denominators would be zero
            // for black or white.
            if (delta == 0)
            {
                Hue = 0;
                Saturation = 0;
            }
            else
            {
                Hue = hsv.Hue;
                if (Luminance <= 0.5) Saturation = delta / (max + min);
                else Saturation = delta / (2.0f - max - min);
            }
        }

        public ColorRGB ToColorRGB() { return new ColorRGB(this); }

        public System.Drawing.Color ToColor() { return ToColorRGB().ToColor(); }

        //======================================================================
        //	ToString
        //======================================================================
        public override string ToString()
        {
            return StringUtils.Format("H={}, S={}, L={}", Hue, Saturation, Luminance);
        }
    }

    /// <summary>
    /// For converting between HSL, HSV and RGB
    /// </summary>
    public static class ColorMultiSpace
    {
        /// <summary>
        /// RGB to HSV
        /// </summary>
        public static ColorHSV RGB2HSV(ColorRGB rgb)
        {
            // Each method only forwards to the matching constructor.
            return new ColorHSV(rgb);
        }

        /// <summary>
        /// RGB to HSV
        /// </summary>
        public static ColorHSV RGB2HSV(System.Drawing.Color rgb)
        {
            return new ColorHSV(rgb);
        }

        /// <summary>
        /// HSV to RGB
        /// </summary>
        public static ColorRGB HSV2RGB(ColorHSV hsv)
        {
            return new ColorRGB(hsv);
        }
    }
}
