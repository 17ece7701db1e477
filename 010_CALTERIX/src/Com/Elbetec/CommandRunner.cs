using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace Com.Elbetec {

    /// <summary>
    /// This class provides a means to run a command asynchronously in the background.
    /// It's appropriate for the following scenarios:
    /// 
    /// 1. You want to launch the command and then check on its status periodically
    /// 2. You have a GUI application and you want to run the command in the background
    ///    and collect standard output or standard error. You don't want to clutter your
    ///    GUI application or make it harder to maintain, so this class spawns child
    ///    threads and converts thread events to CommandRunner events.
    /// 
    /// For scenario 1, call Run with RunMode.Background, and then check Is_Running.
    /// 
    /// For scenario 2, call Run with RunMode.Background (so that worker threads are
    /// used to read the command's standard output and standard error) and register
    /// an event handler for OnStdout, OnStderr, and OnDone. 
    /// 
    /// A worker thread is created for standard output and another one for standard
    /// error. Two threads are required in case the command only returns output to
    /// one or even both and because both read operations are synchronous in nature.
    /// 
    /// In your application that uses this class, you'll want to subclass this class
    /// and create event handler methods using WithEvents. Join the events as follows:
    /// 
    ///     Dim WithEvents MyRunner As CommandRunner = New CommandRunner
    ///     
    /// and
    /// 
    ///     Protected Sub CommandRunner_OnStderr(ByVal Line As String) _
    ///         Handles MyRunner.OnStderr
    ///         
    ///     Protected Sub CommandRunner_OnStdout(ByVal Line As String) _
    ///         Handles MyRunner.OnStdout
    ///         
    ///     Protected Sub CommandRunner_OnError(ByVal ex As Exception) _
    ///         Handles MyRunner.OnError
    ///         
    ///     Protected Sub CommandRunner_OnDone() _
    ///         Handles MyRunner.OnDone
    /// 
    /// </summary>
    public class CommandRunner {

        #region commandinfo
        /// <summary>
        /// A simple struct for the 2 fields that are required to run a command.
        /// </summary>
        public class CommandInfo {

            /// <summary>
            /// Command (without parameters)
            /// </summary>
            public string Command;

            /// <summary>
            /// The parameters to the command-line
            /// </summary>
            public string Arguments;
        }
        #endregion

        private static Logger Log = new Logger();

        // Events that this object raises
        public delegate void OnStdoutEventHandler(CommandRunner Sender, String Line);
        private OnStdoutEventHandler OnStdoutEvent;

        public delegate void OnStderrEventHandler(CommandRunner Sender, String Line);
        private OnStderrEventHandler OnStderrEvent;

        public delegate void OnErrorEventHandler(CommandRunner Sender, Exception ex);
        private OnErrorEventHandler OnErrorEvent;

        public delegate void OnCancelledEventHandler(CommandRunner Sender);
        private OnCancelledEventHandler OnCancelledEvent;

        public delegate void OnDoneEventHandler(CommandRunner Sender);
        private OnDoneEventHandler OnDoneEvent;

        /// <summary>
        /// Lock-free subscribe: the combined delegate is swapped in only if the field still holds
        /// the value that was read; otherwise the loop retries, so concurrent adds are not lost.
        /// </summary>
        public event OnStdoutEventHandler OnStdout {
            add {
                OnStdoutEventHandler oldHandler;
                OnStdoutEventHandler newHandler;
                do {
                    oldHandler = OnStdoutEvent;
                    newHandler = (OnStdoutEventHandler)System.Delegate.Combine(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnStdoutEvent, newHandler, oldHandler), oldHandler));
            }
            remove {
                OnStdoutEventHandler oldHandler;
                OnStdoutEventHandler newHandler;
                do {
                    oldHandler = OnStdoutEvent;
                    newHandler = (OnStdoutEventHandler)System.Delegate.Remove(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnStdoutEvent, newHandler, oldHandler), oldHandler));
            }
        }

        public event OnStderrEventHandler OnStderr {
            add {
                OnStderrEventHandler oldHandler;
                OnStderrEventHandler newHandler;
                do {
                    oldHandler = OnStderrEvent;
                    newHandler = (OnStderrEventHandler)System.Delegate.Combine(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnStderrEvent, newHandler, oldHandler), oldHandler));
            }
            remove {
                OnStderrEventHandler oldHandler;
                OnStderrEventHandler newHandler;
                do {
                    oldHandler = OnStderrEvent;
                    newHandler = (OnStderrEventHandler)System.Delegate.Remove(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnStderrEvent, newHandler, oldHandler), oldHandler));
            }
        }

        public event OnErrorEventHandler OnError {
            add {
                OnErrorEventHandler oldHandler;
                OnErrorEventHandler newHandler;
                do {
                    oldHandler = OnErrorEvent;
                    newHandler = (OnErrorEventHandler)System.Delegate.Combine(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnErrorEvent, newHandler, oldHandler), oldHandler));
            }
            remove {
                OnErrorEventHandler oldHandler;
                OnErrorEventHandler newHandler;
                do {
                    oldHandler = OnErrorEvent;
                    newHandler = (OnErrorEventHandler)System.Delegate.Remove(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnErrorEvent, newHandler, oldHandler), oldHandler));
            }
        }

        public event OnCancelledEventHandler OnCancelled {
            add {
                OnCancelledEventHandler oldHandler;
                OnCancelledEventHandler newHandler;
                do {
                    oldHandler = OnCancelledEvent;
                    newHandler = (OnCancelledEventHandler)System.Delegate.Combine(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnCancelledEvent, newHandler, oldHandler), oldHandler));
            }
            remove {
                OnCancelledEventHandler oldHandler;
                OnCancelledEventHandler newHandler;
                do {
                    oldHandler = OnCancelledEvent;
                    newHandler = (OnCancelledEventHandler)System.Delegate.Remove(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnCancelledEvent, newHandler, oldHandler), oldHandler));
            }
        }

        public event OnDoneEventHandler OnDone {
            add {
                OnDoneEventHandler oldHandler;
                OnDoneEventHandler newHandler;
                do {
                    oldHandler = OnDoneEvent;
                    newHandler = (OnDoneEventHandler)System.Delegate.Combine(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnDoneEvent, newHandler, oldHandler), oldHandler));
            }
            remove {
                OnDoneEventHandler oldHandler;
                OnDoneEventHandler newHandler;
                do {
                    oldHandler = OnDoneEvent;
                    newHandler = (OnDoneEventHandler)System.Delegate.Remove(oldHandler, value);
                } while (!System.Object.ReferenceEquals(System.Threading.Interlocked.CompareExchange(ref OnDoneEvent, newHandler, oldHandler), oldHandler));
            }
        }

        /// <summary>
        /// Any form in the GUI application that this module is running in.
        /// This is used internally to invoke events in the correct thread.
        /// </summary>
        public System.Windows.Forms.Form Any_Form;

        /// <summary>
        /// Whether or not to buffer output for later retrieval when the
        /// process is done.
        /// </summary>
        public bool Buffer_Output;

        /// <summary>
        /// Whether or not to redirect Stderr to the Stdout buffer when 
        /// Buffer_Output is true. If Buffer_Output is false, this has
        /// no significance.
        /// </summary>
        public bool Redirect_Stderr_To_Stdout;

        /// <summary>
        /// Where a command can be run
        /// </summary>
        public enum RunWithin {
            Cygwin,
            CygwinViaSSH,
            Windows,
        }

        /// <summary>
        /// Where to Run the command. 
        /// </summary>
        public RunWithin Run_Within = RunWithin.Windows;

        /// <summary>
        /// The absolute (UNC) path to the cygwin bash interpreter, if RunWithin is not Windows. This will
        /// generally be a UNC path, of the form:
        /// 
        ///     \\server_name\share_name\cygwin\bin\bash.exe
        /// 
        /// </summary>
        public string Cygwin_Bash_Path = @"\\winhost.example\ELBETEC1\Server\Cygwin\bin\bash.exe";

        // States of the CommandRunner object

        /// <summary>
        /// Statuses that a process can have
        /// </summary>
        public enum CommandStatus { 
            NotStarted,
            Running,
            Cancelled,
            Exception, 
            Completed, 
        }

        /// <summary>
        /// Status of the command
        /// </summary>
        private CommandStatus _Status = CommandStatus.NotStarted;

        /// <summary>
        /// The time that the command was started
        /// </summary>
        private System.DateTime _Start_Time;
        public System.DateTime Start_Time {
            get { return _Start_Time; }
        }

        /// <summary>
        /// The time that the command ended. Raises an exception if
        /// it hasn't ended.
        /// </summary>
        private System.DateTime _End_Time;
        public System.DateTime End_Time {
            get {
                // End_Time is only meaningful once the run has left the Running state; Elapsed
                // relies on this and uses the current time while running.
                if (Is_Running) {
                    throw new System.ApplicationException("End_Time not available while command is running");
                }
                return _End_Time;
            }
        }

        /// <summary>
        /// The elapsed time since starting if the process is still running, or the
        /// elapsed time from starting to ending if the process has already ended.
        /// </summary>
        public System.TimeSpan Elapsed {
            get {
                if (Is_Running) {
                    return Microsoft.VisualBasic.DateAndTime.Now.Subtract(Start_Time);
                }
                else {
                    return End_Time.Subtract(Start_Time);
                }
            }
        }

        /// <summary>
        /// Whether or not the command is still running
        /// </summary>
        public bool Is_Running {
            get {
                return Status == CommandStatus.Running;
            }
        }

        /// <summary>
        /// Status of the command
        /// </summary>
        public CommandStatus Status {
            get {
                return _Status;
            }
        }

        private int _Exit_Code;

        public int Exit_Code {
            get {

                // Exit_Code is available only after a normal completion; cancelled or failed runs
                // throw here.
                if (Status != CommandStatus.Completed) {
                    throw new System.ApplicationException("command has not finished or there was a fatal error while trying to run it");
                }
                 
                return _Exit_Code;

            }
        }

        /// <summary>
        /// Whether to just launch or launch and wait for completion
        /// </summary>
        public enum RunMode {
            /// <summary>
            /// Wait for completion
            /// </summary>
            Foreground, 

            /// <summary>
            /// Launch and return control right away
            /// </summary>
            Background, 
        }

        /// <summary>
        /// Whether to just launch or launch and wait for completion
        /// </summary>
        private RunMode _Run_Mode;
        public RunMode Run_Mode {
            get { return _Run_Mode; }
        }

        // Buffers for standard output and standard error ...
        private System.Text.StringBuilder Stdout_Buffer;
        private System.Text.StringBuilder Stderr_Buffer;

        public string Stdout {

            get { return Stdout_Buffer.ToString(); }

        }

        public string Stderr {

            get { return Stderr_Buffer.ToString(); }
        }

        // Control of the command
        private System.Exception Last_Exception;
        private Process Proc;

        /// <summary>
        /// So we can receive and convert events from standard out or standard error
        /// when run asynchronously in the background.
        /// </summary>
        private CommandOutputThreadManager _Output_Thread_Mgr;
        private CommandOutputThreadManager Output_Thread_Mgr {
            get { return _Output_Thread_Mgr; }
            // Synchronized so that concurrent assignments cannot leave handlers attached to two
            // managers. Handlers are removed from the old manager before being added to the new
            // one, so events are never delivered twice. New delegates compare equal to the old
            // ones because delegate equality is by target and method.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { 
                var Output_OnDone = new ThreadManager.OnDoneEventHandler(this.Output_Thread_Mgr_OnDone);
                var Output_OnCancelled = new ThreadManager.OnCancelledEventHandler(this.Output_Thread_Mgr_OnCancelled);
                var Output_OnError = new ThreadManager.OnErrorEventHandler(this.Output_Thread_Mgr_OnError);
                var Output_OnStderr = new CommandOutputThreadManager.OnStderrEventHandler(this.Output_Thread_Mgr_OnStderr);
                var Output_OnStdout = new CommandOutputThreadManager.OnStdoutEventHandler(this.Output_Thread_Mgr_OnStdout);

                var TRG = this._Output_Thread_Mgr;
                
                if (TRG is object) {
                    TRG.OnDone -= Output_OnDone;
                    TRG.OnCancelled -= Output_OnCancelled;
                    TRG.OnError -= Output_OnError;
                    TRG.OnStderr -= Output_OnStderr;
                    TRG.OnStdout -= Output_OnStdout;
                }

                this._Output_Thread_Mgr = value;
                TRG = this._Output_Thread_Mgr;

                if (TRG is object) {
                    TRG.OnDone += Output_OnDone;
                    TRG.OnCancelled += Output_OnCancelled;
                    TRG.OnError += Output_OnError;
                    TRG.OnStderr += Output_OnStderr;
                    TRG.OnStdout += Output_OnStdout;
                } 
            }
        }

        public CommandRunner() {
            Output_Thread_Mgr = new CommandOutputThreadManager();
        }

        /// <summary>
        /// Runs the command.
        /// </summary>
        public void Run(CommandInfo Command_Info, RunMode Run_Mode) {

            //--- NOTE --- keep track of the status
            _Status = CommandStatus.Running;

            //--- NOTE --- keep track of the mode
            this._Run_Mode = Run_Mode;

            //--- NOTE --- set up the output buffers if we need to
            if (Buffer_Output) {
                // Fresh buffers are made only when Buffer_Output is true. Read Stdout and Stderr
                // only after a run with Buffer_Output set; otherwise they hold whatever a previous
                // run left.
                Stdout_Buffer = new StringBuilder();
                Stderr_Buffer = new StringBuilder();
            }

            //--- NOTE --- extract the command information so that we can modify it if we need to
            var Info = Command_Info;

            //--- NOTE --- set up the start information for the process
            var start_info = new ProcessStartInfo();
                start_info.CreateNoWindow = true;
                start_info.RedirectStandardError = true;
                start_info.RedirectStandardInput = true;
                start_info.RedirectStandardOutput = true;
                start_info.UseShellExecute = false;

            //--- NOTE --- we need to modify the Command or its argument(s) for Cygwin but not
            //--- NOTE --- else-how.
            String template1;
            String ss;
            if (Run_Within == RunWithin.CygwinViaSSH) {

                start_info.FileName = Cygwin_Bash_Path;
                // Every single quote in the command is replaced by '"'"' so the command can sit
                // inside the single-quoted remote string: it closes the quote, adds a
                // double-quoted quote, then reopens. For example, echo it's becomes echo it'"'"'s.
                template1 = "ls -l /usr/local/elbetec; K=$(umask 077; mktemp /tmp/aspnet_id_rsa.XXXXXX) || exit 1; trap 'rm -f \"$K\"' EXIT; cp /usr/local/elbetec/ssh-id-generic/id_rsa \"$K\"; chmod 600 \"$K\"; ssh -q -i \"$K\" builduser@winhost.example '. .bash_login; " + System.Text.RegularExpressions.Regex.Replace(Info.Command + " " + Info.Arguments, @"'", @"'""'""'") + "'";
                // The script is written to a temporary file and only its path is passed to bash,
                // so the script text never has to be quoted as a bash argument.
                template1 = FileUtils.Write_To_Tmpfile(template1);

                start_info.Arguments = template1;
                ss = StringUtils.Format("running this script:\\n\\n{}\\n\\nas an argument to {}", template1, start_info.FileName);


            }
            else if (Run_Within == RunWithin.Cygwin) {

                // The login profile is sourced first so the command sees the shell's usual
                // environment; the script goes through a temporary file here too.
                template1 = FileUtils.Write_To_Tmpfile(". ~/.bash_login; " + Info.Command + " " + Info.Arguments);
                start_info.FileName = Cygwin_Bash_Path;
                start_info.Arguments = template1;
                ss = StringUtils.Format("running this script:\\n\\n{}\\n\\nas an argument to {}", template1, start_info.FileName);

            }
            else {

                start_info.FileName = Info.Command;
                start_info.Arguments = Info.Arguments;
                ss = StringUtils.Format("running {} with arguments {}", start_info.FileName, start_info.Arguments);

            }

            //--- NOTE --- launch the process as configured
            try {
                Log.Info(ss);
                _Start_Time = DateAndTime.Now;
                Proc = Process.Start(start_info);
            }
            catch (ThreadAbortException) {
                throw;
            }
            catch (Exception ex) {
                throw new System.ApplicationException("error launching the command " + Info.Command + "; the underlying method to run this was " + ss, ex);
            }

            //--- NOTE --- as long as we've made it here without exception, spawn worker threads to
            //--- NOTE --- monitor standard output and standard error
            Output_Thread_Mgr.Any_Form = Any_Form;
            Output_Thread_Mgr.Monitor(Proc);

            //--- NOTE --- decide whether or not to return after we've launched the process
            if ((Run_Mode == RunMode.Foreground)) {

                //--- NOTE --- wait until we've exited as either cancelled, exception, or completed.
                while (true) {

                    //--- NOTE --- as long as we've not terminated as cancelled, exception, or completed,
                    //--- NOTE --- allow the system to process events
                    if (!Is_Running) 
                    {
                        break;
                    }

                    // Process events
                    Application.DoEvents();

                    // Give processor time to other threads ...
                    System.Threading.Thread.Sleep(50);

                }

                //--- NOTE --- another thread has let us know there was an exception,
                //--- NOTE --- so we need to throw it in this thread as well.
                if (Status == CommandStatus.Exception) {
                    throw Last_Exception;
                }

            }

        }

        /// <summary>
        /// Runs the command, but when only the path of the command to run and the
        /// arguments are provided as unary strings
        /// </summary>
        public void Run(String Command, String[] Arguments, RunMode Run_Mode) {

            //--- NOTE --- if there exist arguments in the array, then build the command with them ...
            if (Arguments.Length > 0) {

                // Each argument is wrapped in double quotes and joined by spaces: ["a b", "c"]
                // becomes "a b" "c".
                Run(Command, "\"" + string.Join("\" \"", Arguments) + "\"", Run_Mode);

                //--- NOTE --- if there are no arguments in the array, then only pass the command ...
            }
            else {

                Run(Command, "", Run_Mode);

            }

        }

        /// <summary>
        /// Runs the command, but when only the path of the command to run and the
        /// arguments are provided as unary strings
        /// </summary>
        public void Run(String Command, String Arguments, RunMode Run_Mode) {

            //--- NOTE --- setup the command and the arguments
            CommandInfo Command_Info = new CommandInfo();
                Command_Info.Command = Command;
                Command_Info.Arguments = Arguments;

            //--- NOTE --- run the command now
            Run(Command_Info, Run_Mode);
        }

        /// <summary>
        /// This method is unintelligent. It just cancels both threads.
        /// </summary>
        public void Cancel() {

            //--- NOTE --- only cancel if possible ...
            if (Is_Running)
            {

                try
                {
                    // Kill throws if the process has already exited; that case is ignored because
                    // the readers will still finish.
                    Proc.Kill();
                }
                catch (Exception)
                {
                }

                // Cancelling the reader threads is what leads to OnCancelled; Kill alone only ends
                // the process.
                Output_Thread_Mgr.Cancel_All();

            }

        }

        /// <summary>
        /// This method receives an OnDone event from the worker thread and generates
        /// its own OnDone event for this CommandRunner in case the program that instantiated
        /// CommandRunner is listening for it. For proper synchronization, this will only
        /// call the OnDone event for the CommandRunner if the output thread manager is no
        /// longer running.
        /// </summary>
        private void Output_Thread_Mgr_OnDone(ThreadManager Sender, ThreadManager.OnDoneEventArgs e) {
            //--- NOTE --- we only record that we're done (and hence everything is Completed) if we get an event
            //--- NOTE --- from each of standard out and standard error. This works okay as a check that the
            //--- NOTE --- process hasn't died and that we have in fact finished; however, it doesn't protect us
            //--- NOTE --- from the situation where this event is raised twice, once for standard out and once for
            //--- NOTE --- standard error because of some coding error in the derived class used by the client
            //--- NOTE --- of this class ...
            Log.Debug("Output_Thread_Mgr_OnDone {}, Num_Active_Threads={}", e.Thread_UID, Output_Thread_Mgr.Num_Active_Threads);
             
            // Completion needs both the stdout and the stderr reader threads to have finished
            // (zero active threads). The Is_Running check means a repeated done event after the
            // status has changed does nothing.
            if ((Is_Running) & (Output_Thread_Mgr.Num_Active_Threads == 0)) {

                //--- NOTE --- record when we finished 
                _Status = CommandStatus.Completed;

                //--- NOTE --- record the exit code when we finished, which might cause us to throw an exception if we don't have it, which
                //--- NOTE --- we shouldn't
                _Exit_Code = Proc.ExitCode;

                //--- NOTE --- get rid of the Process, since we might get Access Denied in some cases when we try to read the
                //--- NOTE --- standard output or standard error of the process after it exits
                Finished();

                //--- NOTE --- call the OnDone event of our parent class
                if (OnDoneEvent is object)
                    OnDoneEvent(this);

            }

        }

        private void Output_Thread_Mgr_OnCancelled(ThreadManager Sender, ThreadManager.OnCancelledEventArgs e) {
            //--- NOTE --- do we need to protect ourselves from the thread managers raising the exact same 
            //--- NOTE --- event multiple times, e.g. if the stdout thread manager throws and exception, which
            //--- NOTE --- some programmer has coded to say "cancel stderr too" ...
            if (Is_Running) {

                //--- NOTE --- record that we're done 
                _Status = CommandStatus.Cancelled;

                //--- NOTE --- get rid of the process
                Finished();

                //--- NOTE --- call the OnCancelled event of our parent class
                if (OnCancelledEvent is object) {
                    OnCancelledEvent(this);
                }

            }

        }

        private void Output_Thread_Mgr_OnError(ThreadManager Sender, ThreadManager.OnErrorEventArgs e) {
            //--- NOTE --- do we need to protect ourselves from the thread managers raising the exact same 
            //--- NOTE --- event multiple times, e.g. if the stdout thread manager throws and exception, which
            //--- NOTE --- some programmer has coded to say "cancel stderr too".
            if (Is_Running) {

                //--- NOTE --- record that we're done 
                _Status = CommandStatus.Exception;

                //--- NOTE --- get rid of the process
                Finished();

                //--- NOTE --- call the OnError event of our parent class
                if (OnErrorEvent is object)
                    OnErrorEvent(this, e.Exception);

                //--- NOTE --- record the exception in case the parameter event method returns and control
                //--- NOTE --- is back in the main thread ... we need this because when an exception is
                //--- NOTE --- raised in a worker thread it won't propagate up the main thread, so that
                //--- NOTE --- if this event handler isn't implemented, we still want to be able to
                //--- NOTE --- see what the problem was after we're done waiting for the process run via Foreground
                Last_Exception = e.Exception;

            }

        }

        /// <summary>
        /// We receive a GUI-Thread-Okay event, convert it, and notify below another GUI-Thread-Okay event.
        /// </summary>
        private void Output_Thread_Mgr_OnStderr(CommandOutputThreadManager.OnOutputEventArgs e) {

            //--- NOTE --- store it in a buffer if the client code says that it wants to do that
            if (Buffer_Output) 
            {

                //--- NOTE --- fish out the line that we got as an event and put it into the right stringbuilder buffer,
                //--- NOTE --- depending on whether or not the client user wants to collect Stderr or redirect it into
                //--- NOTE --- Stdout
                if (Redirect_Stderr_To_Stdout) 
                {
                    // Lines arrive without their terminator, so one is appended here. Both reader
                    // threads append to Stdout_Buffer, so each append takes its lock.
                    lock (Stdout_Buffer) Stdout_Buffer.Append(e.Line + Environment.NewLine);
                }
                else 
                {
                    Stderr_Buffer.Append(e.Line + Environment.NewLine);
                }

            }

            //--- NOTE --- raise the event in the parent class back to the client, but only do it if the
            //--- NOTE --- derived class has coded a Handle event to do something about it ...
            if (OnStderrEvent !=null)
                OnStderrEvent(this, e.Line);

        }

        /// <summary>
        /// We receive a GUI-Thread-Okay event, convert it, and notify below another GUI-Thread-Okay event.
        /// </summary>
        private void Output_Thread_Mgr_OnStdout(CommandOutputThreadManager.OnOutputEventArgs e) {

            //--- NOTE --- store it in a buffer if the client code says that it wants to do that
            if (Buffer_Output) 
            {

                //--- NOTE --- fish out the line that we got as an event and put it into the stdout stringbuilder buffer
                lock (Stdout_Buffer) Stdout_Buffer.Append(e.Line + Environment.NewLine);

            }

            //--- NOTE --- raise the event in the parent class back to the client, but only do it if the
            //--- NOTE --- derived class has coded a Handle event to do something about it ...
            if (OnStdoutEvent is object) 
            {
                OnStdoutEvent(this, e.Line);
            }

        }

        /// <summary>
        /// This method is called when either the command process completes, throws an exception, or is cancelled.
        /// It's not a separate event raised by the worker thread, but rather, a function call from the work-thread-
        /// detecting method that it's time to cleanup and shutdown the process object.
        /// </summary>
        private void Finished() {

            //--- NOTE --- record when we finished
            _End_Time = Microsoft.VisualBasic.DateAndTime.Now;

            //--- NOTE --- shutdown the process if it has not already been shutdown
            try
            {
                // Kill is attempted even after a normal exit; the resulting exception is ignored.
                Proc.Kill();
            }
            catch (Exception)
            {
            }

            // Proc is null from here on, so Cancel and later handlers must not use it without the
            // Is_Running guard.
            Proc = null;

        }

    }
}
