/*
 * Holds the inputs for Match_And_Adjust_Folder and, after a run, the output folder it actually
 * used.
 */
namespace CALTERIX.ColorMapper;

/// <summary>
///
/// define access to options for the Match_And_Adjust_Folder() method
///
/// </summary>
public class RecursiveMatchOptions
{
    // inputs
    public string Input_Folder;
    public string Search_Pattern = "*.png";
    public bool Search_Recursively = true;
    public string Output_Folder;
    public bool Make_Output_Folder_Unique;
    // outputs
    public string Actual_Output_Folder;
    /// <summary>
    /// True only when Match_And_Adjust_Folder added a timestamp suffix because Output_Folder
    /// already existed.
    /// </summary>
    public bool Output_Folder_Was_Renamed {
        get { return Actual_Output_Folder != null; }
    }

    public RecursiveMatchOptions () {}

    public RecursiveMatchOptions (string input_folder, string output_folder) {
        this.Input_Folder = input_folder;
        this.Output_Folder = output_folder;
    }

} // =================================
