/*
 * Serializes access to an adapter and to discovery through named keys in the shared Mutexes table.
 * Adapter keys join the driver's hash code with a sub name, and static keys such as discover are
 * skipped for a remoting client. Each request method locks, fills Current_Request and ends through
 * Release(status), which records the status, unlocks and raises the events.
 */
using System.Threading;
using Com.Elbetec;

namespace CALTERIX.SAA {
  public partial class SMBusAdapter {

    #region "Adapter Locks"

    public void Lock_SAA () {
      Lock_SAA ("main");
    }

    public void Unlock_SAA () {
      Unlock_SAA ("main");
    }

    #region "network locks"

    public static void Lock (string lock_name) {
      if (Is_Remoting_Client) return;
      Mutexes.Lock (lock_name);
    }

    public static void Release (string lock_name) {
      if (Is_Remoting_Client) return;
      Mutexes.Release (lock_name);
    }

    /// <summary>
    /// Prevent other connections from calling Discover until it is finished
    /// </summary>
    protected static void Lock_Discover () {
      Lock ("discover");
    }

    /// <summary>
    /// Release the lock for discover
    /// </summary>
    protected static void Unlock_Discover () {
      Release ("discover");
    }

    #endregion

    #region "adapter locks"

    protected void Lock_SAA (string lock_sub_name) {
      // For a driver hash of 12345 and the sub name main, the key is 12345-main.
      var key = SAA_Mutex_Key + "-" + lock_sub_name;
      Mutexes.Lock (key);
    }

    protected void Unlock_SAA (string lock_sub_name) {
      var key = SAA_Mutex_Key + "-" + lock_sub_name;
      Mutexes.Release (key);
    }

    /// <summary>
    /// Records the status of the current request, unlocks the adapter, fires the request events and
    /// reports errors
    /// </summary>
    internal SAAStatus Release (SAAStatus status) {
      _Last_SAA_Status = status;
      // Captured before unlocking, so the warning and the exception describe this request even if
      // Current_Request is replaced once the lock is gone.
      var request_id = Current_Request.SAA_Request;
      var request_string = Current_Request.ToString ();
      // The pause runs while the lock is still held, so it delays the next request. It is decided
      // from the default Adapter's current request.
      if (Adapter != null && Adapter.Current_Request.Is_Wire_Request && WIRE_REQUEST_POST_EXECUTE_DELAY > 0) {
        Thread.Sleep (WIRE_REQUEST_POST_EXECUTE_DELAY);
      }
      // Unlocking before the events lets handlers issue requests. The caller's own finally then
      // calls Unlock_SAA again, which MutexLocks ignores because the key is already released.
      Unlock_SAA ();
      OnRequest (status);
      if (status != SAAStatus.Success) {
        var msg = request_string + " error: " + SAA.Status (status);
        OnWarning (this, WarningType.Request, msg);
        // The exception is thrown only after the events have fired, so listeners see the failure
        // even when the caller gets an exception.
        if (Exceptions_On_Error) {
          var ex = new RequestException (status, request_id, msg);
          throw ex;
        }
      }
      return status;
    }

    #endregion

    #endregion

  }

}
