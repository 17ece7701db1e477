using Com.Elbetec;

namespace CALTERIX.ColorMapper;

/// <summary>
///
/// provides an object that store the same color simultaneously in RBG and HSV spaces, even
/// though RGB and HSV are mutually indepenndent
///
/// Although the object only stores a single Alpha amount for both RGB and HSV,
/// when it is edited the Alpha remains always in-sync
///
/// </summary>
public class ColorAllSpaces
{
    /// <summary>
    ///
    /// return or set the alpha value; this edits will be applied to both RGB and HSV
    ///
    /// </summary>
    public byte Alpha {
        get { return RGB.Alpha; }
        // Setting alpha through this property writes both spaces, so RGB and HSV stay in sync.
        // Writing RGB.Alpha or HSV.Alpha directly does not.
        set { RGB.Alpha = HSV.Alpha = value; }
    }

    public ColorRGB RGB;
    public ColorHSV HSV;

    /// <summary>
    ///
    /// initialize from a Color object
    ///
    /// </summary>
    public ColorAllSpaces (System.Drawing.Color color)
    {
        RGB = new ColorRGB (color);
        // HSV is derived from RGB, so the two describe the same colour from the start.
        Updated_RGB ();
    }

    /// <summary>
    ///
    /// initialize from an RGB object
    ///
    /// </summary>
    public ColorAllSpaces (ColorRGB rgb)
    {
        RGB = rgb;
        Updated_RGB ();
    }

    /// <summary>
    ///
    /// initialize from an HSV object
    ///
    /// </summary>
    public ColorAllSpaces (ColorHSV hsv)
    {
        HSV = hsv;
        // This is the mirror case, where RGB is derived from HSV.
        Updated_HSV ();
    }

    /// <summary>
    ///
    /// recalculate the HSV from the RGB point, doing nothing
    /// to the RGB space values supplied
    ///
    /// </summary>
    public void Updated_RGB ()
    {
        // Replaces the HSV object. References held to the old HSV no longer track this colour.
        HSV = RGB.ToHSV ();
    }

    /// <summary>
    ///
    /// recalculate the RGB from the HSV point, doing nothing
    /// to the HSV space values supplied
    ///
    /// </summary>
    public void Updated_HSV ()
    {
        // Replaces the RGB object in the same way. Edits made to HSV must be followed by this call
        // before Color () reflects them.
        RGB = HSV.ToColorRGB ();
    }

    /// <summary>
    ///
    /// return a `Color` object from this color object
    ///
    /// </summary>
    public System.Drawing.Color Color ()
    {
        return RGB.ToColor ();
    }

} // ==================================================
