using System;
using Com.Elbetec;

namespace CALTERIX.ColorMapper;

/// <summary>
///
/// exposes methods that allow classes to adjust pixels
///
/// Also, because they apply to entire pixels, they allow affecting
/// the alpha (opaqueness/transparency) value of the pixel, as well.
///
/// Clearly, for this to work across color spaces (i.e. the source alpha and target alpha
/// may have different spaces), each instance must always have the alpha values for _all_
/// color spaces up to date, as well as the actual color space values.  I.e. if we
/// change the alpha value in RGB, we must also change it in HSV, and vice-versa.
///
/// Also, the alpha is now stored as a byte not a float, as a simplifcation
///
/// </summary>
///



/// <summary>
///
/// defines a method Adjust_Color() that subclasses must implement
///
/// </summary>
public abstract class AdjustColor
{
    /// <summary>
    /// Implementations must leave RGB and HSV consistent, for example by calling Updated_HSV after
    /// editing HSV.
    /// </summary>
    public abstract void Adjust_Color (ColorAllSpaces color);
}

/// <summary>
///
/// Simply increment the given color by the supplied delta values
///
/// </summary>
public class AdjustHSV : AdjustColor
{

    public byte Alpha;
    public Single Hue;
    public Single Saturation;
    public Single Value;

    /// <summary>
    ///
    /// no-arg constructor
    ///
    /// </summary>
    public AdjustHSV ()
    {
    }

    /// <summary>
    ///
    /// 3-arg constructor
    ///
    /// </summary>
    public AdjustHSV (Single hue, Single saturation, Single value)
    {
        this.Hue = hue;
        this.Saturation = saturation;
        this.Value = value;
    }

    public AdjustHSV (Single hue, Single saturation, Single value, byte alpha)
    {
        this.Alpha = alpha;
        this.Hue = hue;
        this.Saturation = saturation;
        this.Value = value;
    }

    public override void Adjust_Color (ColorAllSpaces color)
    {
        // Alpha is a byte, so the sum is never below 0 and only the 255 cap applies. For example,
        // 200 + 100 gives 255.
        if (color.Alpha + Alpha < 0) color.Alpha = 0; else
        if (color.Alpha + Alpha > 255) color.Alpha = 255; else
            color.Alpha += Alpha;

        // Each component is fitted back into its valid range by the Fit_ methods, instead of being
        // assigned raw.
        color.HSV.Fit_Hue (color.HSV.Hue + Hue);
        color.HSV.Fit_Saturation (color.HSV.Saturation + Saturation);
        color.HSV.Fit_Value (color.HSV.Value + Value);

        // Rebuilds RGB from the adjusted HSV, so the pixel written back reflects the change.
        color.Updated_HSV ();
    }

} // =================================

/// <summary>
///
/// Set this color fixed equal to parameters supplied
///
/// </summary>
public class AdjustToFixedHSV : AdjustColor
{

    public byte? Alpha;
    public Single? Hue;
    public Single? Saturation;
    public Single? Value;

    public AdjustToFixedHSV () {}

    public AdjustToFixedHSV (Single? hue, Single? saturation, Single? value) {
        this.Hue = hue;
        this.Saturation = saturation;
        this.Value = value;
    }

    public AdjustToFixedHSV (Single? hue, Single? saturation, Single? value, byte? alpha) {
        this.Alpha = alpha;
        this.Hue = hue;
        this.Saturation = saturation;
        this.Value = value;
    }

    public override void Adjust_Color (ColorAllSpaces color)
    {
        // Null fields keep the pixel's current component, so only the components that are set are
        // forced.
        if (Alpha != null) color.Alpha = Alpha.Value;
        // Values are assigned directly without fitting, so out-of-range inputs go through
        // unchanged.
        if (Hue != null) color.HSV.Hue = (Single) Hue.Value;
        if (Value != null) color.HSV.Value = (Single) Value.Value;
        if (Saturation != null) color.HSV.Saturation = (Single) Saturation.Value;
        color.Updated_HSV ();
    }

} // =================================
