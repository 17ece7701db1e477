using System;
using Microsoft.VisualBasic;
using System.Collections;
using System.Windows.Forms;
using System.Threading;

namespace Com.Elbetec
{
    /// <summary>
    /// Runs each Worker call on its own thread and tracks it by UID; it raises done, cancelled or
    /// error events, passing them to Any_Form's UI thread when that form is set.
    /// </summary>
    public abstract class ThreadManager
    {
        private static Logger Log = new Logger();

        public delegate void OnErrorEventHandler (ThreadManager Sender,  OnErrorEventArgs e);
        private OnErrorEventHandler OnErrorEvent;
        public event OnErrorEventHandler OnError {
            add { OnErrorEvent = (OnErrorEventHandler) System.Delegate.Combine(OnErrorEvent, value); }
            remove  { OnErrorEvent = (OnErrorEventHandler) System.Delegate.Remove(OnErrorEvent, value); }
        }

        public delegate void OnCancelledEventHandler (ThreadManager Sender,  OnCancelledEventArgs e);
        private OnCancelledEventHandler OnCancelledEvent;
        public event OnCancelledEventHandler OnCancelled {
            add { OnCancelledEvent = (OnCancelledEventHandler) System.Delegate.Combine(OnCancelledEvent, value); }
            remove { OnCancelledEvent = (OnCancelledEventHandler) System.Delegate.Remove(OnCancelledEvent, value); }
        }

        public delegate void OnDoneEventHandler (ThreadManager Sender,  OnDoneEventArgs e);
        private OnDoneEventHandler OnDoneEvent;
        public event OnDoneEventHandler OnDone {
            add { OnDoneEvent = (OnDoneEventHandler) System.Delegate.Combine(OnDoneEvent, value); }
            remove { OnDoneEvent = (OnDoneEventHandler) System.Delegate.Remove(OnDoneEvent, value); }
        }

        /// <summary>
        /// When null, events are raised on the worker thread itself.
        /// </summary>
        public Form Any_Form;  // some random form that we can Invoke() in

        public class ThreadState
        {
            public int UID;
            public Thread Thread;
            public int Thread_ID;
            public DateTime Start_Time;

            public ThreadState ()
            {
                Start_Time = DateAndTime.Now;
            }

            public override String ToString()
            {
                return StringUtils.Format("UID={}, Thread_ID={}", UID, Thread_ID);
            }
            public virtual OnCancelledEventArgs CreateOnCancelledEventArgs()
            {
                return new OnCancelledEventArgs();
            }
            public virtual OnErrorEventArgs CreateOnErrorEventArgs()
            {
                return new OnErrorEventArgs();
            }
            public virtual OnDoneEventArgs CreateOnDoneEventArgs()
            {
                return new OnDoneEventArgs();
            }
        }

        /// <summary>
        /// Incremented in Start under Req_Table_Lock_Target, so UIDs stay unique when Start is
        /// called from several threads.
        /// </summary>
        private int Last_UID = 0;
        private Hashtable Thread_To_Request_State = new Hashtable();  // maps Thread to 'struct' that hold request stuff.
        // they key must be unique, but isnt protected against external modification
        // so this class has to make sure calling process cant mess with key and/or stored struct
        // may be its better to 'new' a key

        public class BaseEvent
        {
            public int Thread_UID;
        }
        public class OnErrorEventArgs : BaseEvent
        {
            public Exception Exception;
        }
        public class OnCancelledEventArgs : BaseEvent
        {
        }
        public class OnDoneEventArgs : BaseEvent
        {
            public DateTime Start_Time;
            public DateTime End_Time;

            public TimeSpan Elapsed()
            {
                return End_Time.Subtract(Start_Time);
            }
        }

        public int Num_Active_Threads {
            // A thread counts as active until its worker ends; finished entries may stay in the
            // table until their events have been raised, so the pending count is subtracted.
            get { return Thread_To_Request_State.Count - Num_Req_Table_Deletes_Pending; }
        }

