/*
 * Holds the remoting surface and the static state shared by the other parts: the mutex table, the
 * logger and the connection fields. Is_Remoting_Client and Is_Remoting_Server are constant false,
 * so locks are always taken and discovery always enumerates local devices. The start, stop,
 * connect and disconnect methods only build option objects or do nothing. RemoteAdapterHelper is a
 * MarshalByRefObject: its constructor checks a password, and its Discover runs local discovery and
 * returns the resulting adapters.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Tcp;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Security.Policy;

using Com.Elbetec;

namespace CALTERIX.SAA {
  public partial class SMBusAdapter {

    #region "Constants, enums, events, and static fields"

    #region "Static and const fields"

    private const bool ENSURE_REMOTING_SECURITY = false;

    /// <summary>
    /// One table shared by every adapter lock and by the discover lock.
    /// </summary>
    private static MutexLocks
      Mutexes = new MutexLocks ();

    private static Logger
      Log = new Logger ();


    // client and server
    static private string Remoting_Server_Password = "";

    /// <summary>
    /// Read by Discover and Discover_Only only when Is_Remoting_Client is true, which it never is
    /// here.
    /// </summary>
    private static RemoteAdapterHelper Remoting_Helper;


    private static string
      _Remoting_Host;
    private static int
      _Remoting_Port;

    #endregion

    #endregion

    /// <summary>
    /// Constant false, so the static Lock and Release always reach the mutex table.
    /// </summary>
    public static bool Is_Remoting_Client
    {
      get { return false; }
    }

    public static bool Is_Remoting_Server
    {
      get { return false; }
    }

    #region "Remoting manipulation and connection methods"

    public static void Start_Remoting_Server(SMBusAdapter.ServerOptions opts) { }

    /// <summary>
    /// Packs the arguments into ServerOptions and forwards them to the overload above, whose body
    /// is empty.
    /// </summary>
    public static void Start_Remoting_Server(SMBusAdapter.RemotingTransportMode transport, int port, string password)
    {
      var opts = new ServerOptions ();
      opts.Transport = transport;
      opts.Password = password;
      opts.Port = port;
      Start_Remoting_Server (opts);
    }

    public static void Stop_Remoting_Server() { }

    public static void Connect_To_Remoting_Server(ClientOptions opts) {
      Exception_If_Already_Client_Or_Server ();
    }

    /// <summary>
    /// Packs the arguments into ClientOptions and forwards them to the options overload.
    /// </summary>
    public static void Connect_To_Remoting_Server(RemotingTransportMode transport, string host, int port, string password)
    {
      var opts = new ClientOptions ();
      opts.Transport = transport;
      opts.Host = host;
      opts.Port = port;
      opts.Password = password;
      Connect_To_Remoting_Server(opts);
    }

    public static void Disconnect_From_Remoting_Server() { }

    /// <summary>
    /// Returns null until _Remoting_Host is assigned; Remoting_Port likewise returns 0.
    /// </summary>
    public static string Remoting_Host { get { return _Remoting_Host; } }

    public static int Remoting_Port { get { return _Remoting_Port; } }

    #endregion

    #region "Remoting: Server remoting stubs"

    [Serializable]
    public class RemoteAdapterHelper:MarshalByRefObject {
      public RemoteAdapterHelper(string password) {
        OnRemotingServerMessage(RemotingServerMessageCategory.Server,LogMessageType.Success,"new client session");
        // If both passwords are null or empty, the session starts. Otherwise the strings must
        // match exactly: with a server password of x, a client passing null or X is rejected.
        if (string.IsNullOrEmpty(password) && string.IsNullOrEmpty(Remoting_Server_Password)) return;
        if (password != Remoting_Server_Password) {
          OnRemotingServerMessage (RemotingServerMessageCategory.Server, LogMessageType.Warning, "bad password '{}'", password);
          throw new Exception ("the USB I2C adapter server password you entered is not valid");
        }
      }

      public SMBusAdapter[] Discover() {
        OnRemotingServerMessage (RemotingServerMessageCategory.Server,LogMessageType.Normal,"looking for USB adapters attached to this PC");
        // Runs the local Discover, which disposes and replaces the shared Adapters list, then
        // returns a copy of that list as an array.
        SMBusAdapter.Discover ();
        if (Num_Adapters == 0) {
          OnRemotingServerMessage (RemotingServerMessageCategory.Server,LogMessageType.Warning,"no adapters found");
        } else {
          OnRemotingServerMessage (RemotingServerMessageCategory.Server,LogMessageType.Normal,"found {} adapters", Num_Adapters);
        }
        return SMBusAdapter.Adapters.ToArray();
      }
    }

    #endregion

    #region "Remoting: Client remoting stubs"

    #endregion

    #region "Remoting: Helper Methods"
    private static void Exception_If_Already_Client_Or_Server()
    { }

    #endregion
  }

}
