using Com.Elbetec;

namespace CALTERIX.Misc;

/// <summary>
///
/// Compiler-specific attributes and features
///
/// </summary>
public static class Compiler
{

    public static bool Is_NeverEx_Mode {
        get {
            // Always false, so code that depends on it never takes that path.
            return false;
        }
    }

} // =======================================
