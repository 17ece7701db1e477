using System;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using Microsoft.Win32;
using Com.Elbetec;
using System.Windows.Forms;

namespace CALTERIX;

/// <summary>
///
/// adds sugar to the standard .NET StringBuilder class
///
/// </summary>
public class TIStringBuilder
{
    // ------------------------------------------------------------------------------------------------------
    // properties
    //
    /// <summary>
    ///
    /// return the length of the contents
    ///
    /// </summary>
    public int Length {
        // Counts characters held in SB; since SB is a public field, appends made straight to it
        // are counted too.
        get { return SB.Length; }
    }

    // ------------------------------------------------------------------------------------------------------
    // fields
    //
    public StringBuilder SB = new StringBuilder();

    // ------------------------------------------------------------------------------------------------------
    // constructors
    //
    public TIStringBuilder () {
    }

    public TIStringBuilder (string str) {
        // A null string appends nothing, so the builder starts out empty.
        Append (str);
    }
    public TIStringBuilder (object obj) {
        // Routes through Append (object), so a null object leaves the builder empty.
        Append (obj);
    }

    public TIStringBuilder (string format, params object [] args) {
        // The format uses the StringUtils.Format placeholder style, not plain string.Format.
        Append (format, args);
    }

    // ------------------------------------------------------------------------------------------------------
    // public interface
    //
    public bool Contains (string str) {
        // Builds the whole string on each call, so repeated checks on a large builder each cost a
        // full copy.
        return ToString ().Contains (str);
    }

    public void Append (string str) {
        SB.Append (str);
    }

    public void Append (object obj) {
        // Null objects are skipped silently rather than appended as an empty line or text.
        if (obj == null) return;
        SB.Append (obj.ToString ());
    }

    public void Append (string format, params object [] args) {
        SB.Append (StringUtils.Format (format, args));
    }

    public void AppendLine (string str) {
        SB.AppendLine (str);
    }

    public void AppendLine (object obj) {
        // A null object still gets a newline, because only the Append call skips it.
        Append (obj);
        Append (Environment.NewLine);
    }

    public void AppendLine (string format, params object [] args) {
        Append (format, args);
        Append (Environment.NewLine);
    }

    public void AppendLine () {
        SB.Append (Environment.NewLine);
    }

    /// <summary>
    ///
    /// return the string content from this StringBuilder,
    /// allowing this class to be polymorphic with string
    ///
    /// </summary>
    public override string ToString () {
        return SB.ToString ();
    }

    /// <summary>
    ///
    /// trim the end of this StringBuilder `num characters` from the end
    ///
    /// </summary>
    public void Trim (int num_characters) {
        // Removes the last num_characters characters. For example, "a,b," with 1 gives "a,b". A
        // count larger than Length, or a negative count, makes Remove throw.
        SB.Remove (SB.Length - num_characters, num_characters);
    }

    /// <summary>
    ///
    /// write the contents of this StringBuilder to the file name specified
    ///
    /// </summary>
    public void Save_To_File (string filename) {
        // Writes the current snapshot only; later appends are not reflected in the file.
        FileUtils.Write_To_File (filename, ToString ());
    }

} // ======================================================================================================