        public int Cancel_All()
        {
            ArrayList list = new ArrayList();

            // its tempting to reduce casting by having keys() and values()
            // return ArrayList, but this has performance tradeoffs

            lock (Req_Table_Lock_Target) {
                // Entries are copied under the lock and aborted outside it, because an aborted
                // thread must take the same lock to remove itself.
                list.AddRange(Thread_To_Request_State.Values);
            }

            foreach ( ThreadState Thread_State in list) {
                Abort(Thread_State);
            }

            // Always returns 0, whatever the number of threads aborted.
            return 0;
        }

        // use this to 'cancel' a thread (as opposed to setting the shared variable "quit"
        // otherwise you may lose the thread
        public void Cancel(int Thread_UID)
        {
            // do NOT raise event

            ThreadState Thread_State = null;
            
            // The flag is needed because Thread_State keeps the last entry visited even when no
            // UID matched.
            var found = false;
            lock (Req_Table_Lock_Target) {
                foreach ( object X in Thread_To_Request_State.Values) {
                    Thread_State = (ThreadState) X;
                    if (Thread_State.UID == Thread_UID)
                    {
                        found = true;
                        break;
                    }
                }
                // might be inefficient if called a lot
            }

            // Cancelling raises OnCancelled from the worker thread itself, through its
            // ThreadAbortException handler, not here.
            if (found)
                Abort(Thread_State);
            else
                throw new ApplicationException("unknown request UID '" + Thread_UID.ToString() + "'");
        }

        public void Log_Executing_Requests()
        {
            Log.Debug("Log_Executing_Requests:");
            lock ( Req_Table_Lock_Target) {
                if (Thread_To_Request_State.Count == 0) {
                    Log.Debug("   + NONE!");
                    return;
                }
                foreach ( ThreadState Thread_State in Thread_To_Request_State.Values)
                    Log.Debug("   {}", Thread_State);
            }
        }

        protected virtual ThreadState Thread_State()
        {
            try {
                // Hashtable returns null for a missing key, so this does not throw then; callers
                // then fail on the null.
                return (ThreadState) Thread_To_Request_State[Thread.CurrentThread];
            } catch (Exception ex) {
                var Msg = "unable to determine request state from thread " + Thread.CurrentThread.Name;
                Log.Error(ex, Msg);
                throw new ApplicationException(Msg, ex);
            }
        }
        protected int Start(ThreadState Thread_State)
        {
            // UIDs start at 1 and rise by one for each Start on this instance.
            lock (Req_Table_Lock_Target) {
                Last_UID += 1;
                Thread_State.UID = Last_UID;
            }
            Log.Info("Starting thread with UID {}", Thread_State.UID);

            Thread_State.Thread = new Thread(Thread_Wrapper);
            // The entry must be in the table before Start, because the new thread looks itself up
            // at once in Thread_Wrapper.
            lock (Req_Table_Lock_Target)
                Thread_To_Request_State[Thread_State.Thread] = Thread_State;
            Thread_State.Thread.Start();

            return Thread_State.UID;
        }
        protected bool InvokeRequired()
        {
            // With no form there is no UI thread to marshal to, so events run on the caller's
            // thread.
            if (Any_Form == null)
                return false;
            return Any_Form.InvokeRequired;
        }

        protected void Abort(ThreadState Thread_State)
        {
            try {
                Log.Debug("aborting {}", Thread_State);
                Thread_State.Thread.Abort();
            } catch (Exception ex) {
                Log.Error(ex, "error aborting thread");
            }
        }

        delegate void Delegate_Raise_OnError(OnErrorEventArgs e);
        protected void Raise_OnError(Exception ex)
        {
            try {
                Log.Error(ex, "exception thrown within thread worker");
                // Thread_State must be called on the worker thread, because it looks up the
                // current thread.
                OnErrorEventArgs e = Thread_State().CreateOnErrorEventArgs();
                e.Thread_UID = Thread_State().UID;
                e.Exception = ex;

                // Invoke blocks the worker until the handlers return on the UI thread.
                if (InvokeRequired())
                    Any_Form.Invoke(new Delegate_Raise_OnError(Raise_OnError), e); // does not return until event handlers complete
                else
                    Raise_OnError(e);
            } catch (Exception ex_final) {
                Log.Error(ex_final, "error during OnError event creation");
            }
        }

