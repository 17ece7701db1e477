' Runs an external command as a child process, either directly on Windows, through a Cygwin bash
' script, or through a bash script that runs it over SSH, and reports its output line by line
' through events. CommandRunner builds the start info, launches the process and hands it to
' CommandOutputThreadManager, which starts one reader thread for standard output and one for
' standard error. Each reader raises a line event, marshalled onto Any_Form's thread when needed,
' that CommandRunner optionally buffers and re-raises. When the last reader ends, or on cancel or
' read error, the runner sets its final status, stamps the end time and kills and releases the
' process. In foreground mode Run waits for that final status before returning.
Imports System.Threading
Imports System.Diagnostics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class CommandRunner
	Public Event OnStdout(ByVal Sender As CommandRunner, ByVal Line As String)
	Public Event OnStderr(ByVal Sender As CommandRunner, ByVal Line As String)
	Public Event OnError(ByVal Sender As CommandRunner, ByVal ex As Exception)
	Public Event OnCancelled(ByVal Sender As CommandRunner)
	Public Event OnDone(ByVal Sender As CommandRunner)

	Public Any_Form As Form
	''' <summary>
	''' When True, Run creates fresh StringBuilders and the output handlers append every line plus a
	''' newline; the Stdout and Stderr properties read these buffers.
	''' </summary>
	Public Buffer_Output As Boolean = False  '  16-Sep-2014
	''' <summary>
	''' Takes effect only with Buffer_Output: stderr lines then go into the stdout buffer in arrival
	''' order, and OnStderr is still raised for them.
	''' </summary>
	Public Redirect_Stderr_To_Stdout As Boolean = False  '  16-Sep-2014
	Public Enum RunWithin
		Cygwin
		CygwinViaSSH
		Windows
	End Enum
	Public Run_Within As RunWithin = RunWithin.Windows
	''' <summary>
	''' Bash executable for both Cygwin modes; it receives the path of a temporary script file as
	''' its only argument.
	''' </summary>
	Public Cygwin_Bash_Path As String = "\\buildhost.example\ELBETEC1\Server\Cygwin\bin\bash.exe"
	Private Shared Log As New Logger
	Private _Start_Time As Date
	Private _End_Time As Date
	Public Enum CommandStatus
		NotStarted
		Running
		Cancelled
		Exception
		Completed
	End Enum
	Private _Status As CommandStatus = CommandStatus.NotStarted
	Private _Exit_Code As Integer
	Private _Run_Mode As RunMode
	Public Enum RunMode
		Foreground
		Background
	End Enum
	Private WithEvents Output_Thread_Mgr As New CommandOutputThreadManager
	Private Last_Exception As Exception

	Private Proc As Process
	Private Stdout_Buffer As StringBuilder
	Private Stderr_Buffer As StringBuilder
	Public ReadOnly Property Stdout As String
		Get
			Return Stdout_Buffer.ToString
		End Get
	End Property
	Public ReadOnly Property Stderr As String
		Get
			Return Stderr_Buffer.ToString
		End Get
	End Property
	Public ReadOnly Property Start_Time As DateTime
		Get
			Return _Start_Time
		End Get
	End Property
	Public ReadOnly Property End_Time As DateTime
		Get
			If Is_Running Then
				Throw New ApplicationException("End_Time not available while command is running")
			Else
				Return _End_Time
			End If
		End Get
	End Property
	''' <summary>
	''' While running, measures from the start to now; afterwards, from the start to the end time
	''' stamped by Finished.
	''' </summary>
	Public ReadOnly Property Elapsed As TimeSpan
		Get
			If Is_Running Then
				Return Now.Subtract(Start_Time)
			Else
				Return End_Time.Subtract(Start_Time)
			End If
		End Get
	End Property
	Public ReadOnly Property Is_Running As Boolean
		Get
			Return Status = CommandStatus.Running
		End Get
	End Property
	Public ReadOnly Property Status As CommandStatus
		Get
			Return _Status
		End Get
	End Property

	''' <summary>
	''' Available only after a normal completion; cancelled, failed or never-run commands throw.
	''' </summary>
	Public ReadOnly Property Exit_Code As Integer
		Get
			If Status = CommandStatus.Completed Then
				Return _Exit_Code
			Else
				Throw New ApplicationException("command has not finished or there was a fatal error while trying to run it")
			End If
		End Get
	End Property

	Public ReadOnly Property Run_Mode As RunMode
		Get
			Return _Run_Mode
		End Get
	End Property

	Public Class CommandInfo
		Public Command As String
		Public Arguments As String
	End Class
	Public Sub Run(ByVal Command_Info As CommandInfo, ByVal Run_Mode As RunMode)
		_Status = CommandStatus.Running
		_Run_Mode = Run_Mode

		If Buffer_Output Then
			Stdout_Buffer = New StringBuilder
			Stderr_Buffer = New StringBuilder
		End If

		Dim Ci As CommandInfo = Command_Info

		Dim PSI = New System.Diagnostics.ProcessStartInfo()
		PSI.CreateNoWindow = True
		' All three streams are redirected so the reader threads can consume output, and
		' UseShellExecute must be False for redirection to be allowed.
		PSI.RedirectStandardError = True
		PSI.RedirectStandardInput = True
		PSI.RedirectStandardOutput = True
		PSI.UseShellExecute = False

		Dim Any_Msg_About_The_Command As String
		If Run_Within = RunWithin.CygwinViaSSH Then
			' The script copies the shared key into a private temp file created under umask 077
			' and set to mode 600, since ssh refuses keys others can read. The trap removes the
			' file when the script exits, and the command runs remotely after the login profile is
			' sourced.
			PSI.FileName = Cygwin_Bash_Path
			' Command and arguments sit inside one single-quoted remote string, so each ' becomes
			' '"'"' (close the quote, add a double-quoted quote, reopen it); it's turns into
			' it'"'"'s, which the remote shell reads back as it's.
			Dim Tmp_Script_Fname_With_Command = FileUtils.Write_To_Tmpfile("ls -l /usr/local/elbetec; " & _
				"K=$(umask 077; mktemp /tmp/aspnet_id_rsa.XXXXXX) || exit 1; trap 'rm -f ""$K""' EXIT; " & _
				"cp /usr/local/elbetec/ssh-id-generic/id_rsa ""$K""; chmod 600 ""$K""; " & _
				"ssh -q -i ""$K"" appuser@buildhost.example '. .bash_login; " & _
				Regex.Replace(Ci.Command & " " & Ci.Arguments, "'", "'""'""'") & "'")
			PSI.Arguments = Tmp_Script_Fname_With_Command
			Any_Msg_About_The_Command = StringUtils.Format("running this script:\n\n{}\n\nas an argument to {}", Tmp_Script_Fname_With_Command, PSI.FileName)
		ElseIf Run_Within = RunWithin.Cygwin Then
			' The login profile is sourced first so the command sees that user's environment;
			' command and arguments are joined with one space and are not quoted.
			Dim Tmp_Script_Fname_With_Command As String = FileUtils.Write_To_Tmpfile(". ~/.bash_login; " & Ci.Command & " " & Ci.Arguments)
			PSI.FileName = Cygwin_Bash_Path
			PSI.Arguments = Tmp_Script_Fname_With_Command
			Any_Msg_About_The_Command = StringUtils.Format("running this script:\n\n{}\n\nas an argument to {}", Tmp_Script_Fname_With_Command, PSI.FileName)
		Else
			' On Windows the executable and argument string are passed to the process unchanged.
			PSI.FileName = Ci.Command
			PSI.Arguments = Ci.Arguments
			Any_Msg_About_The_Command = StringUtils.Format("running {} with arguments {}", PSI.FileName, PSI.Arguments)
		End If

		Try
			Log.Info(Any_Msg_About_The_Command)
			_Start_Time = Now()
			Proc = Process.Start(PSI)
		Catch ex As Threading.ThreadAbortException
			Throw ex
		Catch ex As Exception
			Throw New ApplicationException("error launching the command " & Ci.Command & "; the underlying method to run this was " & Any_Msg_About_The_Command, ex)
		End Try

		Ci = Nothing

		' Monitor starts both reader threads; the form gives their events a thread to be raised
		' on.
		Output_Thread_Mgr.Any_Form = Me.Any_Form
		Output_Thread_Mgr.Monitor(Proc)

		' The loop pumps messages every 50 ms so that line and status events marshalled onto
		' Any_Form's thread can run; the status only leaves Running through those handlers.
		If Run_Mode = RunMode.Foreground Then
			Do Until Is_Running = False
				Application.DoEvents()
				Thread.Sleep(50)
			Loop
			' Only a read error is rethrown; cancellation and completion return normally, so
			' callers check Status or Exit_Code.
			If Status = CommandStatus.Exception Then	'  19-Aug-2017 15:42:20
				Throw Last_Exception
			End If
		End If
	End Sub

	''' <summary>
	''' Each argument is wrapped in double quotes and joined by spaces: {"a b", "c"} becomes "a b"
	''' "c". An empty array gives an empty argument string.
	''' </summary>
	Public Sub Run(ByVal Command As String, ByVal Arguments() As String, ByVal Run_Mode As Elbetec.CommandRunner.RunMode)
		If Arguments.Length > 0 Then
			Run(Command, """" & String.Join(""" """, Arguments) & """", Run_Mode)
		Else
			Run(Command, "", Run_Mode)
		End If
	End Sub

	Public Sub Run(ByVal Command As String, ByVal Arguments As String, ByVal Run_Mode As Elbetec.CommandRunner.RunMode)
		Dim CI As New CommandInfo
		CI.Command = Command
		CI.Arguments = Arguments
		Run(CI, Run_Mode)
	End Sub

	Public Sub Cancel()
		If Is_Running Then
			' The readers are aborted before the kill: a kill first ends their pipes, and a reader
			' that has already left its read loop swallows the abort, so neither OnDone nor
			' OnCancelled would come.
			Output_Thread_Mgr.Cancel_All()
			Try
				' Kill can fail if the process exits between the check and the call, or once
				' OnCancelled has finished it.
				Proc.Kill()
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Raised as each reader thread ends. Only the call that leaves no active readers completes the
	''' command, and the Is_Running check stops a later call, after a cancel or error, from
	''' overwriting the final status.
	''' </summary>
	Private Sub Output_Thread_Mgr_OnDone(ByVal Sender As ThreadManager, ByVal e As ThreadManager.OnDoneEventArgs) Handles Output_Thread_Mgr.OnDone
		Log.Debug("Output_Thread_Mgr_OnDone {}, Num_Active_Threads={}", e.Thread_UID, Output_Thread_Mgr.Num_Active_Threads)
		If Is_Running And Output_Thread_Mgr.Num_Active_Threads = 0 Then
			_Status = CommandStatus.Completed
			' Read the exit code before Finished sets Proc to Nothing. Both pipes can reach end of
			' stream before the process has been reaped, so wait for its exit first.
			Proc.WaitForExit()
			_Exit_Code = Proc.ExitCode
			Finished()
			RaiseEvent OnDone(Me)
		End If
	End Sub

	Private Sub Output_Thread_Mgr_OnCancelled(ByVal Sender As ThreadManager, ByVal e As ThreadManager.OnCancelledEventArgs) Handles Output_Thread_Mgr.OnCancelled
		If Is_Running Then
			_Status = CommandStatus.Cancelled
			Finished()
			RaiseEvent OnCancelled(Me)
		End If
	End Sub

	''' <summary>
	''' A failure on either stream ends the whole command even while the other stream is still being
	''' read, because Finished kills the process.
	''' </summary>
	Private Sub Output_Thread_Mgr_OnError(ByVal Sender As ThreadManager, ByVal e As ThreadManager.OnErrorEventArgs) Handles Output_Thread_Mgr.OnError
		If Is_Running Then
			_Status = CommandStatus.Exception
			Finished()
			RaiseEvent OnError(Me, e.Exception)
			Last_Exception = e.Exception
		End If
	End Sub

	Private Sub Output_Thread_Mgr_OnStderr(ByVal e As CommandOutputThreadManager.OnOutputEventArgs) Handles Output_Thread_Mgr.OnStderr
		If Buffer_Output Then
			If Redirect_Stderr_To_Stdout Then
				' Both reader threads append to Stdout_Buffer here, so each append takes its lock.
				SyncLock Stdout_Buffer
					Stdout_Buffer.Append(e.Line & Environment.NewLine)
				End SyncLock
			Else
				' Only the stderr reader appends to Stderr_Buffer, so this branch takes no lock.
				Stderr_Buffer.Append(e.Line & Environment.NewLine)
			End If
		End If
		RaiseEvent OnStderr(Me, e.Line)
	End Sub

	Private Sub Output_Thread_Mgr_OnStdout(ByVal e As CommandOutputThreadManager.OnOutputEventArgs) Handles Output_Thread_Mgr.OnStdout
		If Buffer_Output Then
			SyncLock Stdout_Buffer
				Stdout_Buffer.Append(e.Line & Environment.NewLine)
			End SyncLock
		End If
		RaiseEvent OnStdout(Me, e.Line)
	End Sub

	''' <summary>
	''' Common end for every outcome: stamps the end time, kills the process if it is still alive
	''' (errors are ignored, since it has usually exited) and drops the reference.
	''' </summary>
	Private Sub Finished()
		_End_Time = Now()
		Try
			Proc.Kill()
		Catch ex As Exception
		End Try
		Proc = Nothing
	End Sub

