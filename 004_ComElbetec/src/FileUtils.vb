Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

''' <summary>
''' Friend, so this class is visible only inside this assembly.
''' </summary>
Friend Class FileUtils

    ''' <summary>
    ''' Remove the extension just like perl's basename...
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns>everything up to but not including the last '.' (or the whole name if there is none)</returns>
    ''' <remarks></remarks>
    Public Shared Function Basename(ByVal fileName As String) As String
        ' Matches from the last dot to the end, and "$`" is the text before the match.
        ' "a.b.txt" gives "a.b", "name." gives "name", and ".profile" gives "".
        Dim m = Regex.Match(fileName, "\.[^\.]*$")
        If m.Success Then
            Return m.Result("$`")
        Else
            Return fileName
        End If
    End Function

    Public Shared Function File_In_Directory(ByVal path_name As String) As String
        Dim file_name = System.IO.Path.GetFileName(path_name)

        ' GetFileName returns its whole input when there is no directory part, so a bare name
        ' comes back unchanged. "dir\a.txt" gives "a.txt in dir".
        If file_name = path_name Then
            Return path_name
        Else
            Return String.Format("{0} in {1}", file_name, IO.Path.GetDirectoryName(path_name))
        End If
    End Function

    Public Shared Function Extension(ByVal fileName As String) As String
        ' Needs at least one character after the last dot, so "name." gives "". The result is
        ' lowercased: "a.TXT" gives "txt".
        Dim m = Regex.Match(fileName, "\.([^\.]+)$")
        If m.Success Then
            Return m.Result("$1").ToLower
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' find the file and return the entire text as a string, no blank line removal, nothing...
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Slurp_Text_File(ByVal filename As String) As String
        Dim details As StreamReader
        ' Without a byte-order mark, StreamReader reads the file as UTF-8.
        details = New System.IO.StreamReader(filename)
        Slurp_Text_File = details.ReadToEnd()
        details.Close()
    End Function


    ''' <summary>
    ''' Delete a file if it exists; a failure to delete is rethrown unless Error_OK is set.
    ''' </summary>
    ''' <param name="filename">file to be deleted (absolute path)</param>
    ''' <remarks></remarks>
    Public Overloads Shared Sub Delete_If_Exists(ByVal filename As String, ByVal Error_OK As Boolean)
        ' Exists is also False for an invalid path or one the caller cannot see. Such a path
        ' is skipped silently even when Error_OK is False.
        If IO.File.Exists(filename) Then
            Try
                IO.File.Delete(filename)
            Catch
                ' A bare Throw rethrows the original exception with its stack trace.
                If Not Error_OK Then Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Create a directory if it does not exist yet.
    ''' </summary>
    ''' <param name="dirname">directory to be created (absolute path)</param>
    ''' <remarks></remarks>
    Public Shared Sub Create_Dir_If_Does_Not_Exist(ByVal dirname As String)
        ' CreateDirectory also creates any missing parent directories.
        If Not System.IO.Directory.Exists(dirname) Then System.IO.Directory.CreateDirectory(dirname)
    End Sub

    ''' <summary>
    ''' Delete a file, throwing an error if the file 
    ''' could not be deleted.
    ''' </summary>
    ''' <param name="filename">file to be deleted (absolute path)</param>
    ''' <remarks></remarks>
    Public Overloads Shared Sub Delete_If_Exists(ByVal filename As String)
        Delete_If_Exists(filename, False)
    End Sub

    Public Overloads Shared Function MD5Sum(ByVal Filename As String) As String
        Dim File_Stream = System.IO.File.Open(Filename, FileMode.Open, FileAccess.Read, FileShare.Read)
        MD5Sum = MD5Sum(File_Stream)
        File_Stream.Close()

    End Function

    Public Overloads Shared Function MD5Sum(ByVal stream As Stream) As String
        Dim md5_provider = New MD5CryptoServiceProvider
        ' Hashes from the stream's current position to its end, and does not close the stream.
        Return StringUtils.To_Hex_String(md5_provider.ComputeHash(stream))
    End Function

    ''' <summary>
    ''' Copy one stream to another
    ''' </summary>
    ''' <param name="In_Stream">Stream to copy into out_stream</param>
    ''' <param name="Out_Stream">The destination stream</param>
    ''' <returns>the number of bytes copied</returns>
    ''' <remarks></remarks>
    Public Shared Function Stream_To_Stream(ByVal In_Stream As Stream, ByVal Out_Stream As Stream, _
                                            Optional ByVal Leave_In_Open As Boolean = False, _
                                            Optional ByVal Leave_Out_Open As Boolean = False) As Integer

        'Loop over the stream reading binary
        Dim Total_Size As Integer = 0
        ' A VB array bound is the upper index, so the buffer holds 2049 bytes. Each read
        ' requests at most Buffer_Read_Size bytes.
        Const Buffer_Size As Integer = 2048
        Dim Buffer_Read_Size As Integer = Buffer_Size
        Dim Buffer(Buffer_Size) As Byte
        Do
            Buffer_Read_Size = In_Stream.Read(Buffer, 0, Buffer_Read_Size)
            ' Read returns 0 only at end of stream, which ends the copy.
            If Buffer_Read_Size <= 0 Then Exit Do

            ' Total_Size is an Integer. A copy of more than Integer.MaxValue bytes raises
            ' OverflowException.
            Total_Size += Buffer_Read_Size
            Out_Stream.Write(Buffer, 0, Buffer_Read_Size)
        Loop
        ' By default both streams are closed, even when they were passed in by the caller.
        If Not Leave_In_Open Then In_Stream.Close()
        If Not Leave_Out_Open Then Out_Stream.Close()

        Return Total_Size
    End Function

    ''' <summary>
    ''' Write the given stream's contents to a new temporary file
    ''' </summary>
    ''' <param name="Stream"></param>
    ''' <returns>the name of the temporary file</returns>
    ''' <remarks></remarks>
    Public Shared Function Stream_To_Tmpfile(ByVal Stream As Stream) As String
        ' GetTempFileName already creates an empty file, which Stream_To_File overwrites. The
        ' caller owns the file and deletes it. The input stream is closed.
        Dim tmpfilename = System.IO.Path.GetTempFileName()
        FileUtils.Stream_To_File(Stream, tmpfilename, False)
        Return tmpfilename
    End Function

    Public Shared Function Text_Reader_To_Text_Writer(ByVal In_Text_Reader As TextReader, ByVal Out_Text_Writer As TextWriter, _
                                                            Optional ByVal Leave_In_Open As Boolean = False, _
                                                            Optional ByVal Leave_Out_Open As Boolean = False) As Integer
        Dim total_length As Integer

        'This is line buffered, which could be bad...
        '  -- Who would really have such a large line that it would more than halve their effective through put?

        Do
            Dim temp_string = In_Text_Reader.ReadLine()
            If temp_string Is Nothing Then Exit Do
            ' Each line is rewritten with the writer's NewLine, so line endings are
            ' normalized. A line break is added after the last line even if the input had
            ' none.
            Out_Text_Writer.WriteLine(temp_string)
            total_length += temp_string.Length + Out_Text_Writer.NewLine.Length
        Loop

        If Not Leave_In_Open Then In_Text_Reader.Close()
        If Not Leave_Out_Open Then Out_Text_Writer.Close()

        Return total_length
    End Function

    ''' <summary>
    ''' Write the given text into a temporary file...
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Write_To_Tmpfile(ByVal Text As String) As String
        'See Stream_To_Tmpfile
        Dim tmpfilename = System.IO.Path.GetTempFileName()
        ' File.CreateText writes UTF-8 with no byte-order mark.
        Write_To_File(tmpfilename, Text)
        Return tmpfilename
    End Function

    Public Shared Function Stream_To_File(ByVal In_Stream As Stream, ByVal Out_File As String, Optional ByVal Leave_In_Open As Boolean = False) As Integer
        ' File.Create truncates an existing file. The output stream is always closed after the
        ' copy.
        Dim Out_Stream As FileStream = File.Create(Out_File)
        Return Stream_To_Stream(In_Stream, Out_Stream, Leave_In_Open, False)
    End Function

    Public Shared Function File_To_Stream(ByVal In_File As String, ByVal Out_Stream As Stream, Optional ByVal Leave_Out_Open As Boolean = False) As Integer
        ' The input file is always closed, and Out_Stream too unless Leave_Out_Open is set.
        Dim In_Stream As FileStream = File.OpenRead(In_File)
        Return Stream_To_Stream(In_Stream, Out_Stream, False, Leave_Out_Open)
    End Function

    Public Shared Function File_To_Text_Writer(ByVal In_File As String, ByVal Out_Stream As TextWriter, Optional ByVal Leave_Out_Open As Boolean = False) As Integer
        ' File.OpenText reads the file as UTF-8.
        Return Text_Reader_To_Text_Writer( _
                File.OpenText(In_File), Out_Stream, _
                False, Leave_Out_Open)
    End Function

    Public Shared Function Slurp_Stream(ByVal in_stream As Stream, Optional ByVal Encoding As Encoding = Nothing) As String
        'NO line buffering (badly hurts performance in some cases)
        If Encoding Is Nothing Then Encoding = Text.Encoding.ASCII

        Dim out_string = New StringBuilder()

        'Loop over the stream reading binary
        Const Buffer_Size As Integer = 2048
        Dim Buffer_Read_Size As Integer = Buffer_Size
        Dim Buffer(Buffer_Size) As Byte
        Dim Decoder = Encoding.GetDecoder()
        Dim Chars(Encoding.GetMaxCharCount(Buffer.Length) - 1) As Char
        Do
            ' One decoder reads every chunk, so a character split across two chunks is kept
            ' whole. With the default ASCII, each byte is one character.
            Buffer_Read_Size = in_stream.Read(Buffer, 0, Buffer_Read_Size)
            If Buffer_Read_Size <= 0 Then Exit Do

            out_string.Append(Chars, 0, Decoder.GetChars(Buffer, 0, Buffer_Read_Size, Chars, 0))
        Loop
        out_string.Append(Chars, 0, Decoder.GetChars(Buffer, 0, 0, Chars, 0, True))
        ' Always closes in_stream, so a caller cannot keep using it.
        in_stream.Close()

        Return out_string.ToString
    End Function

    Public Shared Sub Write_To_File(ByVal Filename As String, ByVal Text As String)
        ' Overwrites any existing file, writing UTF-8 without a byte-order mark.
        Dim File_Out As StreamWriter = File.CreateText(Filename)
        File_Out.Write(Text)
        File_Out.Close()
    End Sub

    Public Shared Sub Make_File_Writable(ByVal Filename As String)
        ' Normal clears ReadOnly but also Hidden, System, Archive and every other attribute.
        IO.File.SetAttributes(Filename, IO.FileAttributes.Normal)
    End Sub

    ''' <summary>
    ''' Create a utf-8 encoded textwriter
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Create_Text(ByVal filename As String) As IO.StreamWriter
        Return Create_Text(filename, False)
    End Function

    ''' <summary>
    ''' Create a utf-8 encoded textwriter
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="append"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Create_Text(ByVal filename As String, ByVal append As Boolean) As IO.StreamWriter
        ' Encoding.UTF8 writes a byte-order mark when the file starts empty. Appending to
        ' existing content adds none.
        Return New IO.StreamWriter(filename, append, System.Text.Encoding.UTF8)
    End Function

End Class
