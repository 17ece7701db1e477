/*
 * Helpers for file names, small file operations, MD5 hashes, and copying between streams, readers,
 * writers and files. The copy routines Stream_To_Stream and Text_Reader_To_Text_Writer close both
 * ends unless told to leave them open. The file and temp-file helpers build on them, so callers of
 * those helpers hand over ownership of the streams they pass. Slurp_Stream decodes a whole stream
 * into a string and also closes it.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Text;
using System.Security.Cryptography;
using Microsoft.VisualBasic;

namespace Com.Elbetec
{
    class FileUtils
    {
        /// <summary>
        /// Removes only the last extension, so "a.tar.gz" gives "a.tar"; a name with no dot is
        /// returned unchanged.
        /// </summary>
        public static string Basename(string fileName)
        {
            Match m = Regex.Match(fileName, @"\.[^\.]*$");
            if (m.Success)
                return m.Result("$`"); // match before matched part ( http://msdn.microsoft.com/en-us/library/xe7etwx7.aspx )
            else
                return fileName;
        }

        /// <summary>
        /// For example, "C:\data\x.txt" gives "x.txt in C:\data".
        /// </summary>
        public static string File_In_Directory(string path_name)
        {
            string Filename = Path.GetFileName(path_name);
            if (Filename == path_name)
                return path_name; // file doesn't have directory
            else
                return Filename + " in " + Path.GetDirectoryName(path_name);
        }

        /// <summary>
        /// Lower-cases the last extension, so "Report.PDF" gives "pdf"; a name ending in a dot, or
        /// with no dot, gives "".
        /// </summary>
        public static string Extension(string fileName)
        {
            Match m = Regex.Match(fileName, @"\.([^\.]+)$");
            if (m.Success)
                return m.Result("$1").ToLower();
            else
                return "";
        }

        public static string Slurp_Text_File(string filename)
        {
            // StreamReader picks the encoding from a byte-order mark and falls back to UTF-8.
            using (var reader = new StreamReader(filename))
            {
                var text = reader.ReadToEnd();
                reader.Close();
                return text;
            }
        }

        /// <summary>
        /// A file that does not exist is not an error. With Error_OK true, any failure to delete is
        /// swallowed; otherwise it is rethrown unchanged.
        /// </summary>
        public static void Delete_If_Exists(string filename, bool Error_OK)
        {
            if (File.Exists(filename))
            {
                try
                {
                    File.Delete(filename);
                }
                catch (Exception ex)
                {
                    if (!Error_OK)
                        throw;
                }
            }
        }

        public static void Create_Dir_If_Does_Not_Exist(string dirname)
        {
            // CreateDirectory also creates any missing parent folders.
            if (!Directory.Exists(dirname))
                Directory.CreateDirectory(dirname);
        }

        public static void Delete_If_Exists(string filename)
        {
            Delete_If_Exists(filename, false);
        }

        public static string MD5Sum(string Filename)
        {
            // Opened for reading only, so the file need not be writable.
            var stream = File.Open(Filename, FileMode.Open, FileAccess.Read, FileShare.Read);
            var MD5Result = MD5Sum(stream);
            stream.Close();
            return MD5Result;
        }

        public static string MD5Sum(Stream stream)
        {
            // Hashes from the stream's current position to its end and returns the digest as hex
            // through StringUtils.To_Hex_String; the stream is left open.
            return StringUtils.To_Hex_String(new MD5CryptoServiceProvider().ComputeHash(stream));
        }

        /// <summary>
        /// Returns the number of bytes copied, which is 0 for an empty input. Both streams are
        /// closed by default, so pass true for any stream the caller still needs.
        /// </summary>
        public static int Stream_To_Stream(Stream In_Stream, Stream Out_Stream, bool Leave_In_Open = false, bool Leave_Out_Open = false)
        {
            int Bytes_Written = 0;
            int Buffer_Length = 2048;
            byte[] Temp = new byte[2049];
            while (true)
            {
                Buffer_Length = In_Stream.Read(Temp, 0, Buffer_Length);
                if (Buffer_Length <= 0)
                    break;
                Bytes_Written += Buffer_Length;
                Out_Stream.Write(Temp, 0, Buffer_Length);
            }
            if (!Leave_In_Open)
                In_Stream.Close();
            if (!Leave_Out_Open)
                Out_Stream.Close();
            return Bytes_Written;
        }

        public static string Stream_To_Tmpfile(Stream Stream)
        {
            // GetTempFileName creates an empty file, which is overwritten here and left for the
            // caller to delete.
            var Tmp = Path.GetTempFileName();
            Stream_To_File(Stream, Tmp);
            return Tmp;
        }

        /// <summary>
        /// Copies line by line, so line endings become the writer's NewLine. Returns the number of
        /// characters written.
        /// </summary>
        public static int Text_Reader_To_Text_Writer(TextReader In_Text_Reader, TextWriter Out_Text_Writer, bool Leave_In_Open = false, bool Leave_Out_Open = false)
        {
            // Counts each line plus the writer's newline: lines "ab" and "c" with a "\r\n" newline
            // give 4 + 3 = 7.
            int Total_Length = 0;
            while (true)
            {
                var Str = In_Text_Reader.ReadLine();
                if (Str == null)
                    break;
                Out_Text_Writer.WriteLine(Str);
                Total_Length += Str.Length + Out_Text_Writer.NewLine.Length;
            }
            if (!Leave_In_Open)
                In_Text_Reader.Close();
            if (!Leave_Out_Open)
                Out_Text_Writer.Close();
            return Total_Length;
        }

        public static string Write_To_Tmpfile(string Text)
        {
            var Tmp = Path.GetTempFileName();
            Write_To_File(Tmp, Text);
            return Tmp;
        }

        public static int Stream_To_File(Stream In_Stream, string Out_File, bool Leave_In_Open = false)
        {
            // The output file is always closed after copying, since Leave_Out_Open stays false.
            var Out_Stream = File.Create(Out_File);
            return Stream_To_Stream(In_Stream, Out_Stream, Leave_In_Open);
        }

        public static int File_To_Stream(string In_File, Stream Out_Stream, bool Leave_Out_Open = false)
        {
            return Stream_To_Stream(File.OpenRead(In_File), Out_Stream, false, Leave_Out_Open);
        }

        public static int File_To_Text_Writer(string In_File, TextWriter Out_Stream, bool Leave_Out_Open = false)
        {
            // File.OpenText reads the input as UTF-8, and the input is always closed.
            return Text_Reader_To_Text_Writer(File.OpenText(In_File), Out_Stream, false, Leave_Out_Open);
        }

        public static string Slurp_Stream(Stream In_Stream, System.Text.Encoding Encoding = null)
        {
            // Without an encoding, bytes are read as ASCII.
            if (Encoding == null)
                Encoding = System.Text.Encoding.ASCII;
            var Sb = new StringBuilder();
            int Buffer_Length = 2048;
            byte[] Temp = new byte[2049];
            // The Decoder holds a multi-byte character that is split across two reads until its
            // remaining bytes arrive. Chars is sized by GetMaxCharCount, so one decoded chunk
            // always fits.
            var Decoder = Encoding.GetDecoder();
            char[] Chars = new char[Encoding.GetMaxCharCount(Temp.Length)];
            while (true)
            {
                Buffer_Length = In_Stream.Read(Temp, 0, Buffer_Length);
                if (Buffer_Length <= 0)
                    break;
                Sb.Append(Chars, 0, Decoder.GetChars(Temp, 0, Buffer_Length, Chars, 0));
            }
            // The final call with flush set emits any bytes the decoder still holds.
            Sb.Append(Chars, 0, Decoder.GetChars(Temp, 0, 0, Chars, 0, true));
            In_Stream.Close();
            return Sb.ToString();
        }

        public static void Write_To_File(string Filename, string Text)
        {
            // Overwrites any existing file and writes UTF-8.
            StreamWriter Writer = File.CreateText(Filename);
            Writer.Write(Text);
            Writer.Close();
        }

        public static void Make_File_Writable(string Filename)
        {
            // Setting Normal clears ReadOnly along with every other attribute.
            File.SetAttributes(Filename, FileAttributes.Normal);
        }

        public static StreamWriter Create_Text(string filename)
        {
            return Create_Text(filename, false);
        }

        public static StreamWriter Create_Text(string filename, bool append)
        {
            // With append false the file is replaced; with append true the text is added at its
            // end.
            return new StreamWriter(filename, append, Encoding.UTF8);
        }
    }
}
