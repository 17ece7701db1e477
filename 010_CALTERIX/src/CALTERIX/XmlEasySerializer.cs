using System;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using System.IO;
using Com.Elbetec;

namespace CALTERIX;

/// <summary>
///
/// a class to make serializing to and from XML as easy as possible
///
/// </summary>
public class XmlEasySerializer <T> : IEasySerializer <T>
{
    /// <summary>
    ///
    /// return or set the default filename
    ///
    /// </summary>
    public string Default_Filename {
        get { return _Default_Filename; }
        set { _Default_Filename = value; }
    }

    /// <summary>
    ///
    /// returns the description if there is one, used in log messages;
    /// the name of the type `T` otherwise
    ///
    /// </summary>
    public string Description {
        // Falls back to the type name only when the description is set to an empty string. The
        // initial value is "application data", and a null description does not trigger the
        // fallback.
        get { return (_Description != "" ? _Description : typeof (T).ToString ()); }
        set { _Description = value; }
    }

    /// <summary>
    ///
    /// key used to encrypt and decrypt the XML file; leave empty for clear text
    ///
    /// </summary>
    public string Encryption_Key = "";

    /// <summary>
    ///
    /// set "true" when the XML serializer has been initialized
    ///
    /// </summary>
    private bool _Initialized;

    private XmlSerializer Serializer;

    // define: global application logger object
    private Logger Log = new Logger ();

    // allow a response to restore file errors by deleting XML files, rather
    // than thowing an exception
    public bool Ignore_Restore_Xml_Error;

    // local variables; do not set these from elsewhere!  Use the properties!
    private string _Default_Filename = "";
    private string _Description = "application data";

    public enum FileFormat {ClearText};

    /// <summary>
    ///
    /// class static constructor
    ///
    /// clears the proxy environment variables for this process
    ///
    /// </summary>
    static XmlEasySerializer () {
        string [] vars = OldToArray.String ("http_proxy", "ftp_proxy", "https_proxy");
        // Runs once per closed generic type, before its first use. It removes these proxy
        // variables for the whole process, not just for this serializer.
        foreach (string var in vars) Environment.SetEnvironmentVariable (var, null);
    }

    /// <summary>
    ///
    /// constructs a serializer with an empty default filename.  If the Save() and Restore()
    /// methods are called without an explicit file name with this constructor, exceptions
    /// will be thrown.
    ///
    /// </summary>
    public XmlEasySerializer () {
    }

    /// <summary>
    ///
    /// constructs a serializer specifying an explict default filename
    ///
    /// </summary>
    public XmlEasySerializer (string default_filename) {
        this.Default_Filename = default_filename;
    }

    /// <summary>
    ///
    /// constructs a serializer specifying an explicit default filename
    /// and an explicit description
    ///
    /// </summary>
    public XmlEasySerializer (string default_filename, string description) {
        this.Default_Filename = default_filename;
        // An empty description keeps the "application data" default.
        if (description != "") this.Description = description;
    }

    // ------------------------------------------------------------------------------------------
    // public interface

    /// <summary>
    ///
    /// restores from default filename, or creates new if the file does not exist
    ///
    /// </summary>
    public T New_Or_Restore () {
        return this.New_Or_Restore (this.Default_Filename);
    }

    /// <summary>
    ///
    /// restores from filename, or creates new if the file does not exist
    ///
    /// </summary>
    public T New_Or_Restore (string filename) {
        Init ();
        // An empty or null filename falls back to Default_Filename. If that is also empty,
        // File.Exists is false and a fresh instance is returned without an error.
        if (filename == null || filename == "") filename = this.Default_Filename;
        // An existing but unreadable file still goes through Restore. That may throw, unless
        // Ignore_Restore_Xml_Error applies.
        if (File.Exists (filename)) return Restore (filename);
        return New ();
    }

    /// <summary>
    ///
    /// returns a newly constructed and restore serializer wrapping type 'T' with
    /// the filename specified
    ///
    /// </summary>
    public static T New_Or_Restore (string filename, string description) {
        // A throwaway instance with no default filename, so an empty filename always yields New
        // ().
        var tmp = new XmlEasySerializer <T> ();
        tmp.Description = description;
        return tmp.New_Or_Restore (filename);
    }

    public void Save (T obj) {
        Save (obj, Default_Filename);
    }

