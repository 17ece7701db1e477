/*
 * Recolors bitmap pixels by running each one through an ordered list of match rules paired with
 * adjustments. Callers load a bitmap through the path constructor or the Bitmap property, register
 * rules with Add_Adjustment or Adjust_HSV_By_Delta, then call Match_And_Adjust and Save.
 * Match_And_Adjust_Folder repeats that load, adjust and save cycle for each image file found under
 * a folder, reusing the same rule list and mirroring the relative paths into an output folder.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using Com.Elbetec;

namespace CALTERIX.ColorMapper;

/// <summary>
///
/// Enables color adjustemnts to existing bitmap files, overwriting with new files in the process
///
/// See:
/// http://msdn.microsoft.com/en-us/library/system.drawing.bitmap.aspx
/// http://msdn.microsoft.com/en-us/library/system.drawing.bitmap.gethpbitmap.aspx#Y130
///
/// </summary>
///

public class BitmapColorMapper
{
    private Bitmap _Bitmap;
    public Bitmap Bitmap
    {
        get { return _Bitmap; }
        set { _Bitmap = value; }
    }

    /// <summary>
    /// Rules are kept in insertion order, and Match_And_Adjust tries them in this order, applying
    /// at most one rule per pixel.
    /// </summary>
    private List<MatchAndAdjust> Matches_And_Adjustments = new List<MatchAndAdjust>();

    private static Logger Log = new Logger();

    public BitmapColorMapper()
    {
    }

    /// <summary>
    /// Fails early, with a message naming the path, when the file is missing.
    /// </summary>
    public BitmapColorMapper (string infile) {
        if (! File.Exists (infile)) throw new Exception ("the bitmap infile '" + infile + "' does not exist");
        Bitmap = new Bitmap (infile);
    }

    public void Save (string outfile) {
        Bitmap.Save (outfile);
    }

    public void Add_Adjustment (MatchColor match, AdjustColor adjustment) {
        Matches_And_Adjustments.Add (new MatchAndAdjust (match, adjustment));
    }

    public void Adjust_HSV_By_Delta
        (Single? start_hue,
         Single? end_hue,
         Single? start_saturation,
         Single? end_saturation,
         Single? start_value,
         Single? end_value,
         Single hue_delta,
         Single saturation_delta,
         Single value_delta) {
        // A null start bound leaves that HSV axis unchecked by the matcher, and the adjustment
        // built here carries an alpha delta of zero.
        Add_Adjustment (new matchHSVRange (start_hue, end_hue, start_saturation, end_saturation, start_value, end_value), new AdjustHSV (hue_delta, saturation_delta, value_delta));
    }


    /// <summary>
    ///
    /// execute a Match-And-Adjust cycle, as defined by the matching and adjustment rules defined earlier
    ///
    /// </summary>
    public int Match_And_Adjust () {
        // Counts matched pixels, not rules or files; a pixel counts at most once because of the
        // break below.
        int num_matches = 0;
        // examine the bitmap, one pixel at a time using the two dimensional addresses
        for (int y = 0; y < Bitmap.Height; y++) {
            for (int x = 0; x < Bitmap.Width; x++) {

                // A fresh ColorAllSpaces is built for each pixel, so HSV is derived from that
                // pixel's RGB before any rule sees it.
                var color = new ColorAllSpaces (Bitmap.GetPixel (x, y));

                Log.Debug ("({},{}): RGB={},{},{} HSV={},{},{}, Alpha={}", x, y, color.RGB.Red, color.RGB.Green, color.RGB.Blue, color.HSV.Hue, color.HSV.Saturation, color.HSV.Value, color.Alpha);

                foreach (var ma in Matches_And_Adjustments) {
                    if (! ma.Match.Is_Match (color)) continue;
                    num_matches++;
                    ma.Adjust.Adjust_Color (color);
                    Log.Debug ("match, now: RGB={},{},{} HSV={},{},{}, Alpha={}", color.RGB.Red, color.RGB.Green, color.RGB.Blue, color.HSV.Hue, color.HSV.Saturation, color.HSV.Value, color.Alpha);
                    Bitmap.SetPixel (x, y, color.Color ());
                    // Stopping at the first matching rule means a later rule never sees a pixel an
                    // earlier rule already changed, and unmatched pixels are never written back.
                    break;
                }
            }
        }

        return num_matches;
    }

    /// <summary>
    ///
    /// Match And Adjust all files within a folder; copy those that were adjusted to
    /// an output folder the same way
    ///
    /// </summary>
    public int Match_And_Adjust_Folder (RecursiveMatchOptions options) {

        int num_files = 0;

        if (! Directory.Exists (options.Input_Folder)) throw new Exception ("input_folder '" + options.Input_Folder + "' does not exist");

        var search_option = options.Search_Recursively ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly;
        var files = Directory.GetFiles (options.Input_Folder, options.Search_Pattern, search_option);
        // With no matching files nothing is created, no unique folder name is chosen and zero is
        // returned.
        if (files.Length == 0) return 0;

        string out_folder = options.Output_Folder;

        if (options.Make_Output_Folder_Unique && Directory.Exists (out_folder)) {
            // A timestamp suffix is added only when the requested folder already exists, and
            // Actual_Output_Folder is set only on this path.
            out_folder = options.Actual_Output_Folder = options.Output_Folder + "-" + DateTimeUtils.Timestamp_For_File ();
            if (Directory.Exists (out_folder)) throw new Exception ("even though I tried to create a unique directory, it still already exists?!?");
        }

        Log.Info ("starting Match_And_Adjust_Folder run");

        foreach (string file in files) {
            // start a new output file
            num_files++;
            Log.Info (file);

            // build the output file name by replacing the input folder with the output folder;
            // make sure the output folder exists, as well
            string out_file = out_folder + file.Replace (options.Input_Folder, "");
            // For example, Input_Folder "in" and file "in/a/b.png" with out folder "out" give
            // "out/a/b.png" and out_dir "out/a"; Replace removes every occurrence of the input
            // folder text.
            string out_dir = Directory.GetParent (out_file).ToString ();

            try {
                if (! Directory.Exists (out_dir)) Directory.CreateDirectory (out_dir);
                Bitmap = new Bitmap (file);
                Match_And_Adjust ();
                Save (out_file);
                Bitmap.Dispose ();
            } catch (Exception e) {
                // Any failure stops the whole run, and the wrapped exception names both paths and
                // the one-based file position.
                throw new Exception ("error applying bitmap color adjustments to infile " + file + " with outfile " + out_file + "; processing stopped on file #" + num_files, e);
            }

            Log.Debug ("Saved {}", out_file);
        }

        return files.Length;
    }

    private class MatchAndAdjust
    {
        public MatchColor Match;
        public AdjustColor Adjust;

        public MatchAndAdjust (MatchColor match, AdjustColor adjust) {
            this.Match = match;
            this.Adjust = adjust;
        }
    }
} // =================================
