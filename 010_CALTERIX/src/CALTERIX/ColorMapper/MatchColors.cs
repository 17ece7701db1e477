/*
 * Decides whether a pixel's color falls inside configured HSV bounds. BitmapColorMapper pairs each
 * MatchColor subclass with an adjustment and calls Is_Match once per pixel for each rule until one
 * matches.
 */
using System;
using Com.Elbetec;

namespace CALTERIX.ColorMapper;

/// <summary>
///
/// defines a method Is_Match() that subclasses must implement
///
/// </summary>
public abstract class MatchColor
{
    public abstract bool Is_Match (ColorAllSpaces color);
}

/// <summary>
///
/// Simply match against hue
///
/// </summary>
public class MatchHue : MatchColor
{

    public Single Start_Hue;
    public Single End_Hue;

    /// <summary>
    ///
    /// no-arg constructor
    ///
    /// </summary>
    public MatchHue()
    {
    }

    public MatchHue (Single hue) {
        this.Start_Hue = hue;
        this.End_Hue = hue;
    }

    public MatchHue (Single start_hue, Single end_hue) {
        this.Start_Hue = start_hue;
        this.End_Hue = end_hue;
    }

    public override bool Is_Match (ColorAllSpaces color)
    {
        // Both bounds are inclusive; the single-hue constructor gives an exact equality test, and
        // a start greater than the end matches nothing.
        return color.HSV.Hue >= Start_Hue && color.HSV.Hue <= End_Hue;
    }

} // =================================

public class matchHSVRange : MatchColor
{

    public Single? Start_Hue;
    public Single? End_Hue;
    public Single? Start_Saturation;
    public Single? End_Saturation;
    public Single? Start_Value;
    public Single? End_Value;

    private static Logger Log = new Logger ();

    public matchHSVRange() {}

    public matchHSVRange (Single hue)
    {
        Start_Hue = hue;
        End_Hue = hue;
    }

    public matchHSVRange (Single start_hue, Single end_hue) {
        Start_Hue = start_hue;
        End_Hue = end_hue;
    }

    public matchHSVRange (Single? start_hue, Single? end_hue, Single? start_saturation, Single? end_saturation, Single? start_value, Single? end_value) {
        Start_Hue = start_hue;
        End_Hue = end_hue;
        Start_Saturation = start_saturation;
        End_Saturation = end_saturation;
        Start_Value = start_value;
        End_Value = end_value;
    }

    public override bool Is_Match (ColorAllSpaces color)
    {
        // Each axis is tested only when its start bound is set. A null end bound makes the lifted
        // > comparison false, leaving just a lower bound: Start_Hue 30 with End_Hue null accepts
        // hue 200.
        if (Start_Hue != null && (color.HSV.Hue < Start_Hue || color.HSV.Hue > End_Hue)) return false;
        Log.Debug ("start_sat={}, end_sat={}, sat={}", Start_Saturation, End_Saturation, color.HSV.Saturation);
        if (Start_Saturation != null && (color.HSV.Saturation < Start_Saturation || color.HSV.Saturation > End_Saturation)) return false;
        if (Start_Value != null && (color.HSV.Value < Start_Value || color.HSV.Value > End_Value)) return false;
        // Reached when every check passes or none is configured, so a no-arg instance matches
        // every color.
        return true;
    }

} // =================================