    public void Save (T obj, string filename) {

        // if no `filename` was supplied, then use `this.Default_Filename`
        if (filename == null || filename == "") filename = this.Default_Filename;

        // define a temp file name
        string tmp_filename = filename + ".tmp";

        // Init must run before Serializer is used, because Serializer stays null until then.
        Init ();

        Log.Debug ("Serializing {} to {}", Description, filename);

        // wrap the operation in a try..catch clause
        try {

            // make sure the temp file goes away
            Log.Info ("Deleting {} if it exists", tmp_filename);
            FileUtils.Delete_If_Exists (tmp_filename);

            if (string.IsNullOrEmpty (Encryption_Key)) {

                // Open the file for write access
                Log.Info ("Opening {} for write", tmp_filename);
                // If Serialize throws, the writer is not closed here and the temp file may stay
                // locked until it is finalized.
                var contents = new StreamWriter (tmp_filename);

                // Serialize this DB.DB data structure to the serialization database
                Log.Info ("Serializing");
                Serializer.Serialize (contents, obj);

                // finished, close the file.
                Log.Info ("Closing temp file");
                contents.Close ();

            } else {

                // Open the file for write access
                Log.Info ("Opening {} for encrypted write", tmp_filename);
                var enc_stream = EasySymetricCryptoStream.Encrypter (Encryption_Key, tmp_filename, true);

                // Serialize this DB.DB data structure to the serialization database
                Log.Info ("Serializing");
                Serializer.Serialize (enc_stream.Stream, obj);

                // finished, close the file.
                Log.Info ("Closing temp file");
                enc_stream.Close ();
            }

            // if the filename is a hyphen, write to stdout
            if (filename == "-") {

                // read back the XML data from `tmp_filename` and write it to stdout
                FileUtils.File_To_Text_Writer (tmp_filename, Console.Out, true);

                // delete the temporary file
                File.Delete (tmp_filename);

            } else {
                // normal operation; now we know that serialization was successful, first delete the
                // old file of the same name
                Log.Info ("Deleting {} if it exists", filename);
                // Delete followed by Move is not atomic. A crash between them leaves only the
                // ".tmp" file.
                FileUtils.Delete_If_Exists (filename);

                // and then move our temp file to the real name
                Log.Info ("Moving tmp to real", filename);
                File.Move (tmp_filename, filename);

                Log.Info ("Done", filename);
            }

        } catch (Exception e) {
            // Log.Throw receives every failure, including delete and move errors, tagged with the
            // description and the target filename.
            Log.Throw (e, "unable to save {} to disk file {}", Description, filename);
        }

    }

    public void Save (T obj, Stream stream) {
        Do_Write (obj, stream);
    }

    public void Save (T obj, TextWriter text_writer) {
        Do_Write (obj, text_writer);
    }

    public T Restore () {
        return Restore (Default_Filename);
    }

    public T Restore (string filename) {

        Init ();

        // if no `filename` was supplied, then use `this.Default_Filename`
        if (filename == null || filename == "") filename = this.Default_Filename;

        // A missing file throws here, before the try, so Ignore_Restore_Xml_Error cannot turn it
        // into a new instance.
        if (! File.Exists (filename)) throw new TIException ("file {} does not exist", filename);

        // stopwatch setup
        Stopwatch elapsed_stopwatch = new Stopwatch (true);

        // wrap the operation in a try...catch clause
        try {

            Log.Debug ("De-Serializing {} from {}", Description, filename);

            if (string.IsNullOrEmpty (Encryption_Key)) {
                // Open the file
                FileStream contents = File.OpenRead (filename);
                // De-Serialize the data using the defined serializer
                try {
                    // The finally closes the file even when deserialization fails, so a later Save
                    // can delete or replace it.
                    return (T) Serializer.Deserialize (contents);
                } finally {
                    contents.Close ();
                }
            } else {
                // Open the file
                EasySymetricCryptoStream esc = EasySymetricCryptoStream.Decrypter (Encryption_Key, filename, true);
                try {
                    // De-Serialize the data using the defined serializer
                    return (T) Serializer.Deserialize (esc.Stream);
                } finally {
                    esc.Close ();
                }
            }

        } catch (Exception e) {

            // The recovery is taken only for XML parse errors, and only when
            // Ignore_Restore_Xml_Error is set. Wrong keys and I/O errors are rethrown with their
            // whole exception chain.
            if (File.Exists (filename) && Allow_Restore_Error (e)) {
                Log.Error (e, "an error occured restoring object from XML file {}; error will be ignored and default object created instead", filename);
                return New ();
            } else {
                throw new TIException ("unable to restore {} from disk file {}: {}", Description, filename, MiscUtils.Concat_Exceptions (e));
            }

        } finally {
            Log.Debug ("De-serialization of {} took {}", Description, elapsed_stopwatch.Elapsed);
        }
    }

