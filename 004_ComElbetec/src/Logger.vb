' Writes leveled log messages to the debugger, ASP.NET trace, standard error and a log file, and
' can also capture System.Diagnostics Debug and Trace output into the same stream. Each instance
' carries a caller name; the shared Global_Logger, whose name is empty, backs the G-prefixed
' shared methods. Every public call goes through Log into Real_Log, which raises the Message event
' for each message and then passes the ones above the threshold to Write, which sends them to
' every enabled sink under one type-wide lock. Setting Enable_Logfile opens the file and rotates
' older copies first when configured.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

<System.Reflection.Obfuscation(Feature := "renaming", _
                               ApplyToMembers := False, _
                               Exclude:=True)> _
Public Class Logger

  ''' <summary>
  ''' A heartbeat is logged only when this shared flag, the instance's Do_Heartbeats and a DEBUG
  ''' Global_Log_Level all allow it.
  ''' </summary>
  Public Shared Global_Do_Heartbeats As Boolean = True
  Public Do_Heartbeats As Boolean = True

  ''' <summary>
  ''' When True, each new Logger logs an INFO line as it is constructed. Because this field is
  ''' declared earlier, it is still False when Global_Logger is created during type initialization.
  ''' </summary>
  Public Shared Log_Instantiation As Boolean = False

  ''' <summary>
  ''' Messages at or above this level are written. The comparisons throughout treat larger LogLevel
  ''' values as more severe.
  ''' </summary>
  Public Shared Property Global_Log_Level As LogLevel = LogLevel.DEBUG

  Public Shared Enable_Stderr As Boolean = False
  ' Whether or not to include the date, level, and caller, as returned from 
  ' Format_Msg(), in the message written to logs.
  Public Shared Include_Message_Preamble As Boolean = True

  Private Shared _Enable_Logfile As Boolean = False
  ''' <summary>
  ''' Sends each written line to an attached debugger through Debugger.Log.
  ''' </summary>
  Public Shared Enable_Debug As Boolean = False
  Public Shared Enable_Trace As Boolean = True
  ''' <summary>
  ''' Needs an active web request, since ASP_Trace reads HttpContext.Current.
  ''' </summary>
  Public Shared Enable_ASP_Trace As Boolean = False

  Public Shared Logfile_Append As Boolean = False
  ''' <summary>
  ''' Read only when the file is opened or rotated, so change it before setting Enable_Logfile.
  ''' </summary>
  Public Shared Logfile_Pathname As String = ConsoleApp.Program_Directory & "/log.txt"
  ''' <summary>
  ''' Written with a timestamp as the first line each time the file is opened.
  ''' </summary>
  Public Shared Logfile_Prologue As String = "--------- new log session ---------"

  ''' <summary>
  ''' These are the levels given to lines that Listener captures from Debug and from Trace output.
  ''' </summary>
  Public Shared Capture_Debug_To_Level As LogLevel = LogLevel.DEBUG
  Public Shared Capture_Trace_To_Level As LogLevel = LogLevel.INFO

  ' How many previous logfiles should we keep when rotating (at startup)?  If
  ' zero, logs are not rotated but merely appended.
  Public Shared Logfile_Old_Versions_To_Keep As Integer = 0
  ''' <summary>
  ''' Shared by all instances. It is Nothing whenever no file is open, and every method that uses it
  ''' checks for that.
  ''' </summary>
  Private Shared Logfile_Writer As StreamWriter

  ''' <summary>
  ''' Raised for every message, including those below Global_Log_Level, before anything is written
  ''' and outside the write lock. Handlers read Wrote to tell which messages passed the filter.
  ''' </summary>
  Public Shared Event Message(ByVal msg As MessageEventArgs)

  ''' <summary>
  ''' Core_Msg holds the bare message text, and Full_Msg holds the same text after Format_Msg has
  ''' added time, thread, level and caller.
  ''' </summary>
  Public Class MessageEventArgs
    Public Level As LogLevel
    Public Wrote As Boolean
    Public Core_Msg As String
    Public Full_Msg As String
  End Class

  ' ------------------------------------------------------------------------
  ' -------------------- Global convenience functions ----------------------
  ' ------------------------------------------------------------------------

  Public Shared Property Enable_Logfile() As Boolean
    Get
      Return _Enable_Logfile
    End Get
    Set(ByVal value As Boolean)
      ' The flag is stored before the file is touched. Write checks both the flag and the writer,
      ' so a flag without an open writer sends nothing to the file.
      _Enable_Logfile = value
      If value Then
        ' Setting True while a writer already exists changes nothing: there is no rotation and no
        ' new prologue.
        If Logfile_Writer IsNot Nothing Then Exit Property
        ' Rotation runs only when the file would be overwritten and old copies are wanted. It must
        ' come before the writer opens, because it moves the current file away.
        If Not Logfile_Append And Logfile_Old_Versions_To_Keep > 0 Then _
           Rotate_Logfiles()
        Logfile_Writer = New StreamWriter(Logfile_Pathname, _
                                          Logfile_Append)
        Logfile_Writer.WriteLine(NowToString() & " " & Logfile_Prologue)
      Else
        If Logfile_Writer Is Nothing Then Exit Property
        Logfile_Writer.Close()
        Logfile_Writer = Nothing
      End If
    End Set
  End Property

  Public Shared Sub Flush_Logfile()
    If Logfile_Writer Is Nothing Then Exit Sub
    Logfile_Writer.Flush()
  End Sub

  ''' <summary>
  ''' Close_Logfile leaves Enable_Logfile True, so file output stops until Enable_Logfile is set
  ''' True again, which reopens the file.
  ''' </summary>
  Public Shared Sub Close_Logfile()
    If Logfile_Writer Is Nothing Then Exit Sub
    Logfile_Writer.Close()
    Logfile_Writer = Nothing
  End Sub

  ' ------------------------------------------------------------------------
  ' -------------------- Convenience/passthrough properties ----------------
  ' ------------------------------------------------------------------------

  Private Shared _Capture_Debug As Boolean = False
  Private Shared _Capture_Trace As Boolean = False
  Private Shared _Auto_Flush_Logfile As Boolean = False
  ' The listeners added, kept so that switching capture off removes the same instance.
  Private Shared Debug_Listener, Trace_Listener As Listener

  Public Shared Property Capture_Debug() As Boolean
    Get
      Return _Capture_Debug
    End Get
    Set(value As Boolean)
      ' A listener is added only on a change from False to True and removed only on a change from
      ' True to False, so repeated settings never stack listeners.
      If value = True And Not Capture_Debug Then
        Debug_Listener = New Listener(Listener.ListenerType.Debug)
        System.Diagnostics.Debug.Listeners.Add(Debug_Listener)
      ElseIf value = False And Capture_Debug Then
        System.Diagnostics.Debug.Listeners.Remove(Debug_Listener)
      End If
      _Capture_Debug = value
    End Set
  End Property

  Public Shared Property Capture_Trace() As Boolean
    Get
      Return _Capture_Trace
    End Get
    Set(value As Boolean)
      ' Same pattern as Capture_Debug, applied to the Trace listener collection.
      If value = True And Not Capture_Trace Then
        Trace_Listener = New Listener(Listener.ListenerType.Trace)
        System.Diagnostics.Trace.Listeners.Add(Trace_Listener)
      ElseIf value = False And Capture_Trace Then
        System.Diagnostics.Trace.Listeners.Remove(Trace_Listener)
      End If
      _Capture_Trace = value
    End Set
  End Property

  ''' <summary>
  ''' Collects text written to Debug or Trace and logs it through the global logger at
  ''' Capture_Debug_To_Level or Capture_Trace_To_Level. Partial writes are joined so that each line
  ''' becomes one message.
  ''' </summary>
  Public Class Listener
    Inherits TraceListener
    Public Enum ListenerType
      Debug
      Trace
    End Enum
    Public Listener_Type As ListenerType
    Private SB As New System.Text.StringBuilder
    Public Sub New(ByVal listener_type As ListenerType)
      Me.Listener_Type = listener_type
    End Sub
    Public Overloads Overrides Sub Write(ByVal message As String)
      ' Write calls are buffered in SB until one ends in a line break: Write("a") followed by
      ' Write("b" & vbLf) logs "ab" once.
      Dim trimmed As String = Regex.Replace(message, "[\n\r]$", "")
      If trimmed.Length <> message.Length Then
        SB.Append(trimmed)
        WriteLine("")
      Else
        SB.Append(message)
      End If
    End Sub
    Public Overloads Overrides Sub WriteLine(ByVal message As String)
      ' Lines that start with a date, a time and " [" have the shape Format_Msg produces. They are
      ' dropped so that an already formatted log line coming back through Debug or Trace is not
      ' logged again.
      If Regex.IsMatch(message, "^\d{4}-\d{2}-\d{2} .+ \[") Then Exit Sub
      Dim level As LogLevel
      If Listener_Type = ListenerType.Debug Then
        level = Capture_Debug_To_Level
      Else
        level = Capture_Trace_To_Level
      End If
      ' Text buffered from earlier Write calls is put in front of the message, and the buffer is
      ' then replaced, so each captured line is logged once.
      If SB.Length > 0 Then
        GLog(level, SB.ToString() & message)
        SB = New System.Text.StringBuilder
      Else
        GLog(level, message)
      End If
    End Sub
  End Class

  Public Shared Property Auto_Flush_Logfile() As Boolean
    Get
      Return _Auto_Flush_Logfile
    End Get
    Set(ByVal value As Boolean)
      _Auto_Flush_Logfile = value
      ' Applies to an open writer at once; Write reapplies the setting on every line, so a later
      ' writer follows it too.
      If Logfile_Writer IsNot Nothing Then _
         Logfile_Writer.AutoFlush = value
    End Set
  End Property

  Public ReadOnly Property IsDebugEnabled() As Boolean
    Get
      ' Uses equality, so debug counts as enabled only when the threshold is exactly DEBUG. The
      ' other checks accept any threshold at or below their level.
      Return Global_Log_Level = LogLevel.DEBUG
    End Get
  End Property

  Public ReadOnly Property IsInfoEnabled() As Boolean
    Get
      Return Global_Log_Level <= LogLevel.INFO
    End Get
  End Property

  Public ReadOnly Property IsWarnEnabled() As Boolean
    Get
      Return Global_Log_Level <= LogLevel.WARN
    End Get
  End Property

  Public ReadOnly Property IsErrorEnabled() As Boolean
    Get
      Return Global_Log_Level <= LogLevel.ERROR
    End Get
  End Property

  Public ReadOnly Property IsFatalEnabled() As Boolean
    Get
      Return Global_Log_Level <= LogLevel.FATAL
    End Get
  End Property

  Private ReadOnly Property ASP_Trace() As TraceContext
    Get
      ' Works only during a web request, when HttpContext.Current is set.
      Return HttpContext.Current.Trace
    End Get
  End Property

  ' ------------------------------------------------------------------------
  ' -------------------- Instance -----------------------------------------
  ' ------------------------------------------------------------------------

  Private Caller_Name As String
  ''' <summary>
  ''' Created during type initialization with an empty caller name, so lines from the G-prefixed
  ''' methods and from Listener carry no caller field.
  ''' </summary>
  Private Shared Global_Logger As New Logger("") ' do it ASAP

  ' ------------------- Constructors -----------------------------

  Public Sub New()
    Construct(MiscUtils.Caller().ToString)
  End Sub

  Public Sub New(ByVal Caller As String)
    Construct(Caller)
  End Sub

  Private Sub Construct(ByVal Caller As String)
    Caller_Name = Caller
    ' Caller_Name is set first so that this line carries it.
    If Log_Instantiation Then
      Me.Info("started logging for class/module")
    End If
  End Sub

  ' ------------------- Timing -----------------------------

  Public Stopwatch As Stopwatch

  Public Sub Heartbeat()
    Do_Heartbeat(Nothing)
  End Sub

  Public Sub Heartbeat(ByVal ID As Object)
    Do_Heartbeat(ID)
  End Sub

  Public Sub Memory_Used()
    Memory_Used("")
  End Sub

  Public Sub Memory_Used(ByVal Where As String)
    If Where <> "" Then Where = " (" & Where & ")"
    ' The working set in bytes is divided twice by 1024 to give megabytes: 52,428,800 bytes prints
    ' 50.00 MB. A Where of "load" prints "Memory Used (load): ...".
    Debug("Memory Used{}: {:0.00} MB", _
          Where, Environment.WorkingSet / 1024 / 1024)
  End Sub

  Public Sub Stopwatch_Start()
    ' Stopwatch stays Nothing until this runs, so the other Stopwatch_ methods need it called
    ' first.
    Me.Stopwatch = New Stopwatch(True)
  End Sub

  Public Sub Stopwatch_Stop()
    Me.Stopwatch.Stop()
  End Sub

  Public Sub Stopwatch_Elapsed_In_Text()
    Me.Debug(Me.Stopwatch.Elapsed_In_Text(""))
  End Sub

  Public Sub Stopwatch_Elapsed_In_Text(ByVal What As String)
    Me.Debug(Me.Stopwatch.Elapsed_In_Text(What))
  End Sub

  Public Sub Stopwatch_Total_In_Text(ByVal What As String)
    Stopwatch_Total_In_Text(What, False, False)
  End Sub

  Public Sub Stopwatch_Total_In_Text(ByVal What As String, _
                                     ByVal Auto_Stop As Boolean, _
                                     ByVal Auto_Restart As Boolean)
    Me.Debug(Me.Stopwatch.Total_In_Text(What, Auto_Stop, Auto_Restart))
  End Sub

  Public Sub Stopwatch_Total_In_Text()
    Me.Debug(Me.Stopwatch.Total_In_Text("", False, False))
  End Sub

  ' ------------------- Throw -----------------------------

  Public Sub Loaded_Assemblies()
    Log(LogLevel.INFO, "Loaded assemblies:\n{}", _
        ReflectionUtilsOld.Loaded_Assemblies_Info())
  End Sub

  Public Sub Stack()
    ' Logged at DEBUG, so it is skipped whenever Global_Log_Level is above DEBUG.
    Log(LogLevel.DEBUG, "Stack trace:\n{}", Environment.StackTrace)
  End Sub

  Public Sub [Throw](ByVal message As String)
    ' The message is logged at FATAL before the exception is raised, so the reason reaches the
    ' sinks even if a caller catches the exception.
    Log(LogLevel.FATAL, "throwing ApplicationException: {}", message)
    Throw New ApplicationException(message.ToString())
  End Sub

  Public Sub [Throw](ByVal message As Object)
    Me.[Throw](message.ToString())
  End Sub

  Public Sub [Throw](ByVal Inner_Exception As Exception, _
                     ByVal message As Object)
    Me.[Throw](Inner_Exception, message.ToString())
  End Sub

  Public Sub [Throw](ByVal Inner_Exception As Exception, _
                     ByVal message As String)
    Log(LogLevel.FATAL, "throwing ApplicationException: {}", message)
    ' MiscUtils.Concat_Exceptions turns the inner exception into text, which is logged as a second
    ' FATAL line.
    Log(LogLevel.FATAL, "inner exception: {}", MiscUtils.Concat_Exceptions(Inner_Exception))
    Throw New ApplicationException(message.ToString(), Inner_Exception)
  End Sub

  Public Sub [Throw](ByVal format As String, _
                     ByVal ParamArray other_args() As Object)
    ' The format is filled in first, and then the String overload logs and throws.
    Me.[Throw](DoFormat(format, other_args))
  End Sub

  Public Sub [Throw](ByVal Inner_Exception As Exception, _
                     ByVal format As String, _
                     ByVal ParamArray other_args() As Object)
    Me.[Throw](Inner_Exception, DoFormat(format, other_args))
  End Sub

  ' ------------------- Instance - end user functions ---------------------

  Public Sub Log(ByVal Log_Level As LogLevel, ByVal message As Object)
    Real_Log(Log_Level, message)
  End Sub

  Public Sub Log(ByVal Log_Level As LogLevel, ByVal e As Exception, ByVal message As Object)
    ' Writes two separate entries at the same level: first the message, then "exception: "
    ' followed by e.ToString(), which includes the stack trace. Because ToString is called on e,
    ' it must not be Nothing.
    Real_Log(Log_Level, message)
    Real_Log(Log_Level, "exception: " & e.ToString)
  End Sub

  Public Sub Log(ByVal Log_Level As LogLevel, _
                 ByVal format As String, _
                 ByVal ParamArray args() As Object)
    Real_Log(Log_Level, DoFormat(format, args))
  End Sub

  Public Sub Log(ByVal Log_Level As LogLevel, ByVal e As Exception, ByVal msg As String)
    ' The cast selects the Object overload above. Without it the call would bind to this same
    ' method and recurse.
    Log(Log_Level, e, CType(msg, Object))
  End Sub

  Public Sub Log(ByVal Log_Level As LogLevel, ByVal e As Exception, ByVal format As String, _
                 ByVal ParamArray args() As Object)
    Log(Log_Level, e, DoFormat(format, args))
  End Sub

  ' ------------------- Static ---------------------------

  Public Shared Sub GLog(ByVal Log_Level As LogLevel, _
                         ByVal message As Object)
    ' The shared shortcuts run through Global_Logger, so they share its empty caller name.
    Global_Logger.Log(Log_Level, message)
  End Sub

  Public Shared Sub GLog(ByVal Log_Level As LogLevel, ByVal e As Exception, ByVal message As Object)
    Global_Logger.Log(Log_Level, e, message)
  End Sub

  Public Shared Sub GLog(ByVal Log_Level As LogLevel, _
                         ByVal format As String, _
                         ByVal ParamArray args() As Object)
    Global_Logger.Log(Log_Level, format, args)
  End Sub

  Public Shared Sub GLog(ByVal Log_Level As LogLevel, ByVal e As Exception, ByVal format As String, _
                         ByVal ParamArray args() As Object)
    Global_Logger.Log(Log_Level, e, format, args)
  End Sub

  ' ------------------- Instance - mid level --------------------------

  Public Overridable Function Format_Msg(ByVal Log_Level As LogLevel, ByVal Message As String) As String
    Dim thread_name As String

    ' In an ASP delegate, there's no name, the thread ID gets reused, and 
    ' accessing the thread ID is flaky.  
    '
    ' In .NET 4, even the thread ID is unusable (deprecated).  For plain 
    ' threads you can get a locally distinct ID from ManagedThreadID. 
    ' GetHashCode should be globally distinct (based on an integer field), 
    ' and you can skip Name.

    thread_name = Threading.Thread.CurrentThread.Name
    ' With no thread name, the AppDomain thread ID is used instead. If reading it fails, the
    ' exception is swallowed and the name read above is kept.
    If thread_name Is Nothing OrElse thread_name = "" Then
      Try
        thread_name = AppDomain.GetCurrentThreadId.ToString
      Catch
      End Try
    End If

    ' A line holds a timestamp, the thread in brackets, the level padded to five characters, the
    ' caller when there is one, then " - " and the message. Listener.WriteLine filters on this
    ' timestamp-and-bracket start, so an override that changes it also changes what capture drops.
    If Caller_Name Is Nothing Or Caller_Name = "" Then
      Return StringUtils.Format("{} [{}] {,-5} - {}", _
                    NowToString(), _
                    thread_name, _
                    Log_Level, Message)
    Else
      Return StringUtils.Format("{} [{}] {,-5} {} - {}", _
                    NowToString(), _
                    thread_name, _
                    Log_Level, Caller_Name, Message)
    End If
  End Function

  Private Sub Real_Log(ByVal Log_Level As LogLevel, _
                       ByVal message As Object)
    ' The level filter is applied here, but the full line is built and the event raised for
    ' filtered messages too. message must not be Nothing, because ToString is called on it.
    Dim wrote As Boolean = Log_Level >= Global_Log_Level
    Dim msg As New MessageEventArgs With {.Level = Log_Level, _
                                          .Wrote = wrote, _
                                          .Core_Msg = message.ToString, _
                                          .Full_Msg = Format_Msg(Log_Level, message.ToString)}
    RaiseEvent Message(msg)
    If wrote Then Write(msg)
  End Sub

  Protected Overridable Sub Write(ByVal msg As MessageEventArgs)
    ' This whole thing should be synchronized, so that I don't have to 
    ' explicitly synchronize all the low-level writes.
    SyncLock GetType(Logger)

      ' The lock on the Logger type is shared by every instance and covers all sinks, so lines
      ' from different threads do not interleave.
      Dim full As String
      If Include_Message_Preamble Then
        full = msg.Full_Msg
      Else
        full = msg.Core_Msg
      End If
      If Enable_Debug Then System.Diagnostics.Debugger.Log(0, "", full & Environment.NewLine)
      If Enable_ASP_Trace Then
        ' WARN and above go to Trace.Warn and lower levels to Trace.Write, with the level name as
        ' the category.
        If msg.Level >= LogLevel.WARN Then
          ASP_Trace.Warn(msg.Level.ToString, full)
        Else
          ASP_Trace.Write(msg.Level.ToString, full)
        End If
      End If
      If Enable_Stderr Then Console.Error.WriteLine(full)

      If Enable_Logfile And Logfile_Writer IsNot Nothing Then
        Logfile_Writer.AutoFlush = Auto_Flush_Logfile
        Logfile_Writer.WriteLine(full)
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Gives local time with 24-hour hours and milliseconds after a comma, such as 14:03:07,250 for
  ''' the time part.
  ''' </summary>
  Private Shared Function NowToString() As String

    ' I'm not worried about SimpleDateTime; the format string is custom 
    ' anyway, and it serializes with the constant and relevant setting 
    ' (DateSeparator...).
    Return Now.ToString("yyyy-MM-dd HH:mm:ss,fff") ' I want to include milliseconds
  End Function

  Private Shared Sub Rotate_Logfiles()
    ' Walks from the oldest kept slot down to the live file, so each target has already been moved
    ' away. With three versions and log.txt, log.1.txt moves to log.2.txt, log.0.txt to log.1.txt,
    ' then log.txt to log.0.txt.
    For i As Integer = Logfile_Old_Versions_To_Keep - 2 To -1 Step -1
      Dim current As String
      If i = -1 Then
        current = Logfile_Pathname
      Else
        current = Rotated_Logfile(i)
      End If
      Dim [next] As String = Rotated_Logfile(i + 1)
      ' Missing files are skipped. An existing target is deleted before the move, so the oldest
      ' copy is overwritten, and any failure is rethrown with both paths named.
      If File.Exists(current) Then
        Try
          FileUtils.Delete_If_Exists([next])
          File.Move(current, [next])
        Catch e As Exception
          Throw New ApplicationException( _
                      "error rotating log files: could not rename " & _
                      current & " -> " & [next], e)
        End Try
      End If
    Next
  End Sub

  Private Shared Function Rotated_Logfile(ByVal i As Integer) As String
    ' The ".txt" match ignores case while the replacement is lowercase: "log.TXT" with 0 gives
    ' "log.0.txt".
    Rotated_Logfile = Regex.Replace(Logfile_Pathname, _
                                      "\.txt$", "." & i.ToString() & ".txt", _
                                      System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    ' Regex.Replace here insures no change if there wasn't a .txt at the end.
    ' In that case extend it.
    If Rotated_Logfile = Logfile_Pathname Then
      Rotated_Logfile = Logfile_Pathname & "." & i.ToString()
    End If
  End Function

  ''' <summary>
  ''' Every format-string overload here fills its arguments through this pass-through to
  ''' StringUtils.Format.
  ''' </summary>
  Friend Shared Function DoFormat(ByVal Format_String As String, ByVal ParamArray Args() As Object) As String
    Return StringUtils.Format(Format_String, Args)
  End Function

  Private Shared Function Prepend_Arg(ByVal arg0 As Object, ByVal args() As Object) As Object()
    ' A Nothing args array still yields a one-element array holding arg0.
    If args Is Nothing Then Return New Object() {arg0}
    ' An upper bound of args.Length gives one more slot than args has: arg0 "a" with args {1, 2}
    ' gives {"a", 1, 2}.
    Dim all_args(args.Length) As Object
    all_args(0) = arg0
    args.CopyTo(all_args, 1)
    Return all_args
  End Function

  Private Sub Do_Heartbeat(ByVal ID As Object)
    If IsDebugEnabled And Do_Heartbeats And Global_Do_Heartbeats Then
      Dim scolonID As String = ""
      If Not ID Is Nothing Then scolonID = ID.ToString & " "
      ' Frame 0 is this method and frame 1 is Heartbeat, so frame 2 is the method that called
      ' Heartbeat. StackTrace(True) loads file data; without debug symbols the line number reads
      ' 0.
      Dim Frame As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace(True).GetFrame(2)
      ' An ID of "loop" gives "heartbeat loop @ line" and Nothing gives "heartbeat @ line". Then
      ' come the line number, right-aligned in five characters, and the type and method joined by
      ' "::".
      Me.Debug("heartbeat {0}@ line {1,5} in {2}::{3}", _
          scolonID, _
          Frame.GetFileLineNumber, _
          Frame.GetMethod.DeclaringType.FullName, _
          Frame.GetMethod.Name)
      Frame = Nothing
    End If
  End Sub

  ' ------------------- API below here -----------------------------

  Public Sub Debug(ByVal message As Object)
    ' The level methods below only fix the level and forward to the matching Log overload, so
    ' filtering and formatting stay in Real_Log.
    Me.Log(LogLevel.DEBUG, message)
  End Sub

  Public Sub Debug(ByVal e As Exception, ByVal message As Object)
    Me.Log(LogLevel.DEBUG, e, message)
  End Sub

  Public Sub Debug(ByVal format As String, _
                   ByVal ParamArray args() As Object)
    Me.Log(LogLevel.DEBUG, format, args)
  End Sub

  Public Sub Debug(ByVal e As Exception, ByVal format As String, _
                   ByVal ParamArray args() As Object)
    Me.Log(LogLevel.DEBUG, e, format, args)
  End Sub

  ''' <summary>
  ''' Each G-prefixed method does the same through Global_Logger.
  ''' </summary>
  Public Shared Sub GDebug(ByVal message As Object)
    Global_Logger.Log(LogLevel.DEBUG, message)
  End Sub

  Public Shared Sub GDebug(ByVal e As Exception, ByVal message As Object)
    Global_Logger.Log(LogLevel.DEBUG, e, message)
  End Sub

  Public Shared Sub GDebug(ByVal format As String, ByVal ParamArray args() As Object)
    Global_Logger.Log(LogLevel.DEBUG, format, args)
  End Sub

  ''' <summary>
  ''' This overload needs at least one format argument; Prepend_Arg joins arg0 and the rest into one
  ''' array for Log.
  ''' </summary>
  Public Shared Sub GDebug(ByVal e As Exception, ByVal format As String, ByVal arg0 As Object, _
                           ByVal ParamArray args() As Object)
    Global_Logger.Log(LogLevel.DEBUG, e, format, Prepend_Arg(arg0, args))
  End Sub

  Public Sub Info(ByVal message As Object)
    Me.Log(LogLevel.INFO, message)
  End Sub

  Public Sub Info(ByVal e As Exception, ByVal message As Object)
    Me.Log(LogLevel.INFO, e, message)
  End Sub

  Public Sub Info(ByVal format As String, _
                  ByVal ParamArray args() As Object)
    Me.Log(LogLevel.INFO, format, args)
  End Sub

  Public Sub Info(ByVal e As Exception, ByVal format As String, _
                  ByVal ParamArray args() As Object)
    Me.Log(LogLevel.INFO, e, format, args)
  End Sub

  Public Shared Sub GInfo(ByVal message As Object)
    Global_Logger.Log(LogLevel.INFO, message)
  End Sub

  Public Shared Sub GInfo(ByVal e As Exception, ByVal message As Object)
    Global_Logger.Log(LogLevel.INFO, e, message)
  End Sub

  Public Shared Sub GInfo(ByVal format As String, _
                          ByVal ParamArray args() As Object)
    Global_Logger.Log(LogLevel.INFO, format, args)
  End Sub

  Public Shared Sub GInfo(ByVal e As Exception, ByVal format As String, _
                          ByVal arg0 As Object, ByVal ParamArray args() As Object)
    ' Same joining of arg0 and args as GDebug, logged at INFO.
    Global_Logger.Log(LogLevel.INFO, e, format, Prepend_Arg(arg0, args))
  End Sub

  Public Sub Warn(ByVal message As Object)
    Me.Log(LogLevel.WARN, message)
  End Sub

  Public Sub Warn(ByVal e As Exception, ByVal message As Object)
    Me.Log(LogLevel.WARN, e, message)
  End Sub

  Public Sub Warn(ByVal format As String, _
                  ByVal ParamArray args() As Object)
    Me.Log(LogLevel.WARN, format, args)
  End Sub

  Public Sub Warn(ByVal e As Exception, ByVal format As String, _
                  ByVal ParamArray args() As Object)
    Me.Log(LogLevel.WARN, e, format, args)
  End Sub

  Public Shared Sub GWarn(ByVal message As Object)
    Global_Logger.Log(LogLevel.WARN, message)
  End Sub

  Public Shared Sub GWarn(ByVal e As Exception, ByVal message As Object)
    Global_Logger.Log(LogLevel.WARN, e, message)
  End Sub

  Public Shared Sub GWarn(ByVal format As String, _
                          ByVal ParamArray args() As Object)
    Global_Logger.Log(LogLevel.WARN, format, args)
  End Sub

  Public Shared Sub GWarn(ByVal e As Exception, ByVal format As String, _
                          ByVal arg0 As Object, ByVal ParamArray args() As Object)
    ' Same joining as GDebug, logged at WARN.
    Global_Logger.Log(LogLevel.WARN, e, format, Prepend_Arg(arg0, args))
  End Sub

  Public Sub [Error](ByVal message As Object)
    Me.Log(LogLevel.ERROR, message)
  End Sub

  Public Sub [Error](ByVal e As Exception, ByVal message As Object)
    Me.Log(LogLevel.ERROR, e, message)
  End Sub

  Public Sub [Error](ByVal format As String, _
                     ByVal ParamArray args() As Object)
    Me.Log(LogLevel.ERROR, format, args)
  End Sub

  Public Sub [Error](ByVal e As Exception, ByVal format As String, _
                     ByVal ParamArray args() As Object)
    Me.Log(LogLevel.ERROR, e, format, args)
  End Sub

  Public Shared Sub GError(ByVal message As Object)
    Global_Logger.Log(LogLevel.ERROR, message)
  End Sub

  Public Shared Sub GError(ByVal e As Exception, ByVal message As Object)
    Global_Logger.Log(LogLevel.ERROR, e, message)
  End Sub

  Public Shared Sub GError(ByVal format As String, _
                           ByVal ParamArray args() As Object)
    Global_Logger.Log(LogLevel.ERROR, format, args)
  End Sub

  Public Shared Sub GError(ByVal e As Exception, ByVal format As String, _
                           ByVal arg0 As Object, ByVal ParamArray args() As Object)
    ' Same joining as GDebug, logged at ERROR.
    Global_Logger.Log(LogLevel.ERROR, e, format, Prepend_Arg(arg0, args))
  End Sub

  Public Sub Fatal(ByVal message As Object)
    Me.Log(LogLevel.FATAL, message)
  End Sub

  Public Sub Fatal(ByVal e As Exception, ByVal message As Object)
    Me.Log(LogLevel.FATAL, e, message)
  End Sub

  Public Sub Fatal(ByVal format As String, _
                   ByVal ParamArray args() As Object)
    Me.Log(LogLevel.FATAL, format, args)
  End Sub

  Public Sub Fatal(ByVal e As Exception, ByVal format As String, _
                   ByVal ParamArray args() As Object)
    Me.Log(LogLevel.FATAL, e, format, args)
  End Sub

  Public Shared Sub GFatal(ByVal message As Object)
    Global_Logger.Log(LogLevel.FATAL, message)
  End Sub

  Public Shared Sub GFatal(ByVal e As Exception, ByVal message As Object)
    Global_Logger.Log(LogLevel.FATAL, e, message)
  End Sub

  Public Shared Sub GFatal(ByVal format As String, _
                           ByVal ParamArray args() As Object)
    Global_Logger.Log(LogLevel.FATAL, format, args)
  End Sub

  Public Shared Sub GFatal(ByVal e As Exception, ByVal format As String, _
                           ByVal arg0 As Object, ByVal ParamArray args() As Object)
    ' Same joining as GDebug, logged at FATAL. Like every path here, it still has to pass
    ' Global_Log_Level to be written.
    Global_Logger.Log(LogLevel.FATAL, e, format, Prepend_Arg(arg0, args))
  End Sub

End Class