        private delegate void Delegate_Raise_OnCancelled(OnCancelledEventArgs e);
        protected void Raise_OnCancelled()
        {
            Log.Debug("thread aborted");
            try {
                var e = Thread_State().CreateOnCancelledEventArgs();
                e.Thread_UID = Thread_State().UID;

                if (InvokeRequired()) 
                    Any_Form.Invoke(new Delegate_Raise_OnCancelled(Raise_OnCancelled), e); // does not return until event handlers complete
                else
                    Raise_OnCancelled(e);
            } catch (Exception ex) {
                Log.Error(ex, "error during OnCancelled event creation");
            }
        }

        private delegate void Delegate_Raise_OnDone(OnDoneEventArgs e);
        protected void Raise_OnDone()
        {
            Log.Debug("thread finished normally");
            try {
                var e = Thread_State().CreateOnDoneEventArgs();
                e.Thread_UID = Thread_State().UID;
                e.Start_Time = Thread_State().Start_Time;
                e.End_Time = DateAndTime.Now;

                if (InvokeRequired())
                    Any_Form.Invoke(new Delegate_Raise_OnDone(Raise_OnDone), e); // does not return until event handlers complete
                else
                    Raise_OnDone(e);

            } catch (Exception ex) {
                Log.Error(ex, "error during OnDone event creation");
            }
        }

        protected abstract void Worker();
        private void Thread_Wrapper()
        {
            bool Cancelled = false;
            // The first lookup of this thread's state; it relies on Start having added the entry
            // before starting the thread.
            Thread_State().Thread_ID = AppDomain.GetCurrentThreadId();
            Log.Debug("thread startup successful; thread ID is {}", Thread_State().Thread_ID);

            // prefix Catch by Catch ThreadAbortException to avoid Microsoft warning CA2236
            // The final execution path after executing a catch block does not contain a call to RethrowException or the throw statement.
            // This call prevents tracing the origin of the generated exception. (from MSDN)
            try {
                Worker();
                Thread_Delete_Pending(); // let this thread be cleaned up
            } 
            catch (ThreadAbortException abort_ex) 
            {
                // Marked pending before the event, so Num_Active_Threads no longer counts this
                // thread while handlers run.
                Thread_Delete_Pending(); // let this thread be cleaned up
                Raise_OnCancelled();
                Cancelled = true;
                // Without ResetAbort the abort would be raised again at the end of this catch and
                // skip the removal below.
                Thread.ResetAbort(); // means we cant be Join()d, but join is generally broken in .NET since it blocks on Invoke()s waiting for event handlers to complete.
            }
            catch (Exception ex)
            {
                Thread_Delete_Pending(); // let this thread be cleaned up
                Raise_OnError(ex);
            }

            // Runs after both normal completion and the error path, so a failed worker raises
            // OnError and then OnDone.
            if (!Cancelled)
                Raise_OnDone();

            lock ( Req_Table_Lock_Target) {
                Log.Debug("Removing from Thread_To_Request_State {}", Thread.CurrentThread.Name);
                // Removal comes last so the event raisers above can still find this thread's
                // state; it also cancels the pending count added earlier.
                Thread_To_Request_State.Remove(Thread.CurrentThread);
                Num_Req_Table_Deletes_Pending -= 1;
            }
        }

        private int Num_Req_Table_Deletes_Pending = 0;
        /// <summary>
        /// The same string instance per object serves as the lock for both the table and the
        /// pending count.
        /// </summary>
        private String Req_Table_Lock_Target = "lock target";
        private void Thread_Delete_Pending()
        {
            lock ( Req_Table_Lock_Target)
                Num_Req_Table_Deletes_Pending += 1;
        }

        private void Raise_OnError(OnErrorEventArgs e)
        {
            if (OnErrorEvent != null)
                OnErrorEvent(this, e);
        }
        private void Raise_OnCancelled(OnCancelledEventArgs e)
        {
            if (OnCancelledEvent != null)
                OnCancelledEvent(this, e);
        }
        private void Raise_OnDone(OnDoneEventArgs e)
        {
            if (OnDoneEvent != null)
                OnDoneEvent(this, e);
        }
    }

}
