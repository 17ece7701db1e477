Imports System.IO

''' <summary>
''' Provides easy access to basic info about the current console/command-line program.
'''
''' Computes: Basename, Program_Directory, Arguments, Arguments_As_String, and methods to set the Current Directory
'''
''' Command line access functions:
'''
'''     Arguments, Arguments_As_String
'''
''' Other methods:
'''
'''     Log  -- logs the above settings
'''
'''     Chdir_To_Program_Dir
'''
''' And logic for writing to the console, logging key information, and pausing "Press return to continue..." on exit.
''' </summary>
Public Class ConsoleApp
    ''' <summary>
    ''' Taken from the entry assembly's file name without its extension. It stays Nothing if the
    ''' static constructor cannot read the entry assembly.
    ''' </summary>
    Public Shared Basename As String
    ''' <summary>
    ''' When True, every console write below is also sent to Trace, so it shows in a debugger's
    ''' output window.
    ''' </summary>
    Public Shared Write_Console_To_Debug_Simulataneously As Boolean = True

    ''' <summary>
    ''' Raw arguments, NOT shifted like in Perl
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Arguments() As String
    ''' <summary>
    ''' Set once in the static constructor and never changed afterwards.
    ''' </summary>
    Private Shared _Is_Console_App As Boolean
    Public Shared Program_Directory As String

    ''' <summary>
    ''' The arguments from the command-lines as a string, computed by joining Arguments by " "
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property Arguments_As_String As String
        Get
            ' Arguments are joined with single spaces, so an argument that itself held spaces
            ' cannot be split back out. Gives "" when no arguments were passed.
            Return String.Join(" ", Arguments)
        End Get
    End Property

    ''' <summary>
    ''' Initialize looks at the Commandline to figure out what we are processing
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub New()
        ' A failure here leaves Program_Directory and Basename as Nothing instead of failing
        ' type initialization, so the console helpers below stay usable.
        Try
            Dim file_name = System.Reflection.Assembly.GetEntryAssembly().Location
            Program_Directory = Path.GetDirectoryName(file_name)
            Basename = Path.GetFileNameWithoutExtension(file_name)
        Catch ex As Exception
        End Try

        ' GetCommandLineArgs puts the program path at index 0. ReDim takes an upper bound, so
        ' 4 entries give ReDim(2), which is 3 slots. With only the program path this is
        ' ReDim(-1), an empty array.
        ReDim Arguments(Environment.GetCommandLineArgs.Length - 2)
        ' Starts at index 1 to skip the program path.
        Array.Copy(Environment.GetCommandLineArgs, 1, Arguments, 0, Environment.GetCommandLineArgs.Length - 1)

        ' The width itself is discarded. Only whether reading it throws matters, and a throw
        ' means no console is attached.
        Try
            Dim WindowWidth = Console.WindowWidth
            _Is_Console_App = True
        Catch
            _Is_Console_App = False
        End Try
        'because this reports 0  Console.WindowHeight
    End Sub

    ''' <summary>
    ''' Whether or not the app is running from the commandline (or from a IDE/double_clicked).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property Is_Console_App As Boolean
        Get
            ' Fixed when the type is first used, and not recomputed.
            Return _Is_Console_App
        End Get
    End Property


    ''' <summary>
    ''' Log some useful info about this ConsoleApp object to the default Logger
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Log()
        ' A new Logger is created on every call.
        Dim Launch_Log As New Logger
        Launch_Log.Info("Program Launch Info:")
        Launch_Log.Info("   Program_Directory={}", Program_Directory)
        Launch_Log.Info("   Basename={}", Basename)
        ' Joined with " | " rather than a space, so argument boundaries stay visible in the
        ' log.
        Launch_Log.Info("   Arguments={}", String.Join(" | ", Arguments))
    End Sub

    ''' <summary>
    ''' Changes Current working directory to the program directory
    ''' 
    ''' OK for VB/Winforms/Console programs ...
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Chdir_To_Program_Dir()
        ' Relies on the static constructor having found Program_Directory. If it is Nothing,
        ' this assignment fails.
        System.Environment.CurrentDirectory = Program_Directory
    End Sub

