/*
 * Loads resources from a chosen assembly, either through a ResourceManager over its compiled
 * resources or as raw manifest streams turned into images or UTF-8 text. Every constructor fixes
 * the assembly, and some also fix a namespace. Embed_Name prefixes relative names with that
 * namespace, or with the assembly's simple name when the namespace is null. The ResourceManager is
 * created on first access and then kept. Lookups made without a culture use the invariant culture
 * rather than the current UI culture.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Text;
using System.Linq;
using System.Resources;
using System.Drawing;

namespace Com.Elbetec
{
    public class EasyResource
    {
        private ResourceManager _Resource_Manager;

        /// <summary>
        /// Created on first use. It reads &lt;namespace&gt;.Resources, as My.Resources does.
        /// </summary>
        public ResourceManager Resource_Manager
        {
            get
            {
                if (_Resource_Manager == null)
                    _Resource_Manager = new ResourceManager(Embed_Name("Resources"), Source_Assembly);
                return _Resource_Manager;
            }
        }

        private Assembly _Source_Assembly;

        public Assembly Source_Assembly
        {
            get
            {
                return _Source_Assembly;
            }
        }

        private string _Source_Namespace;

        public string Source_Namespace
        {
            get
            {
                return _Source_Namespace;
            }
        }

        public class AssemblyFileInfo
        {
            public DateTime Modified, Created, Accessed;
            public string Pathname;
        }

        public FileInfo Source_Assembly_File_Info
        {
            get
            {
                try
                {
                    // Any failure, such as an assembly with no file location, is rethrown as an
                    // ApplicationException naming the assembly and its location.
                    return new FileInfo(Source_Assembly.Location);
                }
                catch (Exception ex)
                {
                    throw new ApplicationException("could not get file info for assembly " + Source_Assembly.FullName + " locatted at " + Source_Assembly.Location);
                }
            }
        }
        // convenient constructor
        private Logger Log;
        /// <summary>
        /// Passes whatever MiscUtils.Caller() returns to the Assembly constructor, so the namespace
        /// stays null.
        /// </summary>
        public EasyResource() : this(MiscUtils.Caller())
        {
        }

        public EasyResource(Assembly Source_Assembly)
        {
            Log = new Logger();
            _Source_Assembly = Source_Assembly;
        }

        public EasyResource(Assembly Source_Assembly, string Source_Namespace)
        {
            Log = new Logger();
            _Source_Assembly = Source_Assembly;
            _Source_Namespace = Source_Namespace;
        }

        /// <summary>
        /// The namespace stays null here, so relative names take the assembly's name as their prefix.
        /// </summary>
        public EasyResource(string Source_Short_Assembly_Name)
        {
            Log = new Logger();
            // The assembly is found by its short name through LoadWithPartialName.
            _Source_Assembly = Assembly.LoadWithPartialName(Source_Short_Assembly_Name);
        }

        public EasyResource(string Source_Short_Assembly_Name, string Source_Namespace) : this(Assembly.LoadWithPartialName(Source_Short_Assembly_Name), Source_Namespace)
        {
        }

        /// <summary>
        /// The type's namespace becomes the prefix for relative names, so a resource stored beside
        /// the class resolves without it.
        /// </summary>
        public EasyResource(Type Source_Class) : this(Assembly.GetAssembly(Source_Class), Source_Class.Namespace)
        {
        }

        public object RM_Object(string Obj_Name, System.Globalization.CultureInfo Culture_Info = null)
        {
            return Resource_Manager.GetObject(Obj_Name, Culture(Culture_Info));
        }

        public string RM_String(string String_Name, System.Globalization.CultureInfo Culture_Info = null)
        {
            return Resource_Manager.GetString(String_Name, Culture(Culture_Info));
        }

        public Image RM_Image(string Image_Name, System.Globalization.CultureInfo Culture_Info = null)
        {
            // The cast throws InvalidCastException when the stored object is not an Image.
            return (Image)RM_Object(Image_Name, Culture_Info);
        }

        /// <summary>
        /// With namespace "App", the relative name "Images/logo.png" becomes "App.Images.logo.png".
        /// A missing resource raises an ApplicationException rather than returning null.
        /// </summary>
        public Stream Embed_Stream(string Name, bool Name_Is_Relative)
        {
            if (Name_Is_Relative)
                Name = Embed_Name(Name);
            Log.Debug("Trying to load resource {} from {}", Name, Source_Assembly.FullName);
            var stream = Source_Assembly.GetManifestResourceStream(Name);
            if (stream == null)
                throw new ApplicationException("resource '" + Name + "' in assembly '" + Source_Assembly.FullName + "' not found");
            return stream;
        }

        public Image Embed_Image(string Name, bool Name_Is_Relative)
        {
            // The stream is not closed here, because Image.FromStream needs it to stay open while
            // the image is in use.
            return Image.FromStream(Embed_Stream(Name, Name_Is_Relative));
        }

        public string Embed_String(string Name, bool Name_Is_Relative)
        {
            // Slurp_Stream reads the stream as UTF-8 and closes it.
            return FileUtils.Slurp_Stream(Embed_Stream(Name, Name_Is_Relative), System.Text.Encoding.UTF8);
        }

        private string Embed_Name(string Base_Name)
        {
            // Project folders map to dots in manifest names, so "/" becomes ".".
            Base_Name = Regex.Replace(Base_Name, "/", ".");
            return (Source_Namespace ?? Source_Assembly.GetName().Name) + "." + Base_Name;
        }

        private System.Globalization.CultureInfo Culture(System.Globalization.CultureInfo Culture_Info)
        {
            if (Culture_Info == null)
                return System.Globalization.CultureInfo.InvariantCulture;
            return Culture_Info;
        }
    }
}