    /// <summary>
    ///
    /// deserialize an object from a given stream
    ///
    /// </summary>
    public T Restore (Stream stream) {

        Init ();

        // stopwatch setup
        Log.Debug ("De-Serializing {} from stream", Description);
        Stopwatch elapsed_stopwatch = new Stopwatch (true);

        try {
            if (string.IsNullOrEmpty (Encryption_Key)) {
                return (T) Serializer.Deserialize (stream);
            } else {
                // The true argument is passed to the decrypter. Whether it closes the caller's
                // stream depends on EasySymetricCryptoStream.
                EasySymetricCryptoStream esc = EasySymetricCryptoStream.Decrypter (Encryption_Key, stream, true);
                T ret = (T) Serializer.Deserialize (esc.Stream);
                // Close the decryptor, important to flush all the data to the output stream
                esc.Close ();
                return ret;
            }
        } catch (Exception e) {
            // Any decryption or parse failure falls through to here. Only XML document errors can
            // be swallowed.
            if (Allow_Restore_Error (e)) return New ();
            throw new Exception ("error restoring " + Description, e);
        } finally {
            Log.Debug ("De-serialization of {} took {}", Description, elapsed_stopwatch.Elapsed);
        }

    }

    /// <summary>
    ///
    /// deserialize an object from a given text stream
    ///
    /// </summary>
    public T Restore (TextReader text_reader) {

        Init ();

        // stopwatch setup
        Log.Debug ("De-Serializing {} from TextReader", Description);
        Stopwatch elapsed_stopwatch = new Stopwatch (true);

        try {
            return (T) Serializer.Deserialize (text_reader);
        } catch (Exception e) {
            if (Allow_Restore_Error (e)) return New ();
            throw new Exception ("error restoring " + Description, e);
        } finally {
            Log.Debug ("De-serialization of {} took {}", Description, elapsed_stopwatch.Elapsed);
        }

    }

    /// <summary>
    ///
    /// deserialize an object from a given buffer in memory
    ///
    /// </summary>
    public T Restore_Buffer (string buffer) {
        // The reader is disposed after Restore returns or throws.
        using (StringReader reader = new StringReader (buffer)) {
            return Restore (reader);
        }
    }

    public T New () {
        // T needs a public parameterless constructor, otherwise Activator throws at runtime.
        return (T) Activator.CreateInstance (typeof (T));
    }

    // ------------------------------------------------------------------------------------------
    // private helpers

    /// <summary>
    ///
    /// configures the XML `Serializer` to treat the type `typeof (T)` as the root
    /// XML object; does nothing if this has already been done
    ///
    /// </summary>
    private void Init () {

        // skip initializing if it has already been done
        if (_Initialized) return;

        Type root = typeof (T);
        // typeof never yields null, so this guard does not trigger.
        if (root == null) return;

        try {

            Serializer = new XmlSerializer (root);
            // _Initialized is set only after the XmlSerializer is built, so a failed construction
            // is retried on the next call.
            _Initialized = true;

        } catch (Exception ex) {
            Log.Error (ex, "Xml serialization Init() failed");
            throw;
        }
    }

    /// <summary>
    ///
    /// writes (serializes) the `obj` to the `output`, destination type
    ///
    /// XML supports the file stream and text writer output types
    ///
    /// </summary>
    private void Do_Write (T obj, object output) {

        Init ();

        Log.Info ("Serializing {} to {}", Description, output.GetType ());

        try {
            if (output is Stream)
                Serializer.Serialize ((Stream) output, obj);
            else if (output is TextWriter)
                Serializer.Serialize ((TextWriter) output, obj);
            else
                throw (new ApplicationException ("unknown Output type ('" + output.GetType ().ToString () + "'passed to Write"));
        } catch (Exception e) {
            // A wrong output type is also routed through Log.Throw, rather than escaping as a bare
            // ApplicationException.
            Log.Throw (e, "error saving {}", Description);
        }

    }

    private bool Allow_Restore_Error (Exception ex) {
        // Matches on the message text of XmlSerializer's InvalidOperationException, so messages in
        // other locales will not match.
        bool ret = Ignore_Restore_Xml_Error && Regex.IsMatch (ex.Message, "There is an error in XML document", RegexOptions.IgnoreCase);
        if (ret) Log.Warn (ex, "an XML error occured while deserializing {}; discarding previous contents in favor of brand new instance", Description);
        return ret;
    }

} // ==============================================
