/*
 * Static file helpers for name parsing with regular expressions, reading whole files and streams,
 * copying between streams, readers and files, temporary files, hashing and attribute changes. The
 * copy helpers funnel into Stream_To_Stream and Text_Reader_To_Text_Writer, whose leave_in_open
 * and leave_out_open flags decide which side is closed. The file-based wrappers pass false for the
 * streams they open themselves, so those streams are always closed. The temp-file helpers return
 * paths and leave deletion to the caller.
 */
using System;
using System.Text.RegularExpressions;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CALTERIX
{
    public class FileUtils
    {
        //====================================================================
        //	Basename
        //====================================================================
        static public string Basename(string filename)
        {
            // $` is the text before the match, so the last dot and everything after it are
            // dropped: 'a.tar.gz' gives 'a.tar' and 'name' stays 'name'. The match can span a
            // slash, so 'dir.v2/file' gives 'dir'.
            Match m = Regex.Match(filename, @"\.[^\.]*$");
            if (m.Success)
                return m.Result("$`");
            return filename;
        }

        //====================================================================
        //  File_In_Directory
        //====================================================================
        static public string File_In_Directory(string pathname)
        {
            string fn = System.IO.Path.GetFileName(pathname);
            // GetFileName returns the input unchanged when it has no directory part, so a bare
            // name comes back as it is. C:\tmp\a.txt gives 'a.txt in C:\tmp'.
            if (fn == pathname) return pathname;
            return fn + " in " + System.IO.Path.GetDirectoryName(pathname);
        }

        //====================================================================
        //	Extension
        //====================================================================
        static public string Extension(string filename)
        {
            // At least one character must follow the last dot, and the result is lower-cased.
            // 'Photo.JPG' gives 'jpg', while 'file.' and 'file' both give the empty string.
            Match m = Regex.Match(filename, @"\.([^\.]+)$");
            if (m.Success)
                return m.Result("$1").ToLower();
            return "";
        }

        //====================================================================
        //	Slurp_Text_File
        //====================================================================
        static public string Slurp_Text_File(string filename)
        {
            // StreamReader honors a byte order mark and otherwise reads as UTF-8.
            using (StreamReader r = new StreamReader(filename))
            {
                string text = r.ReadToEnd();
                r.Close();
                return text;
            }
        }

        //====================================================================
        //	SlurpTextResult
        //====================================================================
        public class SlurpTextResult
        {
            public string Text;
            public Encoding Encoding;
        }

        //====================================================================
        //	Slurp_Text_File2
        //====================================================================
        static public SlurpTextResult Slurp_Text_File2(string filename)
        {
            using (StreamReader r = new StreamReader(filename))
            {
                SlurpTextResult result = new SlurpTextResult();
                result.Text = r.ReadToEnd();
                // Read after ReadToEnd, once the reader has checked for a byte order mark, so it
                // reports the detected encoding.
                result.Encoding = r.CurrentEncoding;
                r.Close();
                return result;
            }
        }

        //====================================================================
        //	Delete_If_Exists
        //====================================================================
        static public void Delete_If_Exists(string filename, bool error_ok)
        {
            // A missing file is not an error. With error_ok true, a failed delete is ignored as
            // well.
            if (File.Exists(filename))
            {
                try { File.Delete(filename); }
                catch (System.Exception e)
                {
                    if (!error_ok) throw e;
                }
            }
        }

        //====================================================================
        //	Create_Dir_If_Does_Not_Exist
        //====================================================================
        static public void Create_Dir_If_Does_Not_Exist(string dirname)
        {
            // CreateDirectory also creates any missing parent folders.
            if (!System.IO.Directory.Exists(dirname))
                System.IO.Directory.CreateDirectory(dirname);
        }

        //====================================================================
        //	Delete_If_Exists
        //====================================================================
        static public void Delete_If_Exists(string filename) { Delete_If_Exists(filename, false); }

        //====================================================================
        //	MD5Sum
        //====================================================================
        static public string MD5Sum(string filename)
        {
            return StringUtils.MD5Sum_From_File(filename);
        }

        //====================================================================
        //  MD5Sum
        //====================================================================
        static public String MD5Sum(Stream stream)
        {
            // Hashes from the stream's current position to its end and leaves the stream open. The
            // digest is formatted by BitUtils.Format_Hex in its CompactUpper form.
            MD5CryptoServiceProvider x = new MD5CryptoServiceProvider();
            return BitUtils.Format_Hex(HexFormat.CompactUpper, x.ComputeHash(stream));
        }

        //====================================================================
        //	Stream_To_Stream
        //====================================================================
        static public int Stream_To_Stream(Stream in_stream, Stream out_stream, bool leave_in_open)
            { return Stream_To_Stream(in_stream, out_stream, leave_in_open, false); }

        static public int Stream_To_Stream(Stream in_stream, Stream out_stream)
            { return Stream_To_Stream(in_stream, out_stream, false, false); }

        //====================================================================
        //	Stream_To_Stream
        //====================================================================
        static public int Stream_To_Stream(Stream in_stream, Stream out_stream,
            bool leave_in_open, bool leave_out_open)
        {
            // Counts the bytes written; this count is the return value.
            int total = 0;

            try
            {
                int size = 2048;
                Byte[] buffer = new Byte[size];

                while (true)
                {
                    // Read returns 0 at the end of the stream, which ends the loop.
                    size = in_stream.Read(buffer, 0, size);
                    if (size <= 0)
                        break;
                    total += size;
                    out_stream.Write(buffer, 0, size);
                }

                // Streams the caller asked to keep are left open. The finally block repeats the
                // release for the failure path, where an exception skipped these lines.
                if (!leave_in_open) in_stream.Close();
                if (!leave_out_open) out_stream.Close();
            }

            finally
            {
                if (!leave_in_open)
                    if (in_stream != null)
                        in_stream.Dispose();

                if (!leave_out_open)
                    if (out_stream != null)
                        out_stream.Dispose();
            }

            return total;
        }

        //====================================================================
        //  Stream_To_Tmpfile
        //====================================================================
        static public string Stream_To_Tmpfile(Stream stream)
        {
            string tmpfile = null;

            // GetTempFileName creates an empty file. Stream_To_File then overwrites it and closes
            // both streams, and the caller must delete the returned path.
            tmpfile = Path.GetTempFileName();
            Stream_To_File(stream, tmpfile);
            return tmpfile;
        }

        //====================================================================
        //  Text_Reader_To_Text_Writer
        //====================================================================
        static public void Text_Reader_To_Text_Writer(TextReader in_text_reader, TextWriter out_text_writer,
            bool leave_in_open) { Text_Reader_To_Text_Writer(in_text_reader, out_text_writer, leave_in_open, false); }

        static public void Text_Reader_To_Text_Writer(TextReader in_text_reader, TextWriter out_text_writer)
            { Text_Reader_To_Text_Writer(in_text_reader, out_text_writer, false, false); }

        //====================================================================
        //  Text_Reader_To_Text_Writer
        //====================================================================
        static public void Text_Reader_To_Text_Writer(TextReader in_text_reader, TextWriter out_text_writer,
            bool leave_in_open, bool leave_out_open)
        {
            try
            {
                while (true)
                {
                    // ReadLine strips line endings and WriteLine appends the writer's NewLine. So
                    // 'a\r\nb' comes out as 'a', NewLine, 'b', NewLine: a trailing newline is
                    // added even when the input had none.
                    string line = in_text_reader.ReadLine();
                    if (line == null) break;
                    out_text_writer.WriteLine(line);
                }

                if (!leave_in_open) in_text_reader.Close();
                if (!leave_out_open) out_text_writer.Close();
            }

            finally
            {
                // Runs even on failure, so both ends are released unless the caller asked to keep
                // them open.
                if (!leave_in_open) in_text_reader.Dispose();
                if (!leave_out_open) out_text_writer.Dispose();
            }
        }

        //====================================================================
        //  Write_To_Tmpfile
        //====================================================================
        static public string Write_To_Tmpfile(string text)
        {
            // The returned temp file is left for the caller to delete.
            string tmpfile = System.IO.Path.GetTempFileName();
            Write_To_File(tmpfile, text);
            return tmpfile;
        }

        //====================================================================
        //  Stream_To_File
        //====================================================================
        static public int Stream_To_File(Stream in_stream, string out_file)
            { return Stream_To_File(in_stream, out_file, false); }

        static public int Stream_To_File(Stream in_stream, string out_file, bool leave_in_open)
        {
            // File.Create truncates an existing file. The FileStream is always closed by the copy,
            // since leave_out_open is false.
            FileStream fout = File.Create(out_file);
            return Stream_To_Stream(in_stream, fout, leave_in_open, false);
        }

        //====================================================================
        //  File_To_Stream
        //====================================================================
        static public void File_To_Stream(string in_file, Stream out_stream)
            { File_To_Stream(in_file, out_stream, false); }

        static public void File_To_Stream(string in_file, Stream out_stream, bool leave_out_open)
        {
            // The opened input file is always closed after the copy; only out_stream is left to
            // the caller's flag.
            Stream_To_Stream(File.OpenRead(in_file), out_stream, false, leave_out_open);
        }

        //====================================================================
        //  File_To_Text_Writer
        //====================================================================
        static public void File_To_Text_Writer(string in_file, TextWriter out_stream)
            { File_To_Text_Writer(in_file, out_stream, false); }

        static public void File_To_Text_Writer(string in_file, TextWriter out_stream, bool leave_out_open)
        {
            // File.OpenText reads as UTF-8, and that reader is always closed after copying.
            Text_Reader_To_Text_Writer(File.OpenText(in_file), out_stream, false, leave_out_open);
        }

        //====================================================================
        //  Slurp_Stream
        //====================================================================
        static public string Slurp_Stream(Stream in_stream, bool leave_stream_open)
            { return Slurp_Stream(in_stream, null, leave_stream_open); }

        static public string Slurp_Stream(Stream in_stream, Encoding encoding, bool leave_stream_open)
        {
            try
            {
                // With no encoding given, ASCII is used, which turns bytes above 127 into '?'.
                if (encoding == null) encoding = Encoding.ASCII;

                StringBuilder out_buffer = new StringBuilder();
                int size = 2048;
                // One decoder is used for every chunk, so a multi-byte character split across two
                // reads is carried over and decoded whole.
                Byte[] in_buffer = new Byte[2049];
                Decoder decoder = encoding.GetDecoder();
                // The char buffer is sized for the most characters the 2049-byte array could
                // decode to, while each read fills at most 2048 bytes of it.
                char[] char_buffer = new char[encoding.GetMaxCharCount(in_buffer.Length)];

                while (true)
                {
                    size = in_stream.Read(in_buffer, 0, size);
                    if (size <= 0)
                        break;
                    int count = decoder.GetChars(in_buffer, 0, size, char_buffer, 0);
                    out_buffer.Append(char_buffer, 0, count);
                }
                // A final call with flush set to true emits any bytes the decoder still holds,
                // such as a truncated multi-byte sequence at the end of the stream.
                out_buffer.Append(char_buffer, 0, decoder.GetChars(in_buffer, 0, 0, char_buffer, 0, true));

                return out_buffer.ToString();
            }

            finally
            {
                // Runs on success and on failure, so the stream is closed unless the caller asked
                // to keep it.
                if (!leave_stream_open)
                {
                    in_stream.Close();
                    in_stream.Dispose();
                }
            }
        }

        //====================================================================
        //  Write_To_File
        //====================================================================
        static public void Write_To_File(string filename, string text)
        {
            // File.CreateText overwrites an existing file and writes UTF-8 without a byte order
            // mark.
            using (StreamWriter o = File.CreateText(filename))
            {
                o.Write(text);
                o.Close();
            }
        }

        //====================================================================
        //  Make_File_Writable
        //====================================================================
        static public void Make_File_Writable(string filename)
        {
            // Normal clears every attribute, not only read-only; hidden, system and archive are
            // removed too.
            File.SetAttributes(filename, FileAttributes.Normal);
        }

        //====================================================================
        //	Create_Text
        //====================================================================
        static public System.IO.StreamWriter Create_Text(string filename) { return Create_Text(filename, false); }

        static public System.IO.StreamWriter Create_Text(string filename, bool append)
        {
            // Encoding.UTF8 makes a new file start with a byte order mark, while appending to a
            // non-empty file adds none. The caller owns the returned writer and must dispose it.
            return new System.IO.StreamWriter(filename, append, Encoding.UTF8);
        }

        //====================================================================
        //	File_Size
        //====================================================================
        static public long File_Size(string filename)
        {
            System.IO.FileInfo file_info = new System.IO.FileInfo(filename);
            // FileInfo.Length throws FileNotFoundException when the file does not exist.
            return file_info.Length;
        }
    }
}
