using System.IO;
using Com.Elbetec;

namespace CALTERIX;

/// <summary>
///
/// a container for the XML serializer that makes it easier to use from subclasses
/// by ommitting the need for the caller to provide generics
///
/// Use it like this:
///
/// public class MySerializer : XmlEasySerializerContainer <MyClass> {
///     // constructors pass through to super()
/// }
///
/// </summary>
public class XmlEasySerializerContainer <T> : IEasySerializerContainer
{
    /// <summary>
    /// Null until one of the New_Or_Restore or Restore calls assigns it.
    /// </summary>
    private T _DB;

    public virtual T DB {
        get { return _DB; }
        set { _DB = value; }
    }

    public string Default_Filename {
        get {return Serializer.Default_Filename;}
        set {Serializer.Default_Filename = value;}
    }

    public string Description {
        get {return Serializer.Description;}
        set {Serializer.Description = value;}
    }

    /// <summary>
    /// Each container owns its own serializer, so Encryption_Key cannot be set through this class.
    /// </summary>
    private XmlEasySerializer<T> Serializer = new XmlEasySerializer<T>();

    // constructors
    public XmlEasySerializerContainer() {}

    // constructors
    public XmlEasySerializerContainer(string default_filename) {
        Default_Filename = default_filename;
    }

    // constructors
    public XmlEasySerializerContainer(string default_filename, string description) {
        Default_Filename = default_filename;
        Description = description;
    }

    public void New_Or_Restore () {
        // A null filename makes the serializer fall back to Default_Filename.
        New_Or_Restore ((string) null);
    }

    public void New_Or_Restore (string filename) {
        DB = Serializer.New_Or_Restore (filename);
    }

    /// <summary>
    ///
    /// Attempts to restore the serializer from its default file, or just creates a new one
    ///
    /// param `ignore_error` automatically re-creates on Xml loading errors
    ///
    /// </summary>
    public void New_Or_Restore (bool ignore_error) {
        // The flag stays set on the serializer for every later restore, not only this call.
        Serializer.Ignore_Restore_Xml_Error = ignore_error;
        // Both branches end up using Default_Filename. Either way, a missing file yields a new DB.
        if (! string.IsNullOrEmpty (Default_Filename) && File.Exists (Default_Filename)) {
            New_Or_Restore (Default_Filename);
        } else {
            New_Or_Restore ();
        }
    }

    public void New_Or_Restore (string filename, bool ignore_error) {
        Serializer.Ignore_Restore_Xml_Error = ignore_error;
        New_Or_Restore (filename);
    }

    /// <summary>
    ///
    /// Save the DB to the name specified by the property `Default_Filename`, or throw an exception
    /// if this property is not set (an empty string)
    ///
    /// </summary>
    public void Save () {
        Save (Default_Filename);
    }

    /// <summary>
    ///
    /// Save the DB to the file specified by `filename`.
    ///
    /// </summary>
    public virtual void Save (string filename) {
        // Saves whatever DB holds. If no restore or assignment happened, that is null.
        Serializer.Save (DB, filename);
    }

    /// <summary>
    ///
    /// Restore the DB from the name specified by the property `Default_Filename`, or throw
    /// an exception if this property is not set
    ///
    /// </summary>
    public void Restore () {
        Restore ((string) null);
    }

    /// <summary>
    ///
    /// Restore the DB from the file specified by `filename`
    ///
    /// </summary>
    public void Restore (string filename) {
        // A missing file throws here, unlike New_Or_Restore.
        DB = Serializer.Restore (filename);
    }

    /// <summary>
    ///
    /// This type always contains just a single DB with a single type.
    /// This method returns an instance of it, restored from the default file
    /// when that exists and newly constructed otherwise.
    ///
    /// </summary>
    public T New () {
        // Returns a separate instance and leaves DB unchanged.
        return Serializer.New_Or_Restore ();
    }

} // ==============
