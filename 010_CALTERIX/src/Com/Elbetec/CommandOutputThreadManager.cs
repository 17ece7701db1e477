using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;

namespace Com.Elbetec {
    /// <summary>
    /// Reads the standard output and standard error of a process in worker threads
    /// and raises an event for each line read.
    /// </summary>
    internal class CommandOutputThreadManager : ThreadManager {

        #region validation
        private static Logger Log = new Logger();
        #endregion

        #region Worker_Thread
        private enum Mode {

            Stderr, 

            Stdout, 
        }

        /// <summary>
        /// To suppress the clumsy way we have to pass the process to the worker thread,
        /// by using inheritance.
        /// </summary>
        private class MyThreadState : ThreadManager.ThreadState {

            public Process Proc;

            public Mode Mode;
        }
        #endregion

        #region event-def
        /// <summary>
        /// These events are raised as GUI-Thread-Okay events as a result of Stdout/Stderr
        /// events occurring in child threads. This class raised GUI-Thread-Okay events
        /// for any occurrence of Stdout/Stderr, whereas derived classes that use this
        /// base thread manager will filter on/off (or use WithEvents) based on what it
        /// considers to be the interesting output.
        /// </summary>
        public class OnOutputEventArgs : ThreadManager.BaseEvent {
            public String Line;
        }

        public delegate void OnStdoutEventHandler(OnOutputEventArgs e);
        private OnStdoutEventHandler OnStdoutEvent;

        public delegate void OnStderrEventHandler(OnOutputEventArgs e);
        private OnStderrEventHandler OnStderrEvent;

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
        #endregion

        #region Monitor
        /// <summary>
        /// Two readers are started, one per stream, each with its own state object, because each
        /// thread keeps and reads its own Mode and Proc.
        /// </summary>
        public void Monitor(Process proc) {

            //--- NOTE --- since memory can be reclaimed even when a thread has been launched, since
            //--- NOTE --- the threads get a separate stack than the main thread, we need to create
            //--- NOTE --- two separate arg variables to prevent memory reclaim in two different moments
            var arg = new MyThreadState();
            arg.Proc = proc;

            //--- NOTE --- Mode is strictly used for when actually doing work in the Worker thread,
            //--- NOTE --- not for when Monitor() is invoked ...
            arg.Mode = Mode.Stdout;
            Start(arg);

            //--- NOTE --- since memory can be reclaimed even when a thread has been launched, since
            //--- NOTE --- the threads get a separate stack than the main thread, we need to create
            //--- NOTE --- two separate arg variables to prevent memory reclaim in two different moments
            arg = new MyThreadState();
            arg.Proc = proc;

            //--- NOTE --- Mode is strictly used for when actually doing work in the Worker thread,
            //--- NOTE --- not for when Monitor() is invoked ...
            arg.Mode = Mode.Stderr;
            Start(arg);

        }
        #endregion

        #region Worker

        public int Exit_Code;
        protected override void Worker() {

            var Proc = Thread_State().Proc;

            //--- NOTE --- open up the right stream to read from
            StreamReader reader;
            if (Thread_State().Mode == Mode.Stdout) 
            {
                reader = Proc.StandardOutput;
            }
            else 
            {
                reader = Proc.StandardError;
            }

            try {

                bool ee;

                //--- NOTE --- record the exit code once the process has exited, and keep reading lines
                //--- NOTE --- until the stream has no more output
                do {
                    // The exit code is refreshed on each pass, so it holds the final value once
                    // the process has exited.
                    if ((Proc != null) && Proc.HasExited) {
                        Log.Debug("process has exited with code {} @ {}", Proc.ExitCode, Proc.ExitTime);
                        Exit_Code = Proc.ExitCode;
                    }

                    ee = true;
                    if (reader is object) {
                        var arg = new OnOutputEventArgs();
                        // ReadLine returns null at end of stream, which ends the loop; an empty
                        // line is still raised as output.
                        arg.Line = reader.ReadLine();
                        if (arg.Line is object)
                        {
                            Raise_Output(arg);
                            ee = false;
                        }
                    }
                } while (!ee);

                if (Proc != null) {
                    Proc.WaitForExit();
                    Exit_Code = Proc.ExitCode;
                }

            }
            catch (ThreadAbortException) {
                throw;
            }
            catch (Exception ex) {
                // Any read failure is reported once through the error event, tagged with the
                // stream it came from, and the thread then ends.
                Raise_OnError(new ApplicationException("error reading standard " + Interaction.IIf(Thread_State().Mode == Mode.Stdout, "output", "error").ToString(), ex));
            }

        }
        #endregion

        #region Raise_Output
        /// <summary>
        /// This runs on the worker thread and hands the line to the raiser that marshals to a
        /// form.
        /// </summary>
        private void Raise_Output(OnOutputEventArgs e) {
            if (Thread_State().Mode == Mode.Stdout) 
            {
                Raise_OnStdout(e);
            }
            else 
            {
                Raise_OnStderr(e);
            }

        }
        /// <summary>
        /// Hides the base accessor so the callers get the derived state type without casting.
        /// </summary>
        private new MyThreadState Thread_State()
        {
           return (MyThreadState)base.Thread_State();
         }
        #endregion

        #region Raise_OnOutput
        private delegate void Delegate_Raise_OnOutput(OnOutputEventArgs e);

        /// <summary>
        /// Marshals to the GUI thread through Any_Form when required and calls back into itself
        /// there.
        /// </summary>
        private void Raise_OnStdout(OnOutputEventArgs e) {
            if (InvokeRequired()) 
            {
                Any_Form.Invoke(new Delegate_Raise_OnOutput(Raise_OnStdout), e);
            }
            else
            {
                if (OnStdoutEvent is object)
                    OnStdoutEvent(e);
            }
        }

        private void Raise_OnStderr(OnOutputEventArgs e) {
            if (InvokeRequired()) 
            {
                Any_Form.Invoke(new Delegate_Raise_OnOutput(Raise_OnStderr), e);
            }
            else
            {
                if (OnStderrEvent is object) 
                {
                    OnStderrEvent.Invoke(e);
                }
            }
        }
        #endregion

    }

}
