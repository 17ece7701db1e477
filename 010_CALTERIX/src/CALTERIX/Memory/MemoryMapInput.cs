using System;
using System.Text;

namespace CALTERIX.Memory {
    /// <summary>
    /// Abstract-ish class (constructor is private) for storing linker
    /// option fields - either buffers for .map files and C++ files,
    /// or local file names for them.
    /// 
    /// Other applicable methods execute their behaviour depending on <see cref="Mode"/>.
    /// </summary>
    public class MemoryMapInput {
        /// <summary>
        /// Name of this instance creation mode.
        /// </summary>
        public ModeId Mode { get; private set; }

        /// <summary>.map file output buffer.</summary>
        public string Map_Buffer;
        /// <summary>C++ file output buffer.</summary>
        public string Cpp_Buffer;
        /// <summary>.map file path.</summary>
        public string Map_File;
        /// <summary>C++ file paths.</summary>
        public string[] Cpp_Files;

        /// <summary>
        /// Only the factory methods can build an instance, so Mode always matches the set of fields
        /// they fill.
        /// </summary>
        private MemoryMapInput(ModeId mode) => Mode = mode;

        /// <summary>
        /// Factory method. Create linker option fields from buffers.
        /// </summary>
        /// <param name="map">.map file output buffer</param>
        /// <param name="cpp">C++ file output buffer</param>
        /// <returns>new instance of the class - created in <see cref="ModeId.Buffers"/> mode</returns>
        public static MemoryMapInput From_Buffers(string map, string cpp)
            => new MemoryMapInput(ModeId.Buffers) { Map_Buffer = map, Cpp_Buffer = cpp };

        /// <summary>
        /// Factory method. Create linker option fields from file paths.
        /// </summary>
        /// <param name="map_file">.map file path</param>
        /// <param name="cpp_files">C++ file paths</param>
        /// <returns>new instance of the class - created in <see cref="ModeId.Files"/> mode</returns>
        public static MemoryMapInput From_Files(string map_file, params string[] cpp_files)
            => new MemoryMapInput(ModeId.Files) { Map_File = map_file, Cpp_Files = cpp_files };

        /// <summary>
        /// Obtains checksum of the linker option fields contents.
        /// NOTE - can throw exceptions if MD5 file read fails.
        /// </summary>
        /// <returns>
        /// MD5 checksum
        /// </returns>
        public string MD5_Checksum() {
            // Buffers mode hashes the plain concatenation, so moving text between the map and C++
            // buffers can give the same checksum.
            if (Mode == ModeId.Buffers)
                return StringUtils.MD5Sum(Map_Buffer + Cpp_Buffer);

            // allow exceptions to propagate to caller
            StringBuilder s = new StringBuilder();
            // The map digest always comes first, ahead of the C++ file digests.
            s.AppendLine(StringUtils.MD5Sum_From_File(Map_File));
            // With no C++ paths passed, params gives an empty array, and only the map digest is
            // hashed.
            foreach (string fl in Cpp_Files)
                s.AppendLine(StringUtils.MD5Sum_From_File(fl));

            // Files mode hashes the per-file digests, one per line, so the result depends on file
            // order. It does not match the Buffers-mode checksum of the same text.
            return StringUtils.MD5Sum(s);
        }

        /// <summary>Mode names for instance creation.</summary>
        /// <seealso cref="From_Buffers(string, string)"/>
        /// <seealso cref="From_Files(string, string[])"/>
        public enum ModeId {
            /// <summary>
            /// Only Map_Buffer and Cpp_Buffer are set in this mode.
            /// </summary>
            Buffers,
            /// <summary>
            /// Only Map_File and Cpp_Files are set in this mode.
            /// </summary>
            Files
        }
    }
}