End Class

''' <summary>
''' Reads one stream of a process on each of its threads and re-raises every line as an event.
''' </summary>
Friend Class CommandOutputThreadManager
	Inherits ThreadManager

	Public Event OnStdout(ByVal e As OnOutputEventArgs)
	Public Event OnStderr(ByVal e As OnOutputEventArgs)
	Private Shared Log As New Logger
	''' <summary>
	''' Set by a reader once it sees the process has exited; CommandRunner reads the code from the
	''' process itself instead.
	''' </summary>
	Public Exit_Code As Integer
	Public Class OnOutputEventArgs
		Inherits BaseEvent
		Public Line As String
	End Class

	''' <summary>
	''' Per-thread state that tells a reader which process to read and which of its streams to take.
	''' </summary>
	Private Class MyThreadState
		Inherits ThreadState
		Public Proc As Process  '  21-Jul-2012 12:26:20
		Public Mode As Mode
	End Class
	Private Enum Mode
		Stderr
		Stdout
	End Enum

	Public Sub Monitor(ByVal proc As Process)  '  21-Jul-2012 12:28:13
		' The readers wait until both are registered: a reader that finished alone would otherwise
		' count as the last one and complete the command before the other stream was read.
		Both_Started.Reset()
		Dim State As New MyThreadState
		State.Proc = proc
		State.Mode = Mode.Stdout
		Start(State)

		State = New MyThreadState
		State.Proc = proc
		State.Mode = Mode.Stderr
		Start(State)
		Both_Started.Set()
	End Sub
	Private Both_Started As New ManualResetEvent(False)

	''' <summary>
	''' Runs on each reader thread: it picks its stream from the thread state, then reads line by
	''' line until ReadLine returns Nothing at end of stream, raising each line as it arrives.
	''' </summary>
	Protected Overrides Sub Worker()
		Both_Started.WaitOne()
		Dim proc As Process = Thread_State().Proc
		Dim Output As System.IO.StreamReader
		If Thread_State().Mode = Mode.Stdout Then
			Output = proc.StandardOutput
		Else
			Output = proc.StandardError
		End If
		Try
			While True
				If proc IsNot Nothing AndAlso proc.HasExited Then
					' we will never be able to read another line
					Log.Debug("process has exited with code {} @ {}", proc.ExitCode, proc.ExitTime)
					Exit_Code = proc.ExitCode
				End If
				Dim Done_Reading_Pipe As Boolean = True
				If Output IsNot Nothing Then
					Dim Args As New OnOutputEventArgs
					Args.Line = Output.ReadLine()
					If Args.Line IsNot Nothing Then
						Raise_Output(Args)
						Done_Reading_Pipe = False
					End If
				End If
				If Done_Reading_Pipe Then
					'  19-Jul-2012 14:49:45
					'  20-Jul-2012 15:38:28
					Exit While
				End If
			End While
		Catch ex As ThreadAbortException
			Throw ex
		Catch ex As Exception
			' The read failure is wrapped with the stream's name and raised as OnError, which ends
			' the command.
			Raise_OnError(New ApplicationException("error reading standard " & IIf(Thread_State().Mode = Mode.Stdout, "output", "error").ToString, ex))
		End Try
	End Sub

	Private Sub Raise_Output(ByVal e As OnOutputEventArgs)
		If Thread_State().Mode = Mode.Stdout Then
			Raise_OnStdout(e)
		Else
			Raise_OnStderr(e)
		End If
	End Sub

	'  01-May-2014 16:20:01
	Private Shadows Function Thread_State() As MyThreadState
		' The base class keeps the state as ThreadState; this narrows it to the MyThreadState that
		' Monitor passed to Start.
		Return CType(MyBase.Thread_State(), MyThreadState)
	End Function

	Private Delegate Sub Delegate_Raise_OnOutput(ByVal e As OnOutputEventArgs)
	Private Sub Raise_OnStdout(ByVal e As Elbetec.CommandOutputThreadManager.OnOutputEventArgs)
		' On a worker thread the call re-enters itself on Any_Form's thread through Invoke, which
		' blocks the reader until the handler returns. On that thread the event is raised
		' directly.
		If InvokeRequired() Then
			Any_Form.Invoke(New Delegate_Raise_OnOutput(AddressOf Raise_OnStdout), e)
		Else
			RaiseEvent OnStdout(e)
		End If
	End Sub
	Private Sub Raise_OnStderr(ByVal e As Elbetec.CommandOutputThreadManager.OnOutputEventArgs)
		If InvokeRequired() Then
			Any_Form.Invoke(New Delegate_Raise_OnOutput(AddressOf Raise_OnStderr), e)
		Else
			RaiseEvent OnStderr(e)
		End If
	End Sub
End Class
