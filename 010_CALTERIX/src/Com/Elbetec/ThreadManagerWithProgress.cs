/*
 * Adds progress reporting to the thread manager: the worker calls Raise_OnProgress on its own
 * thread, the event args come from that thread's state object, and the event is raised through
 * Any_Form.Invoke when the form requires it. After the handlers run, a handler that set
 * Request_Cancel causes the worker to be cancelled by UID, which aborts it so the base wrapper
 * raises OnCancelled instead of OnDone.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;

namespace Com.Elbetec
{
    public abstract class ThreadManagerWithProgress : ThreadManager
    {
        private Logger Log = new Logger();

        public class ThreadWithProgressState : ThreadState
        {
            public virtual OnProgressEventArgs CreateOnProgressEventArgs()
            {
                return new OnProgressEventArgs();
            }
        }

        public class OnProgressEventArgs : BaseEvent
        {
            public int Percent_Complete;
            public bool Request_Cancel;

            public OnProgressEventArgs ()
            {
                Request_Cancel = false;
            }

            public void Set_Percent_Complete (object x, object y)
            {
                Percent_Complete = (int) Math.Round(100.0* Conversions.ToDouble(x) / Conversions.ToDouble(y));
                if (Percent_Complete < 0) {
                    Percent_Complete = 0;
                    return;
                }
                if (Percent_Complete > 100)
                    Percent_Complete = 100;
            }
        }

        public delegate void OnProgressEventHandler (ThreadManagerWithProgress Sender,  OnProgressEventArgs e);
        private OnProgressEventHandler OnProgressEvent;
        public event OnProgressEventHandler OnProgress {
            add { OnProgressEvent = (OnProgressEventHandler) Delegate.Combine(OnProgressEvent, value); }
            remove { OnProgressEvent = (OnProgressEventHandler) Delegate.Remove(OnProgressEvent, value); }
        }

        /// <summary>
        /// The state passed to Start must be a ThreadWithProgressState, or this cast throws
        /// InvalidCastException; it must also be called on a worker thread, since the lookup uses
        /// the current thread.
        /// </summary>
        protected new ThreadWithProgressState Thread_State()
        {
            return (ThreadWithProgressState) base.Thread_State();
        }

        protected void Raise_OnProgress()
        {
            OnProgressEventArgs e = Thread_State().CreateOnProgressEventArgs();
            Raise_OnProgress(e);
        }

        protected void Raise_OnProgress(object x, object y)
        {
            // Event args come from the thread state's CreateOnProgressEventArgs when the state
            // supports it.
            ThreadWithProgressState state = base.Thread_State() as ThreadWithProgressState;
            OnProgressEventArgs e = state != null ? state.CreateOnProgressEventArgs() : new OnProgressEventArgs();
            e.Set_Percent_Complete(x, y);
            Raise_OnProgress(e);
        }

        delegate void Delegate_Raise_OnProgress(OnProgressEventArgs e);
        protected void Raise_OnProgress(OnProgressEventArgs e)
        {
            try {
                // The UID always comes from the current thread's state, overwriting what the args
                // held, so a requested cancel stops the calling worker.
                e.Thread_UID = Thread_State().UID;

                if (InvokeRequired())
                    Any_Form.Invoke(new Delegate_Raise_OnProgress(Do_Raise_OnProgress), e); // does not return until event handlers complete
                else
                    Do_Raise_OnProgress(e);

            } catch (Exception ex) {
                Log.Error(ex, "error during OnCancelled event creation");
            }
        }

        private void Do_Raise_OnProgress(OnProgressEventArgs e)
        {
            if (OnProgressEvent != null)
                OnProgressEvent(this, e);

            // Checked only after every handler has run, so any handler can request the cancel and
            // the rest still see the event.
            if (e.Request_Cancel) {
                Log.Debug("Progress event handler requested cancel");
                Cancel(e.Thread_UID);
            }
        }

    }

}