#Region "Console Output (writeline)"

    ''' <summary>
    ''' Warn writes to error output after smashing all the arguments together into one string.
    ''' </summary>
    ''' <param name="Format_String">Template/Controlstring for Args, as per string.Format(), supports enhanced {} syntax</param>
    ''' <param name="Args">Values for {} in Format_String</param>
    ''' <remarks></remarks>
    Public Overloads Shared Sub CWarn()
        CWarn("")
    End Sub
    Public Overloads Shared Sub CWarn(ByVal obj As Object)
        ' obj must not be Nothing, because ToString is called on it.
        CWarn(obj.ToString)
    End Sub
    Public Overloads Shared Sub CWarn(ByVal line As String)
        ' The Trace copy gets no program-name prefix, unlike the stderr line.
        If Write_Console_To_Debug_Simulataneously Then System.Diagnostics.Trace.WriteLine(line)

        Dim s As TextWriter = Console.Error

        ' The Basename prefix tells the program's warnings apart when several tools share one
        ' stderr. Flush makes sure the line is out before a following exit.
        s.WriteLine(Basename & ": " & line)
        s.Flush()
    End Sub
    Public Overloads Shared Sub CWarn(ByVal Format_String As String, ByVal ParamArray Args() As Object)
        CWarn(StringUtils.Format(Format_String, Args))
    End Sub
    Public Overloads Shared Sub CWarn(ByVal Provider As IFormatProvider, ByVal Format_String As String, ByVal ParamArray Args() As Object)
        CWarn(StringUtils.Format(Provider, Format_String, Args))
    End Sub

    ''' <summary>
    ''' Calls Warn(string)
    ''' Then exit(1)
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Public Overloads Shared Sub CDie(ByVal msg As String)
        ' The order is warn, then pause (only under the IDE), then exit with code 1. Exit does
        ' not return, so no caller code after CDie runs.
        CWarn(msg)
        Return_To_Continue()
        System.Environment.Exit(1)
    End Sub
    Public Overloads Shared Sub CDie(ByVal Format_String As String, ByVal ParamArray Args() As Object)
        CDie(StringUtils.Format(Format_String, Args))
    End Sub
    Public Overloads Shared Sub CDie(ByVal Provider As IFormatProvider, ByVal Format_String As String, ByVal ParamArray Args() As Object)
        CDie(StringUtils.Format(Provider, Format_String, Args))
    End Sub

    ''' <summary>
    ''' The message is warned, followed by a usage hint.
    ''' Then the script exits with status 1
    ''' </summary>
    ''' <param name="Format_String"></param>
    ''' <param name="Args"></param>
    ''' <remarks></remarks>
    Public Shared Sub CDie_Bad_Usage(ByVal Format_String As String, ByVal ParamArray Args() As Object)
        ' Writes the message, then the hint, then a final line through CDie, which exits with
        ' status 1.
        CWarn(Format_String, Args)
        CWarn("pass --help for usage information")
        CDie("exiting due to error")
    End Sub

    Public Overloads Shared Sub WriteLine()
        WriteLine("")
    End Sub
    Public Overloads Shared Sub WriteLine(ByVal obj As Object)
        WriteLine(obj.ToString())
    End Sub
    Public Overloads Shared Sub WriteLine(ByVal line As String)
        If Write_Console_To_Debug_Simulataneously Then System.Diagnostics.Trace.WriteLine(line)

        Console.WriteLine(line)
    End Sub
    Public Overloads Shared Sub WriteLine(ByVal Format_String As String, ByVal ParamArray Args() As Object)
        WriteLine(StringUtils.Format(Format_String, Args))
    End Sub
    Public Overloads Shared Sub WriteLine(ByVal Provider As IFormatProvider, ByVal Format_String As String, ByVal ParamArray Args() As Object)
        WriteLine(StringUtils.Format(Provider, Format_String, Args))
    End Sub

    Public Overloads Shared Sub Write(ByVal obj As Object)
        Write(obj.ToString())
    End Sub
    Public Overloads Shared Sub Write(ByVal line As String)
        ' Uses Trace.Write, not WriteLine, so the trace copy keeps the same line breaks as the
        ' console.
        If Write_Console_To_Debug_Simulataneously Then System.Diagnostics.Trace.Write(line)

        Console.Write(line)
    End Sub
    Public Overloads Shared Sub Write(ByVal Format_String As String, ByVal ParamArray Args() As Object)
        Write(StringUtils.Format(Format_String, Args))
    End Sub
    Public Overloads Shared Sub Write(ByVal Provider As IFormatProvider, ByVal Format_String As String, ByVal ParamArray Args() As Object)
        Write(StringUtils.Format(Provider, Format_String, Args))
    End Sub

    Public Overloads Shared Sub WriteErrorLine()
        WriteErrorLine("")
    End Sub
    Public Overloads Shared Sub WriteErrorLine(ByVal obj As Object)
        WriteErrorLine(obj.ToString())
    End Sub
    Public Overloads Shared Sub WriteErrorLine(ByVal line As String)
        If Write_Console_To_Debug_Simulataneously Then System.Diagnostics.Trace.WriteLine(line)

        ' Unlike CWarn, this adds no Basename prefix and does not flush.
        Console.Error.WriteLine(line)
    End Sub
    Public Overloads Shared Sub WriteErrorLine(ByVal Format_String As String, ByVal ParamArray Args() As Object)
        WriteErrorLine(StringUtils.Format(Format_String, Args))
    End Sub
    Public Overloads Shared Sub WriteErrorLine(ByVal Provider As IFormatProvider, ByVal Format_String As String, ByVal ParamArray Args() As Object)
        WriteErrorLine(StringUtils.Format(Provider, Format_String, Args))
    End Sub

#End Region

#Region "Console Input"
    Public Shared Sub Return_To_Continue()
        ' Pauses only under the IDE so its console window stays open. From a real command line
        ' nothing blocks. The prompt goes to stderr so it stays out of redirected stdout.
        If MiscUtils.Running_Under_IDE() Then
            Console.Error.WriteLine("Press return to exit ...")
            Console.ReadLine()
        End If
    End Sub
#End Region

#Region "Utility"
    ''' <summary>
    ''' Dump_Stack_Trace dumps the stack traces of the given exception.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Dump_Stack_Trace(ByVal ex As Exception)
        Console.Error.WriteLine("Stack Trace:")
        Console.Error.WriteLine(MiscUtils.Concat_Stack_Traces(ex))
    End Sub

#End Region
End Class
