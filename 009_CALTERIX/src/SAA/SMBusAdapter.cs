/*
 * Wraps USB SMBus/I2C adapter drivers so that each discovered device becomes one numbered adapter
 * object, and can also serve those adapters to other machines, or use a server's adapters, through
 * .NET Remoting. Discover asks each registered driver factory for drivers, numbers the adapters
 * from 1 and keeps them in a static list, and Adapter picks one of them by Default_Adapter_Num.
 * Most requests follow the same path: take a named mutex for the driver, describe the request in
 * Current_Request, validate, call whichever driver interface applies, then call Release. Release
 * unlocks, raises RequestComplete and, on failure, raises Warning and may throw. Cached PEC, speed
 * and bus-mode settings are sent again when a driver reports a reattach, and control-line reads
 * raise change events only when a level differs from the last one seen.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Reflection;
using System.IO;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices;
using System.Net;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting;
using Free;
using CALTERIX.USB2GPIO2;

namespace CALTERIX.SAA {
  /// <summary>
  /// Deriving from MarshalByRefObject makes remoting pass adapters by reference, so a client holds
  /// a proxy and its requests run on the server's adapter and driver.
  /// </summary>
  [Serializable]
  public class SMBusAdapter : MarshalByRefObject, ISMBusAdapter, IDisposable {

    /// <summary>
    /// Request identifiers stored in Current_Request and reported in RequestCompleteEventArgs;
    /// Is_Wire_Request sorts them into configuration requests and bus transfers. The values 0xa1 to
    /// 0xa4 are used only by the extended byte and word methods, which return UnsupportedFeature
    /// unless the driver is a USB2GPIO2 one.
    /// </summary>
    [Serializable]
    [ComVisible(true),
    Guid("362c07ff-c882-4e5b-b064-43657aa130fa")]
    public enum SAARequestID : byte {
      Version                = 0,
      SendByte               = 1,
      ReceiveByte            = 2,
      WriteByte              = 3,
      WriteWord              = 4,
      ReadByte               = 5,
      ReadWord               = 6,
      ProcessCall            = 7,
      BlockWrite             = 8,
      BlockRead              = 9,
      BlockProcessCall       = 10,
      GroupCommand           = 11,
      SetControl             = 12,
      SetReset               = 13,
      SetWriteProtect        = 14,
      PollPmbusSignalLines   = 15,

      SetPecMode             = 17,
      BlockWrite96           = 18,
      BlockRead96            = 19,
      I2CWrite               = 20,
      I2CRead                = 21,
      GpioReadWrite          = 22,
      SetBusMode             = 23,
      EpromBlockWrite        = 24,
      EepromBlockRead        = 25,
      SetPullUps             = 26,
      SetBusSpeed            = 27,
      I2CWriteGeneric        = 28,
      I2CReadGeneric         = 29,

      RunTestProgram         = 0x7F,

      // USB2GPIO2-only commands
      //
      WriteByteExtended      = 0xa1,
      WriteWordExtended      = 0xa2,
      ReadByteExtended       = 0xa3,
      ReadWordExtended       = 0xa4,
    }


    /// <summary>
    /// Values passed to a driver by Set_Bus_Speed and cached in _Bus_Speed; Get_Bus_Speed returns
    /// one of them, or null when the speed is unknown.
    /// </summary>
    [Serializable]
    [ComVisible(true),
    Guid("B3776C44-1029-4db9-9F2C-98A0B0F2AFC7")]
    public enum BusSpeed {
      Speed100KHz,

      Speed400KHz,

      Speed1MHz,
    } // enum BusSpeed


    /// <summary>
    /// Per-line pull-up choices used by PullupValues; Set_Pull_Ups accepts only OpenDrain or Ohm22k
    /// for the alert line.
    /// </summary>
    [Serializable]
    [ComVisible(true),
    Guid("0af17ca2-2f09-4dfe-b387-39dad811805c")]
    public enum ResistorValue {
      OpenDrain,
      Ohm22k,
      Ohm1k,
      Ohm668,
    } // enum ResistorValue


    /// <summary>
    /// Pull-up settings for the alert, clock and data lines. A new instance starts all three at 2.2
    /// kΩ, which is the state Is_Default tests for. The adapter keeps clones of these objects, so a
    /// caller can go on editing its own instance without changing the cached values.
    /// </summary>
    [Serializable]
    [ComVisible(true),
    Guid("b5ec1de5-4045-4b9b-a772-aad5fa4e1cb0")]
    public class PullupValues : ICloneable {

      public ResistorValue Alert = ResistorValue.Ohm22k;

      public ResistorValue Clock = ResistorValue.Ohm22k;

      public ResistorValue Data  = ResistorValue.Ohm22k;


      /// <summary>
      /// Copies the three enum fields into a new instance; the adapter stores such copies in
      /// Pullups.
      /// </summary>
      public PullupValues Clone() {
        return new PullupValues { Alert = Alert, Clock = Clock, Data = Data };
      }


      /// <summary>
      /// Display text for one resistor setting; a value cast from an integer outside the four
      /// members throws instead of printing a number.
      /// </summary>
      public static string Format(ResistorValue resistor) {
        switch (resistor) {
          case ResistorValue.OpenDrain: return "Open Drain";
          case ResistorValue.Ohm22k:    return "2.2 kΩ";
          case ResistorValue.Ohm1k:     return "1 kΩ";
          case ResistorValue.Ohm668:    return "668 Ω";
          default: throw new Exception("unknown ResistorValue");
        }
      } // Format


      /// <summary>
      /// Explicit ICloneable member that returns the same typed copy as the public Clone.
      /// </summary>
      object ICloneable.Clone() {
        return Clone();
      }


      /// <summary>
      /// Used as the written text when Set_Pull_Ups records its request, so all three lines appear
      /// in RequestComplete messages.
      /// </summary>
      public override string ToString() {
        return StringUtils.Format("Alert: {}; Clock: {}; Data: {}", Format(Alert), Format(Clock), Format(Data));
      }


      /// <summary>
      /// True only when all three lines are at 2.2 kΩ; any open-drain or lower value on any line
      /// makes it false.
      /// </summary>
      public bool Is_Default {
        get {
          return (Alert == ResistorValue.Ohm22k &&
                  Clock == ResistorValue.Ohm22k &&
                  Data  == ResistorValue.Ohm22k);
        }
      }

    } // class PullupValues



    /// <summary>
    /// Release raises Warning with Request for each failed request.
    /// </summary>
    [Serializable]
    [ComVisible(true),
    Guid("b32a4fb2-d7a4-47e9-aa82-ad28505c3498")]
    public enum WarningType {
      USB,
      Request,
    } // enum WarningType


    [Serializable]
    public enum AdapterType {
      Stub,
      UsbHid,
      Ev2300,
    } // enum AdapterType



    /// <summary>
    /// Thrown by Release when Exceptions_On_Error is set and a request ends with a status other
    /// than Success. It carries the status and the request identifier, so a caller can tell which
    /// request failed and why.
    /// </summary>
    [Serializable]
    public class RequestException : Exception {

      public SAAStatus Status;


      public SMBusAdapter.SAARequestID Request;



      private string _Message;

      public string Status_String {
        get { return SAA.Status(Status); }
      } // Status_String


      /// <summary>
      /// Returns the text built by Release ("&lt;request description&gt; error: &lt;status
      /// text&gt;"), because the constructor never passes a message to the base Exception.
      /// </summary>
      public override string Message {
        get { return _Message; }
      }


      public RequestException(SAAStatus status, SMBusAdapter.SAARequestID request, string message) {
        this.Status    = status;
        this.Request   = request;
        this._Message  = message;
      }

    } // class RequestException



    /// <summary>
    /// All of these events are static and shared by every adapter, except SettingUpdated, which
    /// belongs to one instance. Handlers find the adapter in the event args, and every raise goes
    /// through Fire_Event.
    /// </summary>
    public static event EventHandler<USBDetachedEventArgs>      USBDetached;
    public static event EventHandler<USBReattachedEventArgs>    USBReattached;
    public static event EventHandler<ControlLineUpdatedEventArgs> ControlLineUpdated;
    public static event EventHandler<SMBusAlertLineUpdatedEventArgs> SMBusAlertLineUpdated;
    public static event EventHandler<WarningEventArgs>          Warning;
    public static event EventHandler<RequestCompleteEventArgs>  RequestComplete;
    public event EventHandler<SettingUpdatedEventArgs>          SettingUpdated;
    public static event EventHandler<RemotingServerMessageEventArgs> RemotingServerMessage;
    public static event EventHandler<AdapterFoundEventArgs>     AdapterFound;

    /// <summary>
    /// Always false for adapters built here.
    /// </summary>
    public bool Is_Offline {
      get { return false; }
    }


    /// <summary>
    /// Upper limit on the data bytes for Page_Plus_Write. It is checked before the page and command
    /// bytes are added in front, so the block sent is at most 32 bytes.
    /// </summary>
    public const int MAX_PAGE_PLUS_WRITE_DATA_LENGTH = 30;

    /// <summary>
    /// Command code Page_Plus_Read uses for the block-write/block-read process call that carries
    /// the page and the target command.
    /// </summary>
    private const byte PAGE_PLUS_READ_CMD_CODE  = 6;

    /// <summary>
    /// Command code Page_Plus_Write uses for the block write that carries the page, the target
    /// command and the data.
    /// </summary>
    private const byte PAGE_PLUS_WRITE_CMD_CODE = 5;



    /// <summary>
    /// Base for the adapter event args; each On... helper fills in Adapter before raising the
    /// event.
    /// </summary>
    [Serializable]
    public abstract class SAAEventEventArgs : EventArgs {
      public SMBusAdapter Adapter;

      /// <summary>
      /// Always false for args built here.
      /// </summary>
      public bool Is_Offline_Psuedo_Adapter {
        get {
          return false;
        }
      }
    } // class SAAEventEventArgs

    [Serializable]
    public class AdapterFoundEventArgs : SAAEventEventArgs {
    } // class AdaperFoundEventArgs

    [Serializable]
    public class SettingUpdatedEventArgs : SAAEventEventArgs {
    } // class SettingUpdatedEventArgs

    /// <summary>
    /// Shared by the control-line and SMBALERT# events; Value holds the level that differed from
    /// the one seen before.
    /// </summary>
    [Serializable]
    public class SignalLineUpdatedEventArgs : SAAEventEventArgs {
      public LogicLevel Value;

      public bool Is_Low {
        get {
          return Value == LogicLevel.Low;
        }
      }

      public bool Is_High {
        get {
          return Value == LogicLevel.High;
        }
      }


    } // class SignalLineUpdatedEventArgs


    [Serializable]
    public class ControlLineUpdatedEventArgs : SignalLineUpdatedEventArgs {
      public int Line;

      public string Msg {
        get { return "CONTROL" + Line + " now " + Value; }
      }
    } // class ControlLineUpdatedEventArgs

    [Serializable]
    public class SMBusAlertLineUpdatedEventArgs : SignalLineUpdatedEventArgs {

      /// <summary>
      /// Example: Value High gives "SMBALERT# now High".
      /// </summary>
      public string Msg {
        get { return "SMBALERT# now " + Value; }
      }
    } // class SMBusAlertLineUpdatedEventArgs

    [Serializable]
    public class USBDetachedEventArgs : SAAEventEventArgs {
      public string Msg {
        get { return "USB SAA detached"; }
      }
    } // class USBDetachedEventArgs

    [Serializable]
    public class USBReattachedEventArgs : SAAEventEventArgs {
      public string Msg {
        get { return "USB SAA re-attached"; }
      }
    } // class USBReattachedEventArgs

    [Serializable]
    public class WarningEventArgs : SAAEventEventArgs {
      public string Message;

      public WarningType Warning_Type;
    } // class WarningEventArgs



    [Serializable]
    public enum RequestType {
      Read,
      Write,
      WriteRead,
    } // RequestType


    /// <summary>
    /// Built by OnRequest from Current_Request for each request that goes through Release. The
    /// address is filled in only for requests that carry one, and the command, data and sub-command
    /// fields only for SMBus-style requests.
    /// </summary>
    [Serializable]
    public class RequestCompleteEventArgs : SAAEventEventArgs {

      public SAARequestID Request;

      /// <summary>
      /// Null for requests without a device address, such as settings, GPIO, control-line or
      /// generic I2C write requests.
      /// </summary>
      public byte?              SMBus_Address;

      public byte?              SMBus_Command;
      
      /// <summary>
      /// Null unless the request had a non-empty sub-command array.
      /// </summary>
      public byte[]             SMBus_Sub_Command;

      public byte[]             SMBus_Data;

      public SAAStatus          Status;

      /// <summary>
      /// Hex text or a description of what was read back; empty when nothing was received.
      /// </summary>
      public string             Received;

      /// <summary>
      /// Text of the last data written or received, for listeners that parse the payload
      /// themselves.
      /// </summary>
      public string             Payload;

      public string             Message;


      /// <summary>
      /// Covers speed, PEC and bus-mode changes, but not pull-up or control-line requests.
      /// </summary>
      public bool Is_SAA_Settings_Request {
        get {
          return (Request == SAARequestID.SetBusSpeed ||
                  Request == SAARequestID.SetPecMode  ||
                  Request == SAARequestID.SetBusMode);
        }
      } // Is_SAA_Settings_Request


      public bool Is_SMBus_Block_Write {
        get {
          return (Request == SAARequestID.BlockWrite ||
                  Request == SAARequestID.BlockWrite96);
        }
      } // Is_SMBus_Block_Write


      public bool Is_SMBus_Block_Read {
        get {
          return (Request == SAARequestID.BlockRead ||
                  Request == SAARequestID.BlockRead96);
        }
      } // Is_SMBus_Block_Read


      /// <summary>
      /// BlockProcessCall is listed here and also in Is_Bus_Write, because it writes one block and
      /// reads another in the same transfer.
      /// </summary>
      public bool Is_Bus_Read {
        get {
          switch (Request) {
          case SAARequestID.ReceiveByte:
          case SAARequestID.ReadByte:
          case SAARequestID.ReadWord:
          case SAARequestID.BlockRead:
          case SAARequestID.BlockProcessCall:
          case SAARequestID.BlockRead96:
          case SAARequestID.I2CRead:
          case SAARequestID.I2CReadGeneric:
            return true;
          default:
            return false;
          } // switch
        }
      } // Is_Bus_Read

      public bool Is_Bus_Write {
        get {
          switch (Request) {
          case SAARequestID.WriteByte:
          case SAARequestID.WriteWord:
          case SAARequestID.BlockWrite:
          case SAARequestID.BlockProcessCall:
          case SAARequestID.BlockWrite96:
          case SAARequestID.I2CWrite:
          case SAARequestID.I2CWriteGeneric:
            return true;
          default:
            return false;
          } // switch
        }
      } // Is_SMBus_Write


      public bool Is_Success {
        get { return Status == SAAStatus.Success; }
      }


      public string Status_String {
        get { return SAA.Status(Status); }
      }
    } // class RequestCompleteEventArgs


    /// <summary>
    /// Set_Bus_Mode turns Parallel into parallel mode on and Serial into parallel mode off;
    /// Get_Bus_Mode maps back the other way.
    /// </summary>
    [Serializable]
    public enum BusMode {
      Serial,
      Parallel,
    } // enum BusMode


    /// <summary>
    /// Register_Client lowercases the name to build the URL scheme, giving "tcp" or "http".
    /// </summary>
    public enum RemotingTransportMode {
      TCP,
      HTTP,
    }


    public enum RemotingServerMessageCategory {
      Server,
      Request,
    }


    /// <summary>
    /// Server-side notice. Category Server is used for session and discovery messages from
    /// RemoteAdapterHelper, and Request for a completed adapter request. The caller's address is
    /// read from ClientIPServerSinkProvider.
    /// </summary>
    public class RemotingServerMessageEventArgs : EventArgs {
      public RemotingServerMessageCategory Category;

      public LogMessageType Type;

      public string Message;

      public IPAddress Client_IP;

      public RequestCompleteEventArgs Request;
    } // class RemotingServerMessageEventArgs


    // ============================================================
    // A remote client -- this is a tiny class used just to
    // connect a client to a remote server
    // ============================================================
    [Serializable]
    public class RemoteAdapterHelper : MarshalByRefObject {
      /// <summary>
      /// Both sides register this type as client-activated, so a client's new runs this constructor
      /// on the server, and the constructor works as the password gate. A null or empty password is
      /// accepted only when the server password is also null or empty; otherwise the two strings
      /// must be equal. A mismatch throws, which makes the client's connect fail and disconnect.
      /// </summary>
      public RemoteAdapterHelper(string password) {
        OnRemotingServerMessage(RemotingServerMessageCategory.Server, LogMessageType.Debug, "new client session");

        if (string.IsNullOrEmpty(password) && string.IsNullOrEmpty(Remoting_Server_Password)) {
          // no password requested
          return;
        }

        if (password != Remoting_Server_Password) {
          OnRemotingServerMessage(RemotingServerMessageCategory.Server, LogMessageType.Warning, "bad password");
          throw new Exception("the USB I2C adapter server password you entered is not valid");
        }
      } // ctor


      /// <summary>
      /// Runs a full Discover on the server, which disposes and rebuilds the server's adapter list,
      /// and returns the new adapters. Because SMBusAdapter derives from MarshalByRefObject, the
      /// client receives proxies whose calls run on the server.
      /// </summary>
      public SMBusAdapter[] Discover() {
        OnRemotingServerMessage(RemotingServerMessageCategory.Server, LogMessageType.Info,    "looking for USB adapters attached to this PC");
        SMBusAdapter.Discover();
        if (SMBusAdapter.Num_Adapters == 0) {
          OnRemotingServerMessage(RemotingServerMessageCategory.Server, LogMessageType.Warning, "no adapters found");
        } else {
          OnRemotingServerMessage(RemotingServerMessageCategory.Server, LogMessageType.Info, "found {} adapters", Num_Adapters);
        }
        return Adapters.ToArray();
      } // Discover
    } // class RemoteAdapterHelper



    /// <summary>
    /// The one path by which every event is raised; UIThreadEventRaiser may move the call to the
    /// context set by Run_Events_On_UI_Thread.
    /// </summary>
    internal static void Fire_Event<TEventArgs>(object sender, EventHandler<TEventArgs> handler, TEventArgs e) where TEventArgs : EventArgs {
      UIThreadEventRaiser.Raise(sender, handler, e);
    }


    /// <summary>
    /// A null field means the setting is unknown; when passed to Set_Major_Settings, it means the
    /// setting is left unchanged.
    /// </summary>
    [Serializable]
    public struct MajorSettings {
      public bool?       PEC;

      public BusMode?    Mode;

      public BusSpeed?   Speed;
    } // MajorSettings


    [Serializable]
    public class SetMajorResult {
      /// <summary>
      /// Settings read before and after a Set_Major_Settings call, so a caller can see what
      /// actually changed.
      /// </summary>
      public MajorSettings Orig;

      public MajorSettings New;

      public bool Had_Set_Error;


      /// <summary>
      /// Compares the two structs by value, so it is true if PEC, mode or speed differs, including
      /// a change from null to a value.
      /// </summary>
      public bool Modified {
        get { return !Orig.Equals(New); }
      }

    } // class SetMajorResult



    [Serializable]
    public class ServerOptions {
      public RemotingTransportMode Transport;

      public string Password;

      /// <summary>
      /// Used when the caller sets no port; ClientOptions inherits it.
      /// </summary>
      public int Port = 8090;
    } // class ServerOptions


    [Serializable]
    public class ClientOptions : ServerOptions {
      public string Host;

      /// <summary>
      /// Example: Host "host1" and Port 8090 give "host1:8090", which Register_Client prefixes with
      /// the transport scheme.
      /// </summary>
      public string Host_And_Port {
        get {
          return Host + ":" + Port;
        }
      }
    } // class ClientOptions


    /// <summary>
    /// Discover queries the factories in the order they were registered.
    /// </summary>
    public class DriverFactoryList : TIList<IAdapterDriverFactory> {
    } // class DriverFactoryList



    public static void Start_Remoting_Server(ServerOptions opts) {
      // Only one remoting role is allowed per process, so this throws if a server or client
      // channel already exists.
      Exception_If_Already_Client_Or_Server();

      // The server sink chain puts ClientIPServerSinkProvider in front of a binary formatter set
      // to TypeFilterLevel.Low; OnRequest and OnRemotingServerMessage read the caller's IP from
      // that provider.
      var ip_sink_provider          = new ClientIPServerSinkProvider          { Next = new BinaryServerFormatterSinkProvider { TypeFilterLevel = System.Runtime.Serialization.Formatters.TypeFilterLevel.Low } };
      var channel_properties        = new System.Collections.Hashtable {   { "name", "SMBusAdapterRemotingChannel" },   { "port", opts.Port }   };

      switch (opts.Transport) {
        case RemotingTransportMode.TCP:
          Server_Channel = new System.Runtime.Remoting.Channels.Tcp.TcpServerChannel(channel_properties, ip_sink_provider);
          break;

        case RemotingTransportMode.HTTP:
          Server_Channel = new System.Runtime.Remoting.Channels.Http.HttpServerChannel(channel_properties, ip_sink_provider);
          break;

        default:
          throw new Exception("unknown RemoteTransport");
      }

      // Any failure while registering is rolled back through Stop_Remoting_Server, then rethrown.
      try {
        ChannelServices.RegisterChannel(Server_Channel, false);

        Register_Server(typeof(SMBusAdapter));
        Register_Server(typeof(RemoteAdapterHelper));

        // Set last, so the password takes effect only once both types are registered;
        // Stop_Remoting_Server resets it to empty.
        Remoting_Server_Password = opts.Password;
      } catch {
        Stop_Remoting_Server();
        throw;
      }
    } // Start_Remoting_Server


    public static void Start_Remoting_Server(RemotingTransportMode transport, int port, string password) {
      Start_Remoting_Server(new ServerOptions {
        Transport = transport,
        Password  = password,
        Port      = port,
      });
    } // Start_RemotingServer


    /// <summary>
    /// Does nothing when no server channel exists, which also lets Start_Remoting_Server use it to
    /// roll back a partial setup.
    /// </summary>
    public static void Stop_Remoting_Server() {
      if (Server_Channel == null) return;

      ChannelServices.UnregisterChannel(Server_Channel);

      Unregister_Server(typeof(SMBusAdapter));
      Unregister_Server(typeof(RemoteAdapterHelper));

      Server_Channel               = null;
     
      Remoting_Server_Password     = "";
    } // Stop_Remoting_Server





    public static void Connect_To_Remoting_Server(ClientOptions opts) {
      // Host and port are checked after the role check and before any channel is made, so options
      // that fail these checks leave no remoting state behind.
      Exception_If_Already_Client_Or_Server();

      var ip_sink_provider          = new BinaryClientFormatterSinkProvider();
      var channel_properties        = new System.Collections.Hashtable {   { "name", "SMBusAdapterRemotingChannel" },  { "port", 0 }   };

      if (StringUtils.Is_Empty_Or_Whitespace(opts.Host)) {
        throw new TIException("remote adapter server host '{}' is not valid", opts.Host);
      }

      // Zero or a negative port is rejected; no upper limit is checked here.
      if (opts.Port <= 0) {
        throw new TIException("remote adapter server port '{}' is not valid", opts.Port);
      }

      switch (opts.Transport) {
        case RemotingTransportMode.TCP:
          Client_Channel = new System.Runtime.Remoting.Channels.Tcp.TcpChannel(channel_properties, ip_sink_provider, null);
          break;

        case RemotingTransportMode.HTTP:
          Client_Channel = new System.Runtime.Remoting.Channels.Http.HttpChannel(channel_properties, ip_sink_provider, null);
          break;

        default:
          throw new Exception("unknown RemoteTransport");
      }

      // Both types are registered as client-activated at the server URL. Constructing
      // RemoteAdapterHelper is then the first remote call, so a wrong password or an unreachable
      // server shows up there. Any exception disconnects and rethrows.
      try {
        ChannelServices.RegisterChannel(Client_Channel, false);

        Register_Client(opts, typeof(SMBusAdapter));
        Register_Client(opts, typeof(RemoteAdapterHelper));

        Thread.Sleep(10);

        Remoting_Helper              = new RemoteAdapterHelper(opts.Password);
        // Host and port are recorded only after the helper exists.
        _Remoting_Host               = opts.Host;
        _Remoting_Port               = opts.Port;
       
      } catch {
        Disconnect_From_Remoting_Server();
        throw;
      }
    } // Connect_To_Remoting_Server


    public static void Connect_To_Remoting_Server(RemotingTransportMode transport, string host, int port, string password) {
      Connect_To_Remoting_Server(new ClientOptions {
        Transport = transport,
        Host      = host,
        Port      = port,
        Password  = password,
      });
    } // Connect_To_Remoting_Server


    /// <summary>
    /// Does nothing unless a client channel exists.
    /// </summary>
    public static void Disconnect_From_Remoting_Server() {
      if (Client_Channel == null) return;

      // Runs first, so the adapter proxies are disposed while the channel can still reach the
      // server.
      Undiscover();

      ChannelServices.UnregisterChannel(Client_Channel);

      Unregister_Client(typeof(RemoteAdapterHelper));
      Unregister_Client(typeof(SMBusAdapter));

      Client_Channel             = null;
      Remoting_Helper            = null;
      _Remoting_Host             = "";
      _Remoting_Port             = 0;
    } // Disconnect_From_Remoting_Server


    /// <summary>
    /// Locks and releases by string key, using one named system mutex per key, created on first
    /// Lock. A Mutex belongs to the thread that acquired it, so Locked records, per thread and key,
    /// whether the current thread holds it. That lets Release be called more than once: later calls
    /// return without touching the mutex.
    /// </summary>
    protected class MutexLocks {
      protected class MutexHash : Dictionary<string, Mutex> { };

      private MutexHash Mutexes = new MutexHash();

      private TIDictionary<string, bool> Locked = new TIDictionary<string, bool>();


      /// <summary>
      /// Example: managed thread 7 and key "main" give "7-main".
      /// </summary>
      private string Key2(string key) {
        return Thread.CurrentThread.ManagedThreadId + "-" + key;
      }


      /// <summary>
      /// Polls with a 1 ms wait and a 1 ms sleep and has no timeout, so a caller waits as long as
      /// another holder keeps the mutex. The mutex is named from a fixed prefix and the key, and
      /// named mutexes are visible to other processes, so the same key also serializes work across
      /// processes on the machine.
      /// </summary>
      public void Lock(string key) {
        Mutex mutex;
        lock (Mutexes) {
          if (!Mutexes.ContainsKey(key)) {
            Mutexes[key] = new Mutex(false, "Example-SAA-" + key);
          }
          mutex = Mutexes[key];
        }

        try {
          while (true) {
            if (mutex.WaitOne(1, false)) break;
            Thread.Sleep(1);
          }
        } catch (AbandonedMutexException) {
          // an abandoned mutex is still acquired by this thread
        }

        lock (Mutexes) {
          Locked[Key2(key)] = true;
        }
      }


      /// <summary>
      /// Throws only if no Lock call in this process has ever created the key. When the current
      /// thread's flag is false it returns quietly; this is what makes the finally-block Unlock_SAA
      /// after Release harmless.
      /// </summary>
      public void Release(string key) {
        lock (Mutexes) {
          if (!Mutexes.ContainsKey(key)) {
            throw new Exception("can not call Release(\"" + key + "\") before first caling Lock(\"" + key + "\")");
          }

          if (!Locked[Key2(key)]) return;

          Mutexes[key].ReleaseMutex();
          Locked[Key2(key)] = false;
        }
      }
    } // class MutexLocks



    // ============================================================
    // state variables
    // ============================================================
    private static int                _Default_Adapter_Num = 1;

    /// <summary>
    /// When true, Release throws RequestException on any status other than Success; when false, the
    /// status is only returned and reported through Warning. It is static, so it affects all
    /// adapters and threads, and Measure_Remoting_Client_Speed and Set_UCD_ROM_Settings change it
    /// for the length of their work.
    /// </summary>
    public static bool                Exceptions_On_Error = false;

    /// <summary>
    /// Milliseconds to sleep after each wire request. Release applies it while the adapter lock is
    /// still held, so the next request waits too; 0 or a negative value turns it off.
    /// </summary>
    public static int                 WIRE_REQUEST_POST_EXECUTE_DELAY = 0;

    private static List<SMBusAdapter> _Adapters            = new List<SMBusAdapter>();

    /// <summary>
    /// Description of the request in progress. Each request method replaces it right after taking
    /// the lock, and Release and OnRequest read it.
    /// </summary>
    internal SAARequest               Current_Request;

    /// <summary>
    /// Cache behind the Version property; Discover fills it directly.
    /// </summary>
    private Version                   _Version             = null;

    /// <summary>
    /// Last pull-up setting applied by Set_Pull_Ups or read back by Get_Pull_Ups; null until one of
    /// them succeeds.
    /// </summary>
    private PullupValues              Pullups;

    private static IChannel           Server_Channel       = null;

    private static IChannel           Client_Channel       = null;

    /// <summary>
    /// Cached settings, null until set successfully (or, for speed, read from a USB2GPIO2 driver).
    /// The reattach handler sends again whichever of them are non-null.
    /// </summary>
    private bool?                     _Pec_Enabled;

    private BusSpeed?                 _Bus_Speed;

    private bool?                     _Parallel_Mode_Enabled;

    /// <summary>
    /// Process-wide lock table used both for each adapter's "main" lock and for the "discover"
    /// lock.
    /// </summary>
    private static MutexLocks         Mutexes              = new MutexLocks();

    private static Logger             Log                  = new Logger();

    private static string             Remoting_Server_Password = "";

    /// <summary>
    /// Non-null only while connected as a client; Discover then goes through it instead of the
    /// local factories.
    /// </summary>
    private static RemoteAdapterHelper Remoting_Helper;

    private static string             _Remoting_Host;

    private static int                _Remoting_Port;



    // ============================================================
    // public static properties / accessors / mutators
    // ============================================================
    public static List<SMBusAdapter> Adapters {
      get { return _Adapters; }
    }


    /// <summary>
    /// Default_Adapter_Num is 1-based: with three adapters, 1 returns the first one and 4 returns
    /// null.
    /// </summary>
    public static SMBusAdapter Adapter {
      get {
        if (_Adapters.Count == 0) return null;

        if (_Adapters.Count < Default_Adapter_Num) return null;

        return _Adapters[Default_Adapter_Num-1];
      }
    }


    public static int Default_Adapter_Num {
      get { return _Default_Adapter_Num; }
      set { _Default_Adapter_Num = value;        }
    }


    /// <summary>
    /// 1-based position that Discover assigns across all factories, in registration order.
    /// </summary>
    public int Number { get; private set; }


    /// <summary>
    /// A driver without the extras interface cannot report detachment, so it is always treated as
    /// attached.
    /// </summary>
    public bool Is_Attached {
      get {
        if (Driver_Optional == null) return true;
        return Driver_Optional.Is_Attached;
      }
    }


    public static int Num_Adapters {
      get { return  Adapters.Count; }
    } // property NumAdapters


    /// <summary>
    /// 0 when the driver has no SMBus interface.
    /// </summary>
    public int Num_Control_Lines {
      get {
        if (Driver_SMBus == null) return 0;
        return Driver_SMBus.Num_Control_Lines;
      }
    } // Num_Control_Lines


    /// <summary>
    /// Queries the driver on first read and caches the result. A failed query returns null and
    /// leaves the cache empty, so the next read tries again. The setter ignores the assigned value
    /// and only clears the cache.
    /// </summary>
    public Version Version {
      get {
        if (_Version == null) {
          _Version = Get_Version();
        }
        return _Version;
      }
      set {
        _Version = null;
      }
    } // Version


    public static bool Is_Remoting_Client {
      get {
        return (Client_Channel != null);
      }
    }

    public static bool Is_Remoting_Server {
      get {
        return (Server_Channel != null);
      }
    }


    public static string Remoting_Host {
      get { return _Remoting_Host; }
    }

    public static int Remoting_Port   {
      get { return _Remoting_Port; }
    }



    /// <summary>
    /// Stores the context in UIThreadEventRaiser, which Fire_Event uses for every event.
    /// </summary>
    public static void Run_Events_On_UI_Thread(SynchronizationContext context) {
      UIThreadEventRaiser.Define_Context(context);
    }


    public static DriverFactoryList Driver_Factories { get; private set; }


    public IAdapterDriver Driver { get; private set; }


    /// <summary>
    /// This and the interface views below cast Driver and return null when the driver does not
    /// implement that type; request methods check them and return UnsupportedFeature.
    /// </summary>
    public SAADriver Driver_SAA {
      get { return Driver as SAADriver; }
    }


    public int Driver_Number { get; private set; }


    /// <summary>
    /// The driver object's hash code forms the lock key, so requests on one adapter are serialized
    /// while adapters with different drivers lock separately.
    /// </summary>
    private string SAA_Mutex_Key {
      get { return Driver.GetHashCode().ToString(); }
    }


    protected ISMBusAdapterDriver Driver_SMBus {
      get { return Driver as ISMBusAdapterDriver; }
    }


    protected II2CAdapterDriver Driver_I2C {
      get { return Driver as II2CAdapterDriver; }
    }


    protected IAdapterDriverExtras Driver_Optional {
      get { return Driver as IAdapterDriverExtras; }
    }


    protected IAdapterDriverUSB2GPIO2 Driver_USB2GPIO2 {
      get { return Driver as IAdapterDriverUSB2GPIO2; }
    }


    /// <summary>
    /// Registers the two built-in factories first; factories added later are queried after them, so
    /// built-in adapters get the lowest numbers.
    /// </summary>
    static SMBusAdapter() {
      Driver_Factories = new DriverFactoryList();
      Register_Driver(new SAADriverFactory());
      Register_Driver(new USB2GPIO2DriverFactory());
    } // static ctor


    // ============================================================
    // public static methods / functions
    // ============================================================
    public SMBusAdapter() {
      // Adapters are built only by Discover, through the private constructor.
      throw new Exception("do not call a constructor; invoke SMBusAdapter.Discover()");
    } // ctor

    /// <summary>
    /// When the driver supports the extras interface, gives it a back-reference to this adapter and
    /// subscribes to its detach and reattach events.
    /// </summary>
    private SMBusAdapter(int number, IAdapterDriver driver) {
      Number      = number;
      Driver      = driver;

      if (Driver_Optional != null) {
        Driver_Optional.Adapter         = this;
        Driver_Optional.AdapterDetached += Driver_Optional_AdapterDetached;
        Driver_Optional.AdapterReattached += Driver_Optional_AdapterReattached;
      }
    } // ctor


    /// <summary>
    /// Last level seen for each signal line: key 0 is SMBALERT#, and control lines use their line
    /// number. An update event fires only when a level is new or different.
    /// </summary>
    private Dictionary<int, LogicLevel> Old_Signal_Lines = new Dictionary<int, LogicLevel>();


    /// <summary>
    /// Sends again each cached setting that was ever set successfully, in the order speed, PEC,
    /// parallel mode. It then clears the remembered line levels, so the next poll or set of any
    /// line reports it as an update, and finally raises USBReattached.
    /// </summary>
    private void Driver_Optional_AdapterReattached(object sender, EventArgs e) {
      if (_Bus_Speed.HasValue) Set_Bus_Speed(_Bus_Speed.Value);

      if (_Pec_Enabled.HasValue) Set_PEC_Enabled(_Pec_Enabled.Value);

      if (Driver_Optional != null && _Parallel_Mode_Enabled.HasValue) {
        Set_Parallel_Mode(_Parallel_Mode_Enabled.Value);
      }

      Old_Signal_Lines.Clear();

      OnUSBReattached(this);
    } // Driver_Optional_AdapterReattached


    private void Driver_Optional_AdapterDetached(object sender, EventArgs e) {
      OnUSBDetached(this);
    } // Driver_Optional_AdapterDetached


    public override object InitializeLifetimeService() {
      return null; // the remoted object never expires
    } // InitializeLifetimeService


    /// <summary>
    /// Forwards the question to the driver.
    /// </summary>
    public bool Is_Feature_Supported(SAAFeature feature) {
      return Driver.Is_Feature_Supported(feature);
    }
    

    public static void Measure_Remoting_Client_Speed(SMBusAdapter adapter, int num_requests) {
      // Turns exceptions on so any failure stops the run, and restores the previous flag in
      // finally.
      var default_exceptions_on_error = Exceptions_On_Error;
      Exceptions_On_Error = true;

      try {
        // One untimed call before timing starts; then num_requests calls are timed, and min, max
        // and the average are printed. With num_requests 0 the loop is skipped, the average is
        // 0.0/0 (NaN) and Min prints double.MaxValue.
        adapter.Get_Control();

        double min = double.MaxValue;
        double max = 0.0;
        double sum = 0.0;

        Stopwatch timer = new Stopwatch();

        for (int count = 1; count <= num_requests; count++) {
          timer.Restart();
          adapter.Get_Control();
          var elapsed = timer.Elapsed.TotalMilliseconds;

          min = Math.Min(min, elapsed);
          max = Math.Max(max, elapsed);
          sum += elapsed;

          ConsoleApp.WriteLine("Request #{0,3:N0}:  {1,4:N0} msec", count, elapsed);
        }
        timer.Stop();

        ConsoleApp.WriteLine();

        ConsoleApp.WriteLine("{:N1} sec elapsed for {} getControl requests", sum / 1000.0, num_requests);
        ConsoleApp.WriteLine("Avg: {:N0} msec, Min: {:N0} msec, Max: {:N0} msec", sum / num_requests, min, max);
      } finally {
        Exceptions_On_Error = default_exceptions_on_error;
      }
    } // Measure_Remoting_Client_Speed


    public static void Measure_Remoting_Client_Speed(int num_requests) {
      // Uses the default adapter and throws if nothing has been discovered.
      if (Num_Adapters == 0) {
        throw new Exception("no adapters discovered yet");
      }
      Measure_Remoting_Client_Speed(Adapter, num_requests);
    } // Measure_Remoting_Client_Speed


    /// <summary>
    /// Appends without checking for duplicates, so a factory registered twice is queried twice by
    /// Discover.
    /// </summary>
    public static void Register_Driver(IAdapterDriverFactory factory) {
      Driver_Factories.Add(factory);
    } // Register_Driver


    public override string ToString() {
      return "Adapter #"+Number+" [ " + Driver.Long_Name + " ]";
    }


    public static int Discover() {
      // Holds the "discover" lock for the whole rebuild; on remoting clients this lock does
      // nothing.
      try {
        Lock_Discover();
        
        // Existing adapters are disposed and the list cleared first, so any references callers
        // still hold point to disposed adapters.
        Undiscover();
        int number = 0;

        if (Is_Remoting_Client) {
          // The server numbers these adapters, and no AdapterFound event fires on the client.
          _Adapters.AddRange(Remoting_Helper.Discover());
        }
        else {
          // Numbering continues across factories: two drivers from the first factory and one from
          // the second become adapters 1, 2 and 3. A factory that returns null is skipped.
          foreach (var factory in Driver_Factories) {
            var drivers = factory.Discover();
            if (drivers == null) continue;

            foreach (var driver in drivers) {
              var adapter = new SMBusAdapter(++number, driver);

              Adapters.Add(adapter);

              // AdapterFound fires before the version is read.
              OnAdapterDiscovered(number, adapter);

              // explicitly get version to get drivers to setup
              adapter._Version = adapter.Get_Version();
              Logger.GInfo("Found adapter #{}, {} v{}", number, driver.Short_Name, adapter.Version);
            } // foreach driver in drivers
          } // foreach factory in Driver_Factories
        } // else local discover
        
        return Num_Adapters;
      } finally {
        Unlock_Discover();
      }
    } // Discover


    public static int? Find_Adapter(ControlLines control_lines) {
      Discover();

      var adapters = SMBusAdapter.Adapters;

      if (adapters.Count == 0) {
        throw new TIException("Need at least 1 adapter");
      }

      foreach (SMBusAdapter adapter in adapters) {
        byte read_mask  = 0;
        byte write_data = 0xff;
        byte read_data  = 0;

        adapter.GPIO_Read_Write(read_mask, write_data, ref read_data);

        bool this_adapter_found = true;

        for (int control_line_index = 1; control_line_index <= control_lines.Length; control_line_index++) {
          var desired_polarity = control_lines[control_line_index];
          if (desired_polarity == null) continue; // given a value of X

          var response_polarity = adapter.Get_Control(control_line_index);

          // Only an exact High or Low match goes on to the next line; anything else rejects this
          // adapter.
          if (response_polarity.Level == LogicLevel.High && control_lines[control_line_index] == LogicLevel.High) {
            continue;
          }

          if (response_polarity.Level == LogicLevel.Low && control_lines[control_line_index] == LogicLevel.Low) {
            continue;
          }

          this_adapter_found = false;
          break;
        } // for use_control index/line number

        if (this_adapter_found) return adapter.Number;
      } // for
      return null;
    } // Find_Adapter


    [Serializable]
    public enum ControlLine {
      CONTROL_1 = 0,
      CONTROL_2,
      CONTROL_3,
      CONTROL_4,
      CONTROL_5,
    }

    [Serializable]
    public class ControlLines {
      public LogicLevel? this[ControlLine line] {
        get {
          return this[(int)line + 1];
        }
        set {
          this[(int)line + 1] = value;
        }
      }

      public LogicLevel? this[int number] {
        get {
            if (number < 1 || number > 5) {
                throw new TIException("Control lines must be from 1-5. There is no control line with number: " + number);
            }

          return _Control_Lines[number - 1];
        }
        set {
            if (number < 1 || number > 5) {
                throw new TIException("Control lines must be from 1-5. There is no control line with number: " + number);
            }
          _Control_Lines[number - 1] = value;
        }
      }

      /// <summary>
      /// Always 5; Find_Adapter loops up to this value.
      /// </summary>
      public int Length = 5;

      private LogicLevel?[] _Control_Lines;

      public ControlLines() {
        _Control_Lines = new LogicLevel?[5];
      }

      public ControlLines(string arg_value): this() {
        if (arg_value.Length != 5) {
          throw new Exception("must be 5 characters consisting of 'X', 'H' or 'L'");
        }

        var string_value = arg_value.ToLower();

        var invalid = Regex.Match(string_value, "[^xlh]+");
        if (invalid.Success) {
          throw new Exception("invalid characters only 'X', 'H', or 'L' are allowed and case can be upper or lower. Value is:"+string_value);
        }

        for (int Index = 0; Index < 5; Index++) {
          var c = string_value[Index];

          switch (c) {
            case 'h': this[Index+1] = LogicLevel.High; break;
            case 'l': this[Index+1] = LogicLevel.Low;  break;
            case 'x': this[Index+1] = null;            break;
            default:  throw new Exception("invalid characters only 'X', 'H', or 'L' are allowed and case can be upper or lower.");
          }
        }
      } // ctor
    } // class ControlLines
 

    public static void Undiscover() {
      // Disposes every adapter, which disposes its driver, then empties the list and sets the
      // default adapter number back to 1.
      if (Adapters == null) return;

      foreach (SMBusAdapter a in Adapters) {
        a.Dispose();
      }
      Adapters.Clear();
      Reset_Default_Adapter_Number();
    } // Undiscover


    private static void Reset_Default_Adapter_Number() {
      Default_Adapter_Num = 1;
    } // Reset_Default_Adapter_Number


    // ============================================================
    // SAA commands
    // ============================================================


    // --- Byte ---

    /// <summary>
    /// Reserved for test purposes only.
    /// </summary>
    // a device addressed with ReceiveByte is read from.
    public ByteEncodedResult Receive_Byte(byte addr) {
      // Wraps the out-parameter form, filling the result's data byte and its status in one call.
      var result = new ByteEncodedResult();
      result.SAA_Status = Receive_Byte(addr, out result.Data.Byte);
      return result;
    }

    /// <summary>
    /// Reserved for test purposes only.
    /// </summary>
    // a device addressed with ReceiveByte is read from.
    public SAAStatus Receive_Byte(byte addr, out byte data) {
      // Shows the pattern most request methods follow: lock, describe the request, check that the
      // driver speaks SMBus and that the address is 7-bit, check attachment, call the driver,
      // record any data read, then Release. Early exits also go through Release, so listeners see
      // failed requests too. The finally Unlock_SAA runs after Release has already unlocked, and
      // does nothing.
      try {
        Lock_SAA();
        // Assigned before any early return, because an out parameter must be set on every path.
        data = 0;

        Current_Request              = new SAAWithAddressRequest(SAARequestID.ReceiveByte, SAADriver.SAAResponseID.receiveByteResponse, true, addr);
        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Receive_Byte(addr, out data);
        if (status == SAAStatus.Success) Current_Request.Set_Received(data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Receive_Byte


    /// <summary>
    /// Read a byte of data from an SMBus device, using the SMBus command with a given code.
    /// </summary>
    public ByteEncodedResult Read_Byte(byte addr, byte cmd_code) {
      var result = new ByteEncodedResult();
      result.SAA_Status = this.Read_Byte(addr, cmd_code, out result.Data.Byte);
      return result;
    }


    /// <summary>
    /// Read a byte of data from an SMBus device, using the SMBus command with a given code.
    /// </summary>
    public SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data) {
      try {
        Lock_SAA();
        data = 0;

        Current_Request              = new SAASMBusRequest(SAARequestID.ReadByte, SAADriver.SAAResponseID.readByteResponse, true, addr, cmd_code);
        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Read_Byte(addr, cmd_code, out data);
        if (status == SAAStatus.Success) Current_Request.Set_Received(data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Read_Byte


    // --- WORD ---

    /// <summary>
    /// Read a short of data from an SMBus device, using the SMBus command with a given code and data.
    /// </summary>
    public WordEncodedResult Read_Word(byte addr, byte cmd_code) {
      var result = new WordEncodedResult(true);
      // Bytes[0] receives the high byte and Bytes[1] the low byte from the driver's out
      // parameters.
      result.SAA_Status = Read_Word(addr, cmd_code, out result.Data.Bytes[0], out result.Data.Bytes[1]);
      return result;
    }


    /// <summary>
    /// Read a short of data from an SMBus device, using the SMBus command with a given code and data.
    /// </summary>
    public SAAStatus Read_Word(byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte) {
      try {
        Lock_SAA();
        lo_byte = hi_byte   = 0;

        Current_Request              = new SAASMBusRequest(SAARequestID.ReadWord, SAADriver.SAAResponseID.readWordResponse, true, addr, cmd_code);
        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Read_Word(addr, cmd_code, out hi_byte, out lo_byte);
        if (status == SAAStatus.Success) Current_Request.Set_Received(hi_byte, lo_byte);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Read_Word


    public BlockEncodedResult Read_Block(byte addr, byte cmd_code) {
      return Read_Block(addr, cmd_code, false);
    } // Read_Block


    /// <summary>
    /// Wraps whatever array the out call leaves, which is empty after an early failure.
    /// </summary>
    public BlockEncodedResult Read_Block(byte addr, byte cmd_code, bool block96) {
      byte[] data;
      return new BlockEncodedResult(Read_Block(addr, cmd_code, out data, block96), data);
    } // Read_Block


    public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data) {
      return Read_Block(addr, cmd_code, out data, false);
    } // Read_Block


    public SAAStatus Read_Extended_Byte(byte address, byte command, byte extended_command, out int data) {
      try {
        // Extended byte read, available only with a USB2GPIO2 driver. The extended command byte
        // goes into the request's Data rather than its sub-command, so RequestComplete shows
        // SMBus_Sub_Command as null. Only the address is validated; the SMBus-interface and
        // attachment checks of the standard reads are not made.
        Lock_SAA();

        Current_Request = new SAASMBusRequest(SAARequestID.ReadByteExtended, SAADriver.SAAResponseID.readByteExtendedResponse, true, address, command, extended_command);
        data = 0;

        if (Driver_USB2GPIO2 == null) return Release(SAAStatus.UnsupportedFeature);

        var status = this.Validate_Address(address);
        if (status != SAAStatus.Success) return Release(status);

        status = Driver_USB2GPIO2.Read_Extended_Byte(address, command, extended_command, out data);
        
        Current_Request.Set_Received((byte)data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Read_Extended_Byte


    public SAAStatus Read_Extended_Word(byte address, byte command, byte extended_command, out int data) {
      try {
        Lock_SAA();

        Current_Request = new SAASMBusRequest(SAARequestID.ReadWordExtended, SAADriver.SAAResponseID.readWordExtendedResponse, true, address, command, extended_command);
        data = 0;

        if (Driver_USB2GPIO2 == null) return Release(SAAStatus.UnsupportedFeature);

        var status = this.Validate_Address(address);
        if (status != SAAStatus.Success) return Release(status);

        status = Driver_USB2GPIO2.Read_Extended_Word(address, command, extended_command, out data);
        
        // The int result is cut to 16 bits before BitUtils turns it into bytes for the record, so
        // only the low 16 bits appear in Received.
        Current_Request.Set_Received(BitUtils.From_Int16((short)data));
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Read_Extended_Word




    public SAAStatus Write_Extended_Byte(byte address, byte command, byte extended_command, int data) {
      try {
        Lock_SAA();

        Current_Request = new SAASMBusRequest(SAARequestID.WriteByteExtended, SAADriver.SAAResponseID.writeByteExtendedResponse, true, address, command, extended_command);
        // Replaces the Data set from the extended command with the data byte; only the low 8 bits
        // of data are recorded, while the driver gets the full int.
        Current_Request.Set_Written((byte)data);

        if (Driver_USB2GPIO2 == null) return Release(SAAStatus.UnsupportedFeature);

        var status = this.Validate_Address(address);
        if (status != SAAStatus.Success) return Release(status);

        status = Driver_USB2GPIO2.Write_Extended_Byte(address, command, extended_command, data);
        
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Write_Extended_Byte


    public SAAStatus Write_Extended_Word(byte address, byte command, byte extended_command, int data) {
      try {
        Lock_SAA();

        Current_Request = new SAASMBusRequest(SAARequestID.WriteWordExtended, SAADriver.SAAResponseID.writeWordExtendedResponse, true, address, command, extended_command);
        // The full 32-bit value is converted for the record; the driver gets data unchanged.
        Current_Request.Set_Written(BitUtils.From_Int32(data));

        if (Driver_USB2GPIO2 == null) return Release(SAAStatus.UnsupportedFeature);

        var status = this.Validate_Address(address);
        if (status != SAAStatus.Success) return Release(status);

        status = Driver_USB2GPIO2.Write_Extended_Word(address, command, extended_command, data);
        
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Write_Extended_Word








    public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data, bool block96) {
      try {
        Lock_SAA();
        data = new byte[0];

        // The request is labelled BlockRead96 or BlockRead according to block96.
        if (block96) Current_Request = new SAASMBusRequest(SAARequestID.BlockRead96, SAADriver.SAAResponseID.blockRead96Response, true, addr, cmd_code);
        else         Current_Request = new SAASMBusRequest(SAARequestID.BlockRead,   SAADriver.SAAResponseID.blockReadResponse,   true, addr, cmd_code);

        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        // The 96-byte read goes to readBlock96 only when the driver is an SAADriver; any other
        // SMBus driver handles a block96 request with its ordinary Read_Block.
        if (!block96 || Driver_SAA == null) status = Driver_SMBus.Read_Block(addr, cmd_code, out data);
        else                                status = Driver_SAA.readBlock96(addr, cmd_code, out data);

        if (status == SAAStatus.Success) Current_Request.Set_Received(data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Read_Block


    /// <summary>
    /// Transmits a single byte to a device addressed with SMBA and having a given command code. No command code or data  bytes are sent, the device is expected to ignore the command code byte (and data bytes if they are obviously sent).
    /// </summary>
    public SAAStatus Send_Byte(byte addr, byte cmd_code) {
      try {
        Lock_SAA();

        // The command code is the only byte sent to the device.
        Current_Request              = new SAASMBusRequest(SAARequestID.SendByte, SAADriver.SAAResponseID.sendByteResponse, true, addr, cmd_code);
        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Send_Byte(addr, cmd_code);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Send_Byte


    /// <summary>
    /// Write a byte to an SMBus device with a given command code.
    /// </summary>
    public SAAStatus Write_Byte(byte addr, byte cmd_code, string hex_data) {
      // Parse_Hex_Byte turns the text into a byte; parse errors come from BitUtils.
      return Write_Byte(addr, cmd_code, BitUtils.Parse_Hex_Byte(hex_data));
    }


    /// <summary>
    /// Write a byte to an SMBus device with a given command code.
    /// </summary>
    public SAAStatus Write_Byte(byte addr, byte cmd_code, byte data) {
      try {
        Lock_SAA();

        Current_Request              = new SAASMBusRequest(SAARequestID.WriteByte, SAADriver.SAAResponseID.writeByteResponse, true, addr, cmd_code);
        Current_Request.Set_Written(data);
        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Write_Byte(addr, cmd_code, data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Write_Byte


    // --- WORD ---

    /// <summary>
    /// Write a short to an SMBus device with a given command code.
    /// </summary>
    public SAAStatus Write_Word(byte addr, byte cmd_code, string hex_word) {
      // Parsed bytes keep their text order, so the first byte in the string becomes the high byte.
      return Write_Word(addr, cmd_code, BitUtils.Parse_Hex_Bytes(hex_word, reverse: false, preserve_leading_zeros: false));
    }


    /// <summary>
    /// Write a short to an SMBus device with a given command code. The hibyte comes first.
    /// </summary>
    public SAAStatus Write_Word(byte addr, byte cmd_code, byte[] word) {
      // word[0] is the high byte and word[1] the low byte; an array shorter than 2 throws
      // IndexOutOfRangeException.
      return Write_Word(addr, cmd_code, word[0], word[1]);
    }


    /// <summary>
    /// Write a short to an SMBus device with a given command code. MSP430 devices require a custom implementation.
    /// </summary>
    public SAAStatus Write_Word_MSP430(byte addr, byte cmd_code, byte hi_byte, byte lo_byte) {
      // With PEC on, the whole write is built as a raw I2C frame instead of going through
      // Write_Word: the address shifted left by one, the command, a byte count of 2, the low byte
      // then the high byte, an SMBus CRC-8 over those five bytes, and 0xff. For addr 0x2A the
      // frame starts with 0x54. Convert.ToByte throws OverflowException for addr 128 or above,
      // because 256 does not fit a byte. When PEC is off or unknown (null), it falls back to
      // Write_Word.
      if (PEC_Enabled() == true) {
        var to_write = new byte[7];

        to_write[0]  = Convert.ToByte(addr * 2); // device address
        to_write[1]  = cmd_code;          // command code
        to_write[2]  = 2;                 // byte count
        to_write[3]  = lo_byte;           // low  data byte
        to_write[4]  = hi_byte;           // high data byte
        to_write[5]  = BitUtils.SMBus_CRC8(to_write, 5);
        to_write[6]  = 0xff;              // sentinel

        return I2C_Write_Generic(to_write);
      } else {
        return Write_Word(addr, cmd_code, hi_byte, lo_byte);
      }
    } // Write_Word_MSP430


    /// <summary>
    /// Write a short to an SMBus device with a given command code.
    /// </summary>
    public SAAStatus Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte) {
      try {
        Lock_SAA();

        Current_Request              = new SAASMBusRequest(SAARequestID.WriteWord, SAADriver.SAAResponseID.writeWordResponse, true, addr, cmd_code);
        Current_Request.Set_Written(hi_byte, lo_byte);
        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Write_Word(addr, cmd_code, hi_byte, lo_byte);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Write_Word


    /// <summary>
    /// Write a block of data to an SMBus device with a given command code. MSP430 devices require a custom implementation.
    /// </summary>
    public SAAStatus Write_Block_MSP430(byte addr, byte cmd_code, byte[] data) {
      // Same raw framing for a block: address times 2, command, length, the data, a CRC-8 over
      // everything before it, then 0xff. Three data bytes give an eight-byte frame with the CRC at
      // index 6. (byte)data.Length keeps only the low 8 bits for blocks longer than 255 bytes.
      if (PEC_Enabled() == true) {
        var to_write = new byte[data.Length + 5];

        to_write[0]  = Convert.ToByte(addr * 2); // device address
        to_write[1]  = cmd_code;          // command code
        to_write[2]  = (byte)data.Length;
        data.CopyTo(to_write, 3);
        to_write[to_write.Length - 2] = BitUtils.SMBus_CRC8(to_write, to_write.Length - 2);
        to_write[to_write.Length - 1] = 0xff; // sentinel

        return I2C_Write_Generic(to_write);
      } else {
        return Write_Block(addr, cmd_code, data.Length, data);
      }
    } // Write_Block_MSP430


    public SAAStatus Write_Block(byte addr, byte cmd_code, byte[] data) {
      return Write_Block(addr, cmd_code, data.Length, data, false);
    } // Write_Block


    public SAAStatus Write_Block(byte addr, byte cmd_code, byte[] data, bool block_workaround) {
      return Write_Block(addr, cmd_code, data.Length, data, block_workaround);
    } // Write_Block


    public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data) {
      return Write_Block(addr, cmd_code, len, data, false);
    } // Write_Block


    public SAAStatus Write_Block(byte addr, byte cmd_code, string hex_bytes) {
      return Write_Block(addr, cmd_code, BitUtils.Parse_Hex_Bytes(hex_bytes, reverse: false, preserve_leading_zeros: false));
    } // Write_Block


    /// <summary>
    /// Write a block of data to an SMBus device with a given command code.
    /// </summary>
    public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data, bool block_workaround) {
      try {
        Lock_SAA();

        // The length only chooses the logged request type: below 96 is BlockWrite, 96 and above is
        // BlockWrite96, and both reach the same driver Write_Block with len. Only the first len
        // bytes are recorded.
        if (len < 96) Current_Request    = new SAASMBusRequest(SAARequestID.BlockWrite,   SAADriver.SAAResponseID.blockWriteResponse,   true, addr, cmd_code);
        else          Current_Request    = new SAASMBusRequest(SAARequestID.BlockWrite96, SAADriver.SAAResponseID.blockWrite96Response, true, addr, cmd_code);
        Current_Request.Set_Written(len, data);

        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Write_Block(addr, cmd_code, len, data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Write_Block


    public WordEncodedResult Process_Call(byte addr, byte cmd_code, byte writeHi, byte writeLo) {
      var result = new WordEncodedResult(true);
      // Bytes[0] receives the high byte read and Bytes[1] the low byte.
      result.SAA_Status = Process_Call(addr, cmd_code, writeHi, writeLo, out result.Data.Bytes[0], out result.Data.Bytes[1]);
      return result;
    } // Process_Call


    // multi-word things
    public SAAStatus Process_Call(byte addr, byte cmd_code, byte writeHi, byte writeLo, out byte readHi, out byte readLo) {
      // Writes one word and reads one back; the bytes read are recorded only on success.
      try {
        Lock_SAA();

        readLo = readHi  = 0;

        Current_Request              = new SAASMBusRequest(SAARequestID.ProcessCall, SAADriver.SAAResponseID.processCallResponse, true, addr, cmd_code);
        Current_Request.Set_Written(writeHi, writeLo);

        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Process_Call(addr, cmd_code, writeHi, writeLo, out readHi, out readLo);
        if (status != SAAStatus.Success) return Release(status);

        Current_Request.Set_Received(readHi, readLo);
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    } // Process_Call


    public BlockEncodedResult Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, byte[] write_block) {
      var result = new BlockEncodedResult();
      var data   = new byte[0];
      // The whole write_block length is used as the byte count, and the array read_block ends up
      // with (empty after an early failure) is wrapped in a PMBusBlock.
      result.SAA_Status = Block_Write_Block_Read_Process_Call(addr, cmd_code, write_block.Length, write_block, ref data);
      result.Data = new PMBusBlock(data);
      return result;
    } // Block_Write_Block_Read_Process_Call


    public SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, int byteCount, byte[] write_block, ref byte[] read_block) {
      try {
        Lock_SAA();
        // read_block is replaced, not filled: it becomes an empty array at once, then whatever
        // array the driver returns.
        read_block = new byte[0];

        Current_Request               =   new SAASMBusRequest(SAARequestID.BlockProcessCall, SAADriver.SAAResponseID.blockReadProcessCallResponse, true, addr, cmd_code);
        Current_Request.Set_Written(byteCount, write_block);

        var status = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (status != SAAStatus.Success) return Release(status);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        status = Driver_SMBus.Block_Write_Block_Read_Process_Call(addr, cmd_code, byteCount, write_block, out read_block);
        if (status != SAAStatus.Success) return Release(status);

        Current_Request.Set_Received(read_block);
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    } // Block_Write_Block_Read_Process_Call


    public bool? PEC_Enabled() {
      // Returns the cached value without asking the device; null until Set_PEC_Enabled succeeds.
      return _Pec_Enabled;
    } // PEC_Enabled


    public bool? Parallel_Mode_Enabled() {
      return _Parallel_Mode_Enabled;
    } // Parallel_Mode_Enabled


    /// <summary>
    /// The cache is updated and SettingUpdated raised only after the driver accepts the change, so
    /// a failure keeps the previous value.
    /// </summary>
    public SAAStatus Set_PEC_Enabled(bool enabled) {
      try {
        Lock_SAA();
        Log.Info("Setting PEC mode on SAA #{} to {}", Number, enabled);

        Current_Request              = new SAARequest(SAARequestID.SetPecMode, SAADriver.SAAResponseID.enablePecResponse, true);
        Current_Request.Set_Written(enabled ? "PEC" : "No PEC");

        if (Driver_SMBus == null) return Release(SAAStatus.UnsupportedFeature);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        var status = Driver_SMBus.Set_PEC_Enabled(enabled);
        if (status != SAAStatus.Success) return Release(status);

        _Pec_Enabled = enabled;
        OnSettingUpdated();

        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    } // Set_PEC_Enabled


    public SAAStatus Set_Bus_Mode(BusMode bus_mode) {
      return Set_Parallel_Mode(bus_mode == BusMode.Parallel);
    } // Set_Bus_Mode


    public BusMode? Get_Bus_Mode() {
      // Maps the cached parallel flag: true to Parallel, false to Serial, null to null.
      if (!Get_Parallel_Mode().HasValue) return null;
      return (Get_Parallel_Mode().Value ? BusMode.Parallel : BusMode.Serial);
    } // Get_Bus_Mode


    public SAAStatus Set_Parallel_Mode_If_Update(bool enabled) {
      // Skips the request when the cache already matches; a null cache never matches, so the first
      // call always sends.
      if (Parallel_Mode_Enabled() == enabled) return SAAStatus.Success;
      return Set_Parallel_Mode(enabled);
    }


    public SAAStatus Set_Parallel_Mode(bool enabled) {

      // This check comes before locking and without Release, so the status is returned directly,
      // with no RequestComplete or Warning event and no exception even when Exceptions_On_Error is
      // set.
      if (!Is_Feature_Supported(SAAFeature.ParallelMode)) {
        return SAAStatus.SAAFirmwareDoesNotSupportParallelMode;
      }

      try {
        Lock_SAA();
        Log.Info("Setting parallel mode on SAA #{} to {}", Number, enabled);
        Current_Request              = new SAARequest(SAARequestID.SetBusMode, SAADriver.SAAResponseID.setParallelModeResponse, true);
        Current_Request.Set_Written(enabled ? "Parallel" : "Serial");

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        // Parallel mode is set through the extras interface, not the SMBus one.
        var status = Driver_Optional.Set_Parallel_Mode(enabled);
        if (status != SAAStatus.Success) return Release(status);

        _Parallel_Mode_Enabled = enabled;
        OnSettingUpdated();
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    } // Set_Parallel_Mode


    public bool? Get_Parallel_Mode() {
      return _Parallel_Mode_Enabled;
    } // Get_Parallel_Mode


    public MajorSettings Get_Major_Settings() {
      // Bus speed may come from a live USB2GPIO2 query; mode and PEC come from the cache.
      return new MajorSettings {
        Mode  = Get_Bus_Mode(),
        PEC   = PEC_Enabled(),
        Speed = Get_Bus_Speed(),
      };
    } // Get_Major_Settings


    // force = force the setting of any of the settings to the newly specified settings, even if the old setting was the same (use this after a reattach, to force the setting to be applied to the new attachment)
    public SetMajorResult Set_Major_Settings(BusSpeed? speed, bool? enable_pec, BusMode? mode, bool force) {
      // Each setting is sent only when it is given and either differs from the cache or force is
      // true; bus mode is also skipped when the firmware lacks parallel mode. Had_Set_Error is
      // true if any attempted set failed, and Orig and New show what changed. With
      // Exceptions_On_Error set, the first failure throws out of this method instead.
      var result = new SetMajorResult { Orig = Get_Major_Settings() };
      var status = false;

      if (speed.HasValue && (speed != _Bus_Speed || force)) {
        status |= Set_Bus_Speed(speed.Value) != SAAStatus.Success;
      }

      if (enable_pec.HasValue && (enable_pec != _Pec_Enabled || force)) {
        status |= Set_PEC_Enabled(enable_pec.Value) != SAAStatus.Success;
      }

      if (Is_Feature_Supported(SAAFeature.ParallelMode) && mode.HasValue && (mode != Get_Bus_Mode() || force)) {
        status |= Set_Bus_Mode(mode.Value) != SAAStatus.Success;
      }

      result.Had_Set_Error = status;
      result.New           = Get_Major_Settings();

      return result;
    } // Set_Major_Settings


    public SetMajorResult Set_UCD_ROM_Settings() {
      // Forces PEC on and serial bus mode, and leaves the bus speed alone.
      return Set_Major_Settings(null, true, BusMode.Serial, true);
    }

    public SetMajorResult Set_UCD_ROM_Settings(bool never_throw_exceptions) {
      // Turns exceptions off for the call when asked, then puts the previous flag back.
      var exceptions_on_error = Exceptions_On_Error;
      if (never_throw_exceptions) Exceptions_On_Error = false;

      var result = Set_Major_Settings(null, true, BusMode.Serial, true);
      
      if (never_throw_exceptions) Exceptions_On_Error = exceptions_on_error;
      return result;
    } // Set_UCD_ROM_Settings


    // null = do not change/respect this setting
    // force = force the setting of any of the settings to the newly specified settings, even if the old setting was the same (use this after a reattach, to force the setting to be applied to the new attachment)
    public SAAStatus Set_Major_Settings(MajorSettings settings, bool force) {
      // Same rules as the other overload, but returns a single status: the last failing
      // sub-status, or Success if none failed. lock(this) serializes callers on this adapter
      // within the process; each setter still takes the adapter mutex for itself.
      lock (this) {
        SAAStatus? status = null;

        if (settings.Speed.HasValue && (settings.Speed != _Bus_Speed || force)) {
          var sub_status = Set_Bus_Speed(settings.Speed.Value);
          if (sub_status != SAAStatus.Success) status = sub_status;
        }

        if (settings.PEC.HasValue && (settings.PEC != _Pec_Enabled || force)) {
          var sub_status = Set_PEC_Enabled(settings.PEC.Value);
          if (sub_status != SAAStatus.Success) status = sub_status;
        }

        if (Is_Feature_Supported(SAAFeature.ParallelMode) && settings.Mode.HasValue && (settings.Mode != Get_Bus_Mode() || force)) {
          var sub_status = Set_Bus_Mode(settings.Mode.Value);
          if (sub_status != SAAStatus.Success) status = sub_status;
        }

        return status.HasValue ? status.Value : SAAStatus.Success;
      }
    } // Set_Major_Settings


    public SAAStatus Group_Command(byte[] buf) {
      try {
        Lock_SAA();

        Current_Request              = new SAARequest(SAARequestID.GroupCommand, SAADriver.SAAResponseID.groupCommandResponse, true);
        // Only the text "GROUP command" is recorded, not the bytes of buf, which go to the driver
        // unchanged.
        Current_Request.Set_Written("GROUP command");

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        var status = Driver_SMBus.Send_Group_Command(buf);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // Group_Command


    public LogicLevelResult Get_SMBus_Alert() {
      try {
        Lock_SAA();

        // Polls the SMBALERT# line. The event fires on the first poll after discovery or reattach
        // and on each change after that. Release runs before the event is raised, so handlers run
        // after the adapter lock has been given up.
        Current_Request = new SAARequest(SAARequestID.PollPmbusSignalLines, SAADriver.SAAResponseID.pollPmbusSignalLinesResponse, false);

        var ret_val = new LogicLevelResult();

        // A detached adapter returns the newly created result without asking the driver.
        if (!Is_Attached) {
          Release(SAAStatus.AdapterDetached);
          return ret_val;
        }

        LogicLevel level;
        ret_val.SAA_Status = Driver_SMBus.Get_SMBusAlert(out level);
        ret_val.Level      = level;

        if (!ret_val.Success) {
          Release(ret_val.SAA_Status);
          return ret_val;
        }

        Current_Request.Set_Received("SMBALERT# is " + ret_val.Level);

        var update_fired = !Old_Signal_Lines.ContainsKey(0) || Old_Signal_Lines[0] != ret_val.Level; // save before updating Old_Signal_Lines
        Old_Signal_Lines[0] = ret_val.Level;

        Release(SAAStatus.Success);
        if (update_fired) OnSMBusAlertLineUpdated(this, ret_val.Level);
        return ret_val;
      } finally {
        Unlock_SAA();
      }
    }


    public LogicLevelResult Get_Control(int control_line_number) {
      try {
        Lock_SAA();

        // Same polling pattern as Get_SMBus_Alert, keyed by the control line number; the number
        // goes to the driver without any range check here.
        Current_Request = new SAARequest(SAARequestID.PollPmbusSignalLines, SAADriver.SAAResponseID.pollPmbusSignalLinesResponse, false);

        var ret_val = new LogicLevelResult();
      
        if (!Is_Attached) {
          Release(SAAStatus.AdapterDetached);
          return ret_val;
        }

        LogicLevel level;
        ret_val.SAA_Status = Driver_SMBus.Get_Control(control_line_number, out level);
        ret_val.Level      = level;

        if (!ret_val.Success) {
          Release(ret_val.SAA_Status);
          return ret_val;
        }

        Current_Request.Set_Received("CONTROL #" + control_line_number + " is " + ret_val.Level);

        var update_fired = !Old_Signal_Lines.ContainsKey(control_line_number) || Old_Signal_Lines[control_line_number] != ret_val.Level; // save before updating Old_Signal_Lines
        Old_Signal_Lines[control_line_number] = ret_val.Level;

        Release(SAAStatus.Success);
        if (update_fired) OnControlLineUpdated(this, control_line_number, ret_val.Level);
        return ret_val;
      } finally {
        Unlock_SAA();
      }
    }


    public LogicLevelResult Get_Control() {
      return Get_Control(1);
    }


    public SAAStatus Set_Control(LogicLevel logic_level) {
      return Set_Control(1, logic_level);
    } // Set_Control

    
    public SAAStatus Set_Control(bool control_high) {
      // true maps to High and false to Low.
      return Set_Control(Logic_Level(control_high));
    } // Set_Control


    public SAAStatus Set_Control(int control_line_number, bool control_on) {
      return Set_Control(control_line_number, Logic_Level(control_on));
    } // Set_Control


    public SAAStatus Set_Control(int control_line_number, LogicLevel logic_level) {
      try {
        Lock_SAA();

        // The level remembered is the one requested, not one read back. The change event fires
        // before Release, so handlers run while the adapter lock is still held.
        Current_Request   = new SAARequest(SAARequestID.SetControl, SAADriver.SAAResponseID.setControlResponse, false);
        Current_Request.Set_Written("Control #" + control_line_number + " " + logic_level);

        if (!Is_Attached) return Release(SAAStatus.AdapterDetached);

        var status        = Driver_SMBus.Set_Control(control_line_number, logic_level);
        if (status != SAAStatus.Success) return Release(status);

        var update_fired = (!Old_Signal_Lines.ContainsKey(control_line_number) || Old_Signal_Lines[control_line_number] != logic_level); // save before updating Old_Signal_Lines
        Old_Signal_Lines[control_line_number] = logic_level;

        if (update_fired) OnControlLineUpdated(this, control_line_number, logic_level);
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    } // Set_Control


    // ============================================================
    // I2C commands
    // ============================================================
    public SAAStatus I2C_Write(byte addr, byte command, params byte[] data) {
      // params lets data bytes be listed inline, e.g. I2C_Write(0x50, 0x00, 0x12, 0x34) sends two
      // data bytes.
      return I2C_Write(addr, command, data.Length, data);
    } // I2C_Write


    public SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data) {
      try {
        Lock_SAA();

        Current_Request   = new SAASMBusRequest(SAARequestID.I2CWrite, SAADriver.SAAResponseID.i2cWriteResponse, true, addr, command);
        Current_Request.Set_Written(dataLen, data);

        // Needs the I2C interface and a 7-bit address; no attachment check is made.
        if (Driver_I2C == null)     return Release(SAAStatus.UnsupportedFeature);

        var status     = Validate_Address(addr);
        if (status != SAAStatus.Success) return Release(status);

        status         = Driver_I2C.I2C_Write(addr, command, dataLen, data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // I2C_Write


    public BlockEncodedResult I2C_Read(byte addr, byte command, int dataLen) {
      byte[] dataRead;
      // The array from the out call, empty after an early failure, becomes the result block.
      return new BlockEncodedResult {
        SAA_Status = I2C_Read(addr, command, dataLen, out dataRead),
        Data       = new PMBusBlock(dataRead),
      };
    } // I2C_Read


    public SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data) {
      try {
        Lock_SAA();

        // Starts as an empty array, so early returns give back a non-null array; no attachment
        // check is made.
        data            = new byte[0];
        Current_Request = new SAASMBusRequest(SAARequestID.I2CRead, SAADriver.SAAResponseID.i2cReadResponse, true, addr, command);

        if (Driver_I2C == null)     return Release(SAAStatus.UnsupportedFeature);

        var status      = Validate_Address(addr);
        if (status != SAAStatus.Success) return Release(status);

        status          = Driver_I2C.I2C_Read(addr, command, dataLen, out data);
        Current_Request.Set_Received(data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // I2C_Read


    public SAAStatus I2C_Write_Generic(params byte[] data) {
      return I2C_Write_Generic(data.Length, data);
    } // I2C_Write_Generic


    public SAAStatus I2C_Write_Generic(string hex_bytes) {
      return I2C_Write_Generic(BitUtils.Parse_Hex_Bytes(hex_bytes, reverse: false, preserve_leading_zeros: false));
    } // I2C_Write_Generic


    public SAAStatus I2C_Write_Generic(int dataLen, params byte[] data) {
      try {
        Lock_SAA();

        // Raw write with no address check: the caller's bytes include the address byte, as in the
        // frames Write_Word_MSP430 and Write_Block_MSP430 build. Only dataLen bytes are recorded.
        Current_Request              = new SAARequest(SAARequestID.I2CWriteGeneric, SAADriver.SAAResponseID.i2cWriteGenericResponse, true);
        Current_Request.Set_Written(dataLen, data);

        if (Driver_I2C == null)      return Release(SAAStatus.UnsupportedFeature);

        var status                   = Driver_I2C.I2C_Write_Generic(dataLen, data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // I2C_Write_Generic


    public BlockEncodedResult I2C_Read_Generic(int numBytesToWrite, byte[] dataWrite, byte lastWriteByte, int numBytesToRead) {
      // Preallocates numBytesToRead bytes, which the driver may fill or replace through ref.
      var dataRead = new byte[numBytesToRead];
      return new BlockEncodedResult(I2C_Read_Generic(numBytesToWrite, dataWrite, lastWriteByte, numBytesToRead, ref dataRead), dataRead);
    } // I2C_Read_Generic


    public SAAStatus I2C_Read_Generic(int numBytesToWrite, byte[] dataWrite, byte lastWriteByte, int numBytesToRead, ref byte[] dataRead) {
      try {
        Lock_SAA();

        // Passes the write count, the write bytes, lastWriteByte and the read count to the driver
        // unchanged; the write is recorded before the driver is called.
        Current_Request              = new SAARequest(SAARequestID.I2CReadGeneric, SAADriver.SAAResponseID.i2cReadGenericResponse, true);
        Current_Request.Set_Written(numBytesToWrite, dataWrite);

        if (Driver_I2C == null)      return Release(SAAStatus.UnsupportedFeature);

        var status                   = Driver_I2C.I2C_Read_Generic(numBytesToWrite, dataWrite, lastWriteByte, numBytesToRead, ref dataRead);
        Current_Request.Set_Received(dataRead);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // I2C_Read_Generic


    public BlockEncodedResult I2C_Read_Generic_No_Restart(byte address, int numBytesToRead) {
      var dataRead = new byte[numBytesToRead];
      return new BlockEncodedResult(I2C_Read_Generic_No_Restart(address, numBytesToRead, ref dataRead), dataRead);
    } // I2C_Read_Generic


    public SAAStatus I2C_Read_Generic_No_Restart(byte address, int numBytesToRead, ref byte[] data) {
      try {
        Lock_SAA();

        // Recorded with the address but under the generic read request ID; the address is not
        // validated here.
        Current_Request              = new SAAWithAddressRequest(SAARequestID.I2CReadGeneric, SAADriver.SAAResponseID.i2cReadGenericResponse, true, address);

        if (Driver_I2C == null)      return Release(SAAStatus.UnsupportedFeature);

        var status                   = Driver_I2C.I2C_Read_Generic_No_Restart(address, numBytesToRead, ref data);
        Current_Request.Set_Received(data);
        return Release(status);
      } finally {
        Unlock_SAA();
      }
    } // I2C_Read_Generic_No_Restart


    public SAAStatus GPIO_Read_Write(byte readMask, byte writeData, ref byte readData) {
      try {
        Lock_SAA();
        // readData is updated by the driver through ref and recorded only on success. Find_Adapter
        // calls this with mask 0 and data 0xff before it reads control lines.
        Current_Request   = new SAARequest(SAARequestID.GpioReadWrite, SAADriver.SAAResponseID.gpioReadWriteResponse, true);
        Current_Request.Set_Written("readMask 0x" + readMask.ToString("X2") + ", writeData 0x" + writeData.ToString("X2"));

        if (Driver_Optional == null) return SAAStatus.UnsupportedFeature;

        var status   = Driver_Optional.GPIO_Read_Write(readMask, writeData, ref readData);
        if (status != SAAStatus.Success) return Release(status);

        Current_Request.Set_Received(readData);
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    } // GPIO_Read_Write


    public PullupValues Get_Pull_Ups() {
      // Only USB2GPIO2 drivers are asked; for other drivers this returns the cached value, which
      // is null until Set_Pull_Ups succeeds.
      if (Driver_USB2GPIO2 == null) {
        return Pullups;
      }

      try {
        Lock_SAA();

        PullupValues result;
        var status = Driver_USB2GPIO2.Get_Pull_Ups(out result);
        // A failed query returns null, or throws from Release when Exceptions_On_Error is set.
        if (status != SAAStatus.Success) {
          Release(status);
          return null;
        }

        Pullups = result.Clone();
        Release(SAAStatus.Success);
        return result;
      } finally {
        Unlock_SAA();
      }
    } // Get_Pull_Ups


    public SAAStatus Set_Pull_Ups(PullupValues pullups) {
  
      // Checked before locking: a 1 kΩ or 668 Ω alert value throws TIException whatever the driver
      // supports.
      if (pullups.Alert != ResistorValue.Ohm22k && pullups.Alert != ResistorValue.OpenDrain) {
        throw new TIException("Alert pullup of {} is not supported", pullups.Alert);
      }

      try {
        Lock_SAA();
        Current_Request = new SAARequest(SAARequestID.SetPullUps, SAADriver.SAAResponseID.setPullUpsResponse, true);
        Current_Request.Set_Written(pullups.ToString());

        if (Driver_Optional == null) return SAAStatus.UnsupportedFeature;

        var status = Driver_Optional.Set_Pull_Ups(pullups);
        if (status != SAAStatus.Success) return Release(status);

        // A clone is cached, so later edits to the caller's object do not change Pullups.
        Pullups = pullups.Clone();
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    } // Set_Pull_Ups


    public SAAStatus Set_Pull_Ups(ResistorValue sdaValue, ResistorValue sclValue, ResistorValue alertValue) {
      // Maps the parameters by line: sda to Data, scl to Clock, alert to Alert; the parameter
      // order differs from the field order.
      var pullups = new PullupValues {
        Alert  = alertValue,
        Clock  = sclValue,
        Data   = sdaValue,
      };

      return Set_Pull_Ups(pullups);
    } // Set_Pull_Ups


    public Version Get_Version() {
      try {
        Lock_SAA();
        // Used by Discover and the Version property. There is no attachment check, and a failed
        // query returns null.
        Current_Request     = new SAARequest(SAARequestID.Version, SAADriver.SAAResponseID.versionResponse, false);
        Version version     = new Version(0,0);

        var status          = Driver.Get_Version(out version);

        if (status != SAAStatus.Success) {
          Release(status);
          return null;
        }

        Current_Request.Set_Received(version);
        Release(SAAStatus.Success);
        return version;
      } finally {
        Unlock_SAA();
      }
    } // Get_Version


    public BusSpeed? Get_Bus_Speed() {
      // USB2GPIO2 drivers are asked for the live speed, and the answer refreshes the cache. For
      // other drivers this returns the cache, which is null until Set_Bus_Speed succeeds.
      if (Driver_USB2GPIO2 == null) return _Bus_Speed;

      try {
        Lock_SAA();

        BusSpeed? speed;
        var status = Driver_USB2GPIO2.Get_Bus_Speed(out speed);
        if (status != SAAStatus.Success) {
          Release(status);
          return null;
        }
        _Bus_Speed = speed;

        Release(SAAStatus.Success);
        return _Bus_Speed;
      } finally {
        Unlock_SAA();
      }
    } // Get_Bus_Speed


    public SAAStatus Set_Bus_Speed(BusSpeed speed) {
      try {
        Lock_SAA();
        Log.Info("Setting bus speed on SAA #{} to {}", Number, speed);

        Current_Request = new SAARequest(SAARequestID.SetBusSpeed, SAADriver.SAAResponseID.setBusSpeedResponse, false);
        Current_Request.Set_Written(speed);

        // The cache and SettingUpdated change only after a successful driver call.
        if (Driver_SMBus == null) return Release(SAAStatus.UnsupportedFeature);

        var status = Driver_SMBus.Set_Bus_Speed(speed);
        if (status != SAAStatus.Success) return Release(status);

        _Bus_Speed = speed;
        OnSettingUpdated();
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    } // Set_Bus_Speed


    public static bool Is_Wire_Request(SAARequestID request_id) {
      // False for requests that configure the adapter or read its own state. Everything else,
      // including SMBus, I2C, GPIO and extended transfers, counts as a wire request and gets
      // WIRE_REQUEST_POST_EXECUTE_DELAY.
      switch (request_id) {
        case SAARequestID.Version:
        case SAARequestID.SetControl:
        case SAARequestID.SetReset:
        case SAARequestID.SetWriteProtect:
        case SAARequestID.PollPmbusSignalLines:
        case SAARequestID.SetBusMode:
        case SAARequestID.SetPecMode:
        case SAARequestID.EpromBlockWrite:
        case SAARequestID.EepromBlockRead:
        case SAARequestID.SetPullUps:
        case SAARequestID.SetBusSpeed:
        case SAARequestID.RunTestProgram:
          return false;
      }
      return true;
    } // Is_Wire_Request


    public void Dispose() {
      // Disposes only the driver; the adapter stays in Adapters until Undiscover clears the list.
      Driver.Dispose();
    } // Dispose


    public static void Lock(string lock_name) {
      // Named process-wide locks, which do nothing on a remoting client; Discover relies on them
      // for its "discover" lock.
      if (Is_Remoting_Client) return;
      Mutexes.Lock(lock_name);
    } // Lock


    public static void Release(string lock_name) {
      if (Is_Remoting_Client) return;
      Mutexes.Release(lock_name);
    } // Release


    // ============================================================
    // PAGE_PLUS commands
    // ============================================================
    public BlockEncodedResult Page_Plus_Read(byte addr, byte cmd_code, byte page) {
      // Page-plus read: a block process call with command 6 that writes {page, cmd_code}. For
      // example, page 1 and command 0x8B write {0x01, 0x8B}. Returns the block the device sends
      // back.
      var write_block = new byte[] { page, cmd_code };
      return Block_Write_Block_Read_Process_Call(addr, PAGE_PLUS_READ_CMD_CODE, write_block);
    } // Page_Plus_Read


    public ByteEncodedResult Page_Plus_Read_Byte(byte addr, byte cmd_code, byte page) {
      var result = Page_Plus_Read(addr, cmd_code, page);
      // Any length other than 1 gives InvalidLength with data 0, or throws when
      // Exceptions_On_Error is set. A failed transfer returns an empty block, so with exceptions
      // off it is also reported here as InvalidLength instead of its original status.
      if (result.Length != 1) {
        if (Exceptions_On_Error) {
          throw new TIException("expected 1 byte returned from PAGE_PLUS_READ, but received {} byte(s)", result.Length);
        }
        return new ByteEncodedResult(0) { SAA_Status = SAAStatus.InvalidLength };
      }
      return new ByteEncodedResult(result.Bytes[0]);
    } // Page_Plus_Read_Byte


    public WordEncodedResult Page_Plus_Read_Word(byte addr, byte cmd_code, byte page) {
      var result = Page_Plus_Read(addr, cmd_code, page);
      // Expects exactly two bytes and passes them to the result in reverse order: a reply {0x34,
      // 0x12} is passed as (0x12, 0x34).
      if (result.Length != 2) {
        if (Exceptions_On_Error) {
          throw new TIException("expected 2 byte returned from PAGE_PLUS_READ, but received {} byte(s)", result.Length);
        }
        return new WordEncodedResult(0, 0) { SAA_Status = SAAStatus.InvalidLength };
      }
      return new WordEncodedResult(result.Bytes[1], result.Bytes[0]);
    } // Page_Plus_Read_Word


    public SAAStatus Page_Plus_Write(byte addr, byte cmd_code, byte page, byte[] block) {
      // Allows at most 30 data bytes, then sends {page, cmd_code, data...} as a block write with
      // command 5. Two data bytes 0xAA and 0xBB for page 0 and command 0x21 send {0x00, 0x21,
      // 0xAA, 0xBB}.
      if (block.Length > MAX_PAGE_PLUS_WRITE_DATA_LENGTH) {
        throw new TIException("you can not write more than {} data bytes with PAGE_PLUS_WRITE; you passed {} bytes", MAX_PAGE_PLUS_WRITE_DATA_LENGTH, block.Length);
      }

      var to_write = new byte[block.Length + 2];
      to_write[0]  = page;
      to_write[1]  = cmd_code;
      for (int i = 0; i < block.Length; i++) {
        to_write[i + 2] = block[i];
      }

      return Write_Block(addr, PAGE_PLUS_WRITE_CMD_CODE, to_write);
    } // Page_Plus_Write


    public SAAStatus Page_Plus_Write(byte addr, byte cmd_code, byte page, PMBusBlock block) {
      return Page_Plus_Write(addr, cmd_code, page, block.Bytes);
    } // Page_Plus_Write


    public SAAStatus Page_Plus_Write_Byte(byte addr, byte cmd_code, byte page, byte data) {
      return Page_Plus_Write(addr, cmd_code, page, new byte[] { data });
    } // Page_Plus_Write_Byte


    public SAAStatus Page_Plus_Write_Byte(byte addr, byte cmd_code, byte page, PMBusByte data) {
      return Page_Plus_Write_Byte(addr, cmd_code, page, data.Byte);
    } // Page_Plus_Write_Byte


    public SAAStatus Page_Plus_Write_Word(byte addr, byte cmd_code, byte page, byte[] word) {
      return Page_Plus_Write_Word(addr, cmd_code, page, new PMBusWord(word));
    } // Page_Plus_Write_Word


    public SAAStatus Page_Plus_Write_Word(byte addr, byte cmd_code, byte page, PMBusWord word) {
      // Puts word[1] in front of word[0] in the data sent.
      return Page_Plus_Write(addr, cmd_code, page, new byte[] { word[1], word[0] });
    } // Page_Plus_Write_Word


    public SAAStatus Page_Plus_Write_Word(byte addr, byte cmd_code, byte page, byte hi_byte, byte lo_byte) {
      return Page_Plus_Write_Word(addr, cmd_code, page, new PMBusWord(hi_byte, lo_byte));
    } // Page_Plus_Write_Word


    private static void OnControlLineUpdated(SMBusAdapter adapter, int line, LogicLevel level) {
      // Each On... helper copies the static event to a local before the null check, so a handler
      // removed at the same moment cannot cause a null invocation.
      var handler = ControlLineUpdated;
      if (handler != null) {
        var e       = new ControlLineUpdatedEventArgs();
        e.Line      = line;
        e.Adapter   = adapter;
        e.Value     = level;
        Fire_Event(adapter, handler, e);
      }
    } // OnControlLineUpdated


    private static void OnSMBusAlertLineUpdated(SMBusAdapter adapter, LogicLevel level) {
      var handler = SMBusAlertLineUpdated;
      if (handler != null) {
        var e       = new SMBusAlertLineUpdatedEventArgs();
        e.Adapter   = adapter;
        e.Value     = level;
        Fire_Event(adapter, handler, e);
      }
    } // OnSMBusAlertLineUpdated


    private static void OnUSBDetached(SMBusAdapter adapter) {
      var handler = USBDetached;
      if (handler != null) {
        var e       = new USBDetachedEventArgs();
        e.Adapter   = adapter;
        Fire_Event(adapter, handler, e);
      }
    } // OnUSBDetached


    private static void OnUSBReattached(SMBusAdapter adapter) {
      var handler = USBReattached;
      if (handler != null) {
        var e       = new USBReattachedEventArgs();
        e.Adapter   = adapter;
        Fire_Event(adapter, handler, e);
      }
    } // OnUSBReattached


    private static void OnWarning(SMBusAdapter adapter, WarningType warning_type, string msg) {
      var handler = Warning;
      if (handler != null) {
        var e  = new WarningEventArgs();
        e.Adapter        = adapter;
        e.Warning_Type   = warning_type;
        e.Message        = msg;
        Fire_Event(adapter, handler, e);
      }
    } // OnWarning


    protected virtual void OnRequest(SAAStatus status) {
      // Builds the RequestComplete args from Current_Request and raises the local event, the
      // remoting server message, or both, depending on which have handlers. Message joins the
      // request description, the status text and, when something was received, the received text,
      // e.g. "ReadByte (Address 90d, Cmd 0x8B): <status> <received>". Exceptions from handlers or
      // from building the args are caught and sent to Trace, so they never fail the request.
      try {
        var handler        = RequestComplete;
        var server_handler = RemotingServerMessage;
        if (handler != null || server_handler != null) {
          var e            = new RequestCompleteEventArgs();
          e.Adapter        = this;
          e.Request        = Current_Request.SAA_Request;
          e.Status         = status;
          e.Received       = Current_Request.Debug_Received;
          e.Message        = Current_Request.Debug_Prefix + ": " + e.Status_String;
          e.Payload        = Current_Request.Payload;
          if (Current_Request.Debug_Received != "") e.Message += (" " + Current_Request.Debug_Received);

          var with_addr = Current_Request as SAAWithAddressRequest;
          if (with_addr != null) e.SMBus_Address = with_addr.Address;

          var with_smbus = Current_Request as SAASMBusRequest;
          if (with_smbus != null) {
            e.SMBus_Command      = with_smbus.Code;
            e.SMBus_Data         = with_smbus.Data;

            // An empty sub-command array is reported as null.
            e.SMBus_Sub_Command  = (with_smbus.Sub_Command_Code != null && with_smbus.Sub_Command_Code.Length > 0) ? with_smbus.Sub_Command_Code : null;
          }

          if (handler != null) Fire_Event(this, handler, e);

          if (server_handler != null) {
            var server_e             = new RemotingServerMessageEventArgs();
            server_e.Category        = RemotingServerMessageCategory.Request;
            server_e.Request         = e;
            server_e.Client_IP       = ClientIPServerSinkProvider.IP;
            server_e.Message         = e.Message;
            // Success is reported as Info, and any other status as Warning.
            server_e.Type            = e.Is_Success ? LogMessageType.Info : LogMessageType.Warning;
            Fire_Event(this, server_handler, server_e);
          }
        }
      } catch (Exception ex) {
        Trace.WriteLine("error firing Request event: {}", ex.Message);
        Trace.WriteLine("full exception: " + ex.ToString());
      }
    } // OnRequest


    protected virtual void OnSettingUpdated() {
      var handler = SettingUpdated;
      if (handler != null) {
        var e       = new SettingUpdatedEventArgs();
        e.Adapter   = this;
        Fire_Event(this, handler, e);
      }
    } // OnSettingUpdated


    // ============================================================
    // private static class methods
    // ============================================================
    private static void Register_Server(Type type) {
      // Client-activated registration: each client new creates a separate instance on the server.
      RemotingConfiguration.RegisterActivatedServiceType(new ActivatedServiceTypeEntry(type));
    } // Register_Server


    private static void Unregister_Server(Type type) {
      RemotingConfigurationHelper.UnregisterActivatedType(RemotingConfigurationHelper.Mode.Server, type);
    } // Unregister_Server


    private static void Register_Client(ClientOptions opts, Type type) {
      var host_and_port = opts.Transport.ToString().ToLower() + "://" + opts.Host_And_Port;
      RemotingConfiguration.RegisterActivatedClientType(new ActivatedClientTypeEntry(type, host_and_port));
    } // Register_Client


    private static void Unregister_Client(Type type) {
      RemotingConfigurationHelper.UnregisterActivatedType(RemotingConfigurationHelper.Mode.Client, type);
    } // Unregister_Client


    internal static void OnRemotingServerMessage(RemotingServerMessageCategory cat, LogMessageType type, string format, params object[] args) {
      // Formats the message with StringUtils.Format, which uses {} placeholders, and raises the
      // event with a null sender.
      var handler = RemotingServerMessage;
      if (handler != null) {
        var e       = new RemotingServerMessageEventArgs();
        e.Message   = StringUtils.Format(format, args);
        e.Category  = cat;
        e.Type      = type;
        e.Client_IP = ClientIPServerSinkProvider.IP;
        Fire_Event(null, handler, e);
      }
    } // OnRemotingServerMessage


    protected static void OnAdapterDiscovered(int number, SMBusAdapter adapter) {
      var handler = AdapterFound;
      if (handler != null) {
        var e       = new AdapterFoundEventArgs();
        e.Adapter   = adapter;
        SMBusAdapter.Fire_Event(adapter, handler, e);
      }
    } // OnAdapterDiscovered


    private static void Exception_If_Already_Client_Or_Server() {
      // Makes sure a process is never a remoting server and a remoting client at the same time.
      if (Server_Channel != null) {
        throw new Exception("server is already running; call Stop_Remoting_Server first");
      }

      if (Client_Channel != null) {
        throw new Exception("already connected to remote server as client; call Disconnect_From_Remoting_Server first");
      }
    } // Exception_If_Already_Client_Or_Server


    // ============================================================
    // private methods
    // ============================================================
    private SAAStatus Validate_Address(byte addr) {
      // 7-bit addresses only: 0x7F passes and 0x80 returns InvalidAddress.
      if (addr < 0 || addr > 127) {
        return SAAStatus.InvalidAddress;
      }

      return SAAStatus.Success;
    } // Validate_Address


    private SAAStatus Validate_SMBus_Is_Supported_And_Address_Valid(byte addr) {
      // UnsupportedFeature when the driver has no SMBus interface, otherwise the result of the
      // address check.
      if (Driver_SMBus == null)   return SAAStatus.UnsupportedFeature;
      return Validate_Address(addr);
    } // Validate_SMBus_Is_Supported_And_Address_Valid


    private static LogicLevel Logic_Level(bool level_high) {
      return level_high ? LogicLevel.High : LogicLevel.Low;
    } // Logic_Level


    public void Lock_SAA() {
      // Locks this adapter's "main" key; request methods call it first, and Release undoes it.
      Lock_SAA("main");
    } // Lock_SAA


    public void Unlock_SAA() {
      Unlock_SAA("main");
    } // Unlock_SAA


    protected static void Lock_Discover() {
      // One fixed key for discovery, so with the named mutex, concurrent Discover calls on one
      // machine wait for each other.
      Lock("discover");
    } // Lock_Discover


    protected static void Unlock_Discover() {
      Release("discover");
    } // Unlock_Discover


    protected void Lock_SAA(string lock_sub_name) {
      // The key is the driver's hash code plus the sub-name, e.g. "<hash>-main"; MutexLocks also
      // prefixes it with the thread id for its own flags.
      var key = SAA_Mutex_Key + "-" + lock_sub_name;
      Mutexes.Lock(key);
    } // Lock_SAA


    protected void Unlock_SAA(string lock_sub_name) {
      var key = SAA_Mutex_Key + "-" + lock_sub_name;
      Mutexes.Release(key);
    } // Unlock_SAA


    /// <summary>
    /// Record of one request for events and warnings: its ID, the expected response ID, a flag
    /// saying whether byte 1 of the response is an ack/nack (only stored here), and the data
    /// written or received as bytes and as text.
    /// </summary>
    internal class SAARequest {
      public SAARequestID SAA_Request;

      public SAADriver.SAAResponseID SAA_Response;

      public bool         SAA_Response_Byte_1_Is_Ack_Nack;

      public string       Payload        = null;

      public byte[]       Data           = null;


      public bool Is_Wire_Request {
        get {
          return SMBusAdapter.Is_Wire_Request(SAA_Request);
        }
      }


      public string       Debug_Prefix {
        // Example: a ReadByte to address 90 with command 0x8B has Debug_Sent "Address 90d, Cmd
        // 0x8B", which gives "ReadByte (Address 90d, Cmd 0x8B)"; when nothing was sent it is just
        // the request name.
        get {
          var msg = SAA_Request.ToString();
          if (Debug_Sent != "") msg += " (" + Debug_Sent + ")";
          return msg;
        }
      }

      public string Debug_Sent     = "";

      public string Debug_Received = "";


      public SAARequest() { }

      public SAARequest(SAARequestID saa_cmd, SAADriver.SAAResponseID saa_response, bool byte_1_is_ack_nack) {
        SAA_Request                     = saa_cmd;
        SAA_Response                    = saa_response;
        SAA_Response_Byte_1_Is_Ack_Nack = byte_1_is_ack_nack;
      } // ctor


      public override string ToString() {
        return Debug_Prefix;
      } // ToString


      public void Set_Received(params byte[] data) {
        // Replaces Data with the received bytes and sets both Debug_Received and Payload to their
        // hex text.
        Data              = data;
        Debug_Received    = Payload = BitUtils.Format_Hex(data);
      } // Set_Received

      public void Set_Received(object obj) {
        Debug_Received = Payload = obj.ToString();
      } // Set_Received

      public void Set_Written(params byte[] data) {
        // Sets Data, then adds the hex text through the object overload, so Payload holds only the
        // latest text while Debug_Sent keeps growing.
        Data           = data;
        Set_Written(BitUtils.Format_Hex(data));
      } // Set_Written

      public void Set_Written(int length, byte[] data) {
        // Records the first length bytes by passing the end index length - 1 to BitUtils.Extract;
        // length 3 passes 0 and 2.
        Set_Written(BitUtils.Extract(data, 0, length - 1));
      } // Set_Written

      public void Set_Written(int start_i, int end_i, byte[] data) {
        Set_Written(BitUtils.Extract(data, start_i, end_i));
      } // Set_Written

      public void Set_Written(object obj) {
        // Payload is overwritten on each call, while Debug_Sent joins the new text with a comma to
        // what the constructors already put there.
        Payload = obj.ToString();    // for software that can parse the payload itself

        if (Debug_Sent != "") Debug_Sent += ", ";
        Debug_Sent      += obj.ToString();
      } // Set_Written
    } // class SAARequest


    internal class SAAWithAddressRequest : SAARequest {
      public byte              Address;


      public SAAWithAddressRequest() {}
      public SAAWithAddressRequest(SAARequestID saa_cmd, SAADriver.SAAResponseID saa_response, bool byte_1_is_ack_nack, byte addr) : base(saa_cmd, saa_response, byte_1_is_ack_nack) {
        // Starts Debug_Sent with the address in decimal, e.g. addr 0x5A gives "Address 90d".
        Address       = addr;
        Debug_Sent    = "Address " + addr + "d";
      } // ctor

    } // class SAAWithAddressRequest

    internal class SAASMBusRequest : SAAWithAddressRequest {
      public byte     Code;

      public byte[]   Sub_Command_Code;


      public SAASMBusRequest(SAARequestID saa_cmd, SAADriver.SAAResponseID saa_response, bool byte_1_is_ack_nack, byte addr, byte cmd_code, params byte[] data) : base(saa_cmd, saa_response, byte_1_is_ack_nack, addr) {
        // Adds the command in two-digit hex. Any extra params bytes become Data; the extended
        // methods use this to store their extended command byte.
        this.Code     = cmd_code;
        this.Data     = data;
        Debug_Sent    = Debug_Sent + ", Cmd 0x" + cmd_code.ToString("X2");
      } // ctor

      public SAASMBusRequest(SAARequestID saa_cmd, SAADriver.SAAResponseID saa_response, bool byte_1_is_ack_nack, byte addr, byte cmd_code, byte[] sub_cmd_code, params byte[] data) : base(saa_cmd, saa_response, byte_1_is_ack_nack, addr) {
        this.Code             = cmd_code;
        this.Sub_Command_Code = sub_cmd_code;
        this.Data             = data;
        Debug_Sent            = Debug_Sent + ", Cmd 0x" + cmd_code.ToString("X2");
      } // ctor

    } // class SAASMBusRequest


    internal SAAStatus Release(SAAStatus status) {
      // The shared end of every request path. It captures the request ID and description first,
      // sleeps the wire delay while still locked, unlocks, and raises RequestComplete. On failure
      // it then raises Warning with "<description> error: <status text>" and throws
      // RequestException if Exceptions_On_Error is set. Because it unlocks here, the caller's
      // later Unlock_SAA finds the thread's flag cleared and does nothing.
      var request_id = Current_Request.SAA_Request;
      var debug      = Current_Request.ToString();

      if (Current_Request.Is_Wire_Request && WIRE_REQUEST_POST_EXECUTE_DELAY > 0) {
        Thread.Sleep(WIRE_REQUEST_POST_EXECUTE_DELAY);
      }

      Unlock_SAA();

      OnRequest(status);

      if (status != SAAStatus.Success) {
        var msg = debug + " error: " + SAA.Status(status);
        OnWarning(this, WarningType.Request, msg);
        if (Exceptions_On_Error) throw new SMBusAdapter.RequestException(status, request_id, msg);
      }
      return status;
    } // Release


    public static List<IAdapterDriverFactory> Find_And_Register_Driver(Assembly assembly) {
      // Instantiates and registers each public, non-abstract class in the assembly that implements
      // IAdapterDriverFactory or has an interface with the same name (compared without regard to
      // case). Activator.CreateInstance needs a public parameterless constructor. GetTypes throws
      // ReflectionTypeLoadException if some types cannot load. Returns only the factories found in
      // this assembly.
      var drivers                 = new List<IAdapterDriverFactory>();

      var expected_interface_type = typeof(IAdapterDriverFactory);
      foreach (var t in assembly.GetTypes()) {
        bool is_interface    = (t.GetInterface(expected_interface_type.Name, ignoreCase: true) != null);
        bool is_implementing = expected_interface_type.IsAssignableFrom(t);
        if (t.IsPublic && !t.IsInterface && !t.IsAbstract && (is_interface || is_implementing)) {
          var driver = (IAdapterDriverFactory)Activator.CreateInstance(t);
          Log.Info("Found SMBusAdapter driver plug-in {}:{}", assembly, t);
          Register_Driver(driver);
          drivers.Add(driver);
        }
      }

      return drivers;
    } // Find_And_Register_Driver


    public static List<IAdapterDriverFactory> Find_And_Register_Driver_From_Plugin_Folder(string plugin_folder) {
      // Loads each .dll found directly in the folder, not in subfolders, with Assembly.LoadFile
      // and registers its factories; a folder that does not exist throws. The next Discover
      // queries these factories after the built-in ones.
      var drivers = new List<IAdapterDriverFactory>();

      var assemblies = Directory.GetFiles(plugin_folder, "*.dll");
      foreach (string assembly_filename in assemblies) {
        var assembly = Assembly.LoadFile(assembly_filename);
        drivers.AddRange(Find_And_Register_Driver(assembly));
      }

      return drivers;
    } // Find_And_Register_Driver_From_Plugin_Folder
  } // class SMBusAdapter
} // namespace CALTERIX.SAA
