/*
 * Presents one discovered USB adapter driver as an SMBus, I2C and GPIO interface, and keeps the
 * static list of adapters with a default chosen by Default_Adapter_Num. Discover enumerates HID
 * devices, asks each registered factory for drivers and wraps each one in a numbered instance.
 * Each request locks the adapter, records a Current_Request for logging, checks driver support,
 * address and attachment, then calls the driver through the interface view that fits. It counts
 * successes in Statistics and ends in Release, which stores the status, unlocks and raises events.
 * PEC, speed, mode and pull-up settings are cached in nullable fields so they can be reported and
 * re-applied after a USB reattach.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Tcp;
using System.Threading;
using System.Xml.Serialization;

using Hid;

using Com.Elbetec;

namespace CALTERIX.SAA {
  [Serializable]
  public partial class SMBusAdapter : MarshalByRefObject, ISMBusAdapter, IDisposable {

    #region "Constants, enums, events, and static fields"

    /// <summary>
    /// One-based index into Adapters used by the Adapter property.
    /// </summary>
    private static int _Default_Adapter_Num = 1;

    /// <summary>
    /// Process-wide switch. When true, Release throws RequestException for any non-success status
    /// and the PAGE_PLUS readers throw on a wrong length. When false, callers must inspect the
    /// returned status.
    /// </summary>
    public static bool Exceptions_On_Error = false;

    /// <summary>
    /// With the page and command bytes that Page_Plus_Write prepends, this keeps the block at 32
    /// bytes, the SMBus block maximum.
    /// </summary>
    public const int MAX_PAGE_PLUS_WRITE_DATA_LENGTH = 30;

    /// <summary>
    /// SMBus command code under which Page_Plus_Read sends its block process call.
    /// </summary>
    private const byte PAGE_PLUS_READ_CMD_CODE = 6;

    /// <summary>
    /// SMBus command code under which Page_Plus_Write sends its block write.
    /// </summary>
    private const byte PAGE_PLUS_WRITE_CMD_CODE = 5;

    /// <summary>
    /// Stores the last reported status from Release()
    /// </summary>
    private SAAStatus? _Last_SAA_Status = null;

    /// <summary>
    /// Specifies the number of milliseconds the SMBus Adapter class should wait after
    /// each SAA request that accesses the "wire" before returning and allowing the next
    /// SAA request to proceed.
    ///
    /// Some faster systems may require a slight delay to due speed issues.
    ///
    /// </summary>
    public static int WIRE_REQUEST_POST_EXECUTE_DELAY = 0;

    #region "Events"

    //
    // static events
    //

    public static event EventHandler<SMBusAdapter.USBDetachedEventArgs> USBDetached;

    /// <summary>
    /// Raised after a reattached driver has had its cached speed, PEC and mode re-applied.
    /// </summary>
    public static event EventHandler<SMBusAdapter.USBReattachedEventArgs> USBReattached;

    /// <summary>
    /// Raised only when a polled or set control line differs from the level in Old_Signal_Lines, or
    /// on that line's first reading.
    /// </summary>
    public static event EventHandler<SMBusAdapter.ControlLineUpdatedEventArgs> ControlLineUpdated;

    public static event EventHandler<SMBusAdapter.SMBusAlertLineUpdatedEventArgs> SMBusAlertLineUpdated;

    /// <summary>
    /// Raised by Release for every request that ends in a status other than Success.
    /// </summary>
    public static event EventHandler<SMBusAdapter.WarningEventArgs> Warning;

    /// <summary>
    /// Raised by OnRequest once per Release call, whatever the status.
    /// </summary>
    public static event EventHandler<SMBusAdapter.RequestCompleteEventArgs> RequestComplete;

    public static event EventHandler<SMBusAdapter.SettingUpdatedEventArgs> SettingUpdated;

    /// <summary>
    /// Besides the server's own messages, this also receives one message per completed request from
    /// OnRequest.
    /// </summary>
    public static event EventHandler<SMBusAdapter.RemotingServerMessageEventArgs> RemotingServerMessage;

    /// <summary>
    /// Raised by Discover for each adapter it adds; Discover_Only does not raise it.
    /// </summary>
    public static event EventHandler<SMBusAdapter.AdapterFoundEventArgs> AdapterFound;

    #endregion

    /// <summary>
    /// Returns the live counter object, not a snapshot, so its values change as requests complete.
    /// </summary>
    public StatsBlock Statistics { get { return _Statistics; } }

    public bool Is_Offline { get { return false; } }

    #region "Enums"

    /// <summary>
    /// The type of SMBus SAA Adapter
    /// </summary>
    [Serializable]
    public enum AdapterType {
      /// <summary>
      /// Used for debugging purposes
      /// </summary>
      Stub,

      /// <summary>
      /// The SAA
      /// </summary>
      UsbHid,

      /// <summary>
      /// The EV2300
      /// </summary>
      Ev2300
    }

    [Serializable, Guid("b32a4fb2-d7a4-47e9-aa82-ad28505c3498"),ComVisible(true)]
    public enum WarningType {
      USB,
      Request
    }

    /// <summary>
    /// The ordinals do not follow resistance: Ohm333R comes before Ohm407R and Ohm289R. Format
    /// supplies the displayed text.
    /// </summary>
    [Serializable, Guid("0af17ca2-2f09-4dfe-b387-39dad811805c"),ComVisible(true)]
    public enum ResistorValue {
      OpenDrain,
      Ohm22k,
      Ohm1k,
      Ohm668,
      Ohm499,
      Ohm333R,
      Ohm407R,
      Ohm289R
    }

    public enum ResistorMask {
      Alert,
      Clock,
      Data
    }

    [Serializable]
    public enum RequestType {
      Read,
      Write,
      WriteRead
    }

    /// <summary>
    /// Every member has an explicit byte value, so reordering is harmless. 153 is not assigned. Values from 128 up have no classic SAA equivalent.
    /// </summary>
    [Serializable,Guid("362c07ff-c882-4e5b-b064-43657aa130fa"),ComVisible(true)]
    public enum SAARequestID : byte {
      Version = 0,
      SendByte = 1,
      ReceiveByte = 2,
      WriteByte = 3,
      WriteWord = 4,
      ReadByte = 5,
      ReadWord = 6,
      ProcessCall = 7,
      BlockWrite = 8,
      BlockRead = 9,
      BlockProcessCall = 10,
      GroupCommand = 11,
      SetControl = 12,
      SetReset = 13,
      SetWriteProtect = 14,
      PollPmbusSignalLines = 15,
      PollSMBusAlertLine = 16,
      SetPecMode = 17,
      BlockWrite96 = 18,
      BlockRead96 = 19,
      I2CWrite = 20,
      I2CRead = 21,
      GpioReadWrite = 22,
      SetBusMode = 23,
      EpromBlockWrite = 24,
      EepromBlockRead = 25,
      SetPullUps = 26,
      SetBusSpeed = 27,
      I2CWriteGeneric = 28,
      I2CReadGeneric = 29,
      /// <summary>
      /// Is_Wire_Request treats RunTestProgram as a request that does not touch the bus.
      /// </summary>
      RunTestProgram = 127,
      // non-classic SAA commands
      QuickCommand = 128,
      Write32 = 129,
      Read32 = 130,
      Write64 = 131,
      Read64 = 132,
      GetBusSpeed = 133,
      GetPecMode = 134,
      GetControl = 135,
      GetBoardName = 136,
      SetBoardName = 137,
      SetClockLowTimeOut = 138,
      GetClockLowTimeOut = 139,
      ReadBusState = 140,
      SimulateClockLowTimeOut = 141,
      SetSMBAlertInt = 142,
      GetSMBAlertInt = 143,
      GetSMBAlert = 144,
      GetSMBARA = 145,
      ExtendedWriteByte = 146,
      ExtendedReadByte = 147,
      ExtendedWriteWord = 148,
      ExtendedReadWord = 149,
      ExtendedGroupCommand = 150,
      ZoneReadByte = 151,
      ZoneReadWord = 152,
      I2CWriteRead = 154,
      BurstI2CWrite = 155,
      BurstI2CRead = 156,
      BurstI2CWriteRead = 157,
      SaveToNVM = 158,
      /// <summary>
      /// The USB2GPIO conversion methods return UnsupportedCommand for driver commands without an
      /// SAA mapping, and NotACommand for values they do not list.
      /// </summary>
      UnsupportedCommand = 254,
      NotACommand = 255
    }

    [Serializable]
    public enum ControlLine {
      /// <summary>
      /// Ordinals start at 0, while Get_Control and Set_Control take line numbers whose default is
      /// 1.
      /// </summary>
      CONTROL_1,
      CONTROL_2,
      CONTROL_3,
      CONTROL_4,
      CONTROL_5
    };

    [Serializable,Guid("B3776C44-1029-4db9-9F2C-98A0B0F2AFC7"),ComVisible(true)]
    public enum BusSpeed {
      /// <summary>
      /// Is_Speed_Supported allows Speed1000KHz only with a USB2GPIO driver and never allows
      /// Speed3400KHz.
      /// </summary>
      Speed100KHz,
      Speed400KHz,
      Speed1000KHz,
      Speed3400KHz
    }

    [Serializable]
    public enum BusMode {
      /// <summary>
      /// Set_Bus_Mode maps Parallel to Set_Parallel_Mode(true) and Serial to false.
      /// </summary>
      Serial,
      Parallel
    }

    public enum RemotingTransportMode {
      TCP,
      HTTP
    }

    public enum RemotingServerMessageCategory {
      Server,
      Request
    }

    #endregion

    #region Access to adapters

    #region "EZScale services"

    #region data types

    [Serializable]
    public class ClientOptions : ServerOptions {
      public string Host;
      /// <summary>
      /// For Host localhost and the default Port this gives localhost:8090.
      /// </summary>
      public string Host_And_Port { get { return Host + ":" + Port; } }
    }

    [Serializable]
    public class ServerOptions {
      public string Password;
      public RemotingTransportMode Transport = RemotingTransportMode.TCP;
      /// <summary>
      /// When not set by the caller, the transport is TCP and the port 8090.
      /// </summary>
      public int Port = 8090;
    }

    #endregion

    #endregion

    /// <summary>
    /// Values outside 1..Num_Adapters are accepted, and Adapter then falls back to the first
    /// adapter.
    /// </summary>
    public static int Default_Adapter_Num { get { return _Default_Adapter_Num; }
      set { _Default_Adapter_Num = value; }
    }

    public void Clear_Statistics ()
    {
      _Statistics.Clear();
    }

    #endregion

    /// <summary>
    /// One-based position in the order Discover created adapters, counted across all factories.
    /// </summary>
    public int Number { get; private set; }

    /// <summary>
    /// Drivers without the extras interface cannot report detachment, so they always count as
    /// attached and requests go ahead.
    /// </summary>
    public bool Is_Attached { get { if (Driver_Optional == null) return true; else return Driver_Optional.Is_Attached; } }

    public static int Num_Adapters { get { return Adapters.Count; } }

    /// <summary>
    /// 0 when the driver lacks the SMBus interface.
    /// </summary>
    public int Num_Control_Lines { get { if (Driver_SMBus == null) return 0; else return Driver_SMBus.Num_Control_Lines; } }


    /// <summary>
    /// Read lazily: the first get queries the device through Get_Version, which takes the adapter
    /// lock and raises request events. A failed query returns null, so the next get tries again.
    /// </summary>
    public Version Version
    {
      get {
        if (_Version == null) {
          _Version = Get_Version ();
        }
        return _Version;
      }
      set {
        // The assigned value is ignored; any set only clears the cache, so the next get re-reads
        // the device.
        _Version = null;
      }
    }


    /// <summary>
    /// The last SAAStatus reported by Release()
    /// </summary>
    public SAAStatus? Last_SAA_Status { get { return _Last_SAA_Status; } }

    #endregion

    #region "Non-static fields/properties"

    /// <summary>
    /// Filled by Discover and emptied by Undiscover; the list has no locking of its own.
    /// </summary>
    private static List<SMBusAdapter> _Adapters = new List<SMBusAdapter> ();

    public static List<SMBusAdapter> Adapters { get { return _Adapters; } }

    /// <summary>
    /// With three adapters, Default_Adapter_Num 2 gives index 1, while 5 or 0 fail the range test
    /// and give index 0. An empty list gives null.
    /// </summary>
    public static SMBusAdapter Adapter { get {
        if (_Adapters == null || _Adapters.Count == 0)
          return null;
        else if (Default_Adapter_Num - 1 >= 0 && _Adapters.Count > Default_Adapter_Num - 1)
          return _Adapters[Default_Adapter_Num - 1];
        else
          return _Adapters[0];
      }
    }

    private StatsBlock _Statistics = new StatsBlock ();

    /// <summary>
    /// One slot per adapter, overwritten by every request. Release and OnRequest read it to build
    /// warnings and event arguments, so it must be set before Release is called.
    /// </summary>
    internal SAARequest Current_Request;

    /// <summary>
    /// Last known level per line. Key 0 is SMBALERT# and the other keys are control line numbers.
    /// It is cleared on reattach, so the next poll reports a change.
    /// </summary>
    private Dictionary<int, LogicLevel> Old_Signal_Lines = new Dictionary<int, LogicLevel>();

    /// <summary>
    /// null means unknown. For SAA drivers it stays null until Set_PEC_Enabled succeeds; for
    /// USB2GPIO it stays null until read back from the device.
    /// </summary>
    private bool?
      _Pec_Enabled = null;

    /// <summary>
    /// Set by a successful Set_Bus_Speed or a USB2GPIO read in Get_Bus_Speed, and re-applied on
    /// reattach.
    /// </summary>
    private BusSpeed?
      _Bus_Speed = null;

    /// <summary>
    /// Cached by Set_Parallel_Mode; Get_Parallel_Mode forces it to false for USB2GPIO.
    /// </summary>
    private bool?
      _Parallel_Mode_Enabled = null;

    private Version
      _Version = null;

    /// <summary>
    /// null until Get_Pull_Ups runs on a USB2GPIO driver or Set_Pull_Ups succeeds.
    /// </summary>
    private PullupValues
      Pullups;

    /// <summary>
    /// Ties the adapter lock to the driver object's hash code, so instances that wrap the same
    /// driver share one key.
    /// </summary>
    private string SAA_Mutex_Key { get { return Driver.GetHashCode ().ToString (); } }

    #region "Connections to Drivers"

    /// <summary>
    /// Capability views of Driver. Each is null when the driver lacks that interface, and request
    /// methods check for that before calling it.
    /// </summary>
    protected ISMBusAdapterDriver
      Driver_SMBus { get { return Driver as ISMBusAdapterDriver; } }

    protected II2CAdapterDriver
      Driver_I2C { get { return Driver as II2CAdapterDriver; } }

    protected IAdapterDriverExtras
      Driver_Optional { get { return Driver as IAdapterDriverExtras; } }

    #endregion

    #endregion

    public SMBusAdapter () {
      // Instances come only from Discover and Discover_Only through the private constructor;
      // direct construction always throws.
      throw new Exception ("do not call a constructor; invoke SMBusAdapter.Discover()");
    }

    private SMBusAdapter (int number, IAdapterDriver driver) {
      Number = number;
      Driver = driver;
      // Only drivers with the extras interface get the back reference and the detach and reattach
      // subscriptions that raise USBDetached and USBReattached.
      if (Driver_Optional != null) {
        Driver_Optional.Adapter = this;
        Driver_Optional.AdapterDetached += Driver_Optional_AdapterDetached;
        Driver_Optional.AdapterReattached += Driver_Optional_AdapterReattached;
      }
    }

    #region "Control lock/unlock"

    public override object InitializeLifetimeService () {
      // A null lease means the remoting infrastructure never expires this object.
      return null;
    }

    #endregion

    #region "Feature support"

    public bool Is_Feature_Supported (SAAFeature feature) {
      // Delegates entirely to the driver. Set_Parallel_Mode and the Set_Major_Settings methods use
      // it to test ParallelMode.
      return Driver.Is_Feature_Supported (feature);
    }

    /// <summary>
    /// Returns if the specified clock frequency is supported
    /// </summary>
    public bool Is_Speed_Supported (BusSpeed speed) {
      if (speed == BusSpeed.Speed1000KHz)
        return Driver_USB2GPIO != null;
      if (speed == BusSpeed.Speed3400KHz)
        return false;
      return true;
    }

    public bool Is_Resistor_Supported (ResistorMask mask, ResistorValue value) {
      // SMBALERT# accepts only 2.2 kΩ or open drain, on any driver. Clock and data accept 2.2 kΩ,
      // 1 kΩ, 668 Ω and open drain on every driver, and the four lower values only with USB2GPIO.
      // Undefined enum values give false.
      if (mask == ResistorMask.Alert) {
        return value == ResistorValue.Ohm22k || value == ResistorValue.OpenDrain;
      }
      switch (value) {
        case ResistorValue.Ohm22k:
        case ResistorValue.Ohm1k:
        case ResistorValue.Ohm668:
        case ResistorValue.OpenDrain:
          return true;
        case ResistorValue.Ohm499:
        case ResistorValue.Ohm333R:
        case ResistorValue.Ohm407R:
        case ResistorValue.Ohm289R:
          return Driver_USB2GPIO != null;
        default:
          return false;
      }
    }

    #endregion "Feature support"

    public override string ToString ()
    {
      // For adapter 1 this gives Adapter #1 [ name ], using the driver's long name.
      return "Adapter #" + Number + " [ " + Driver.Long_Name+ " ]";
    }

    public string ToString (bool short_name)
    {
      if (short_name)
        return "Adapter #" + Number + " [ " + Driver.Short_Name + " ]";
      return ToString ();
    }

    #region "Discover, Undiscover"

    /// <summary>
    /// Rebuilds the shared Adapters list from every registered factory while holding the discover
    /// lock, and returns how many adapters it now holds.
    /// </summary>
    public static int Discover () {
      try {
        // The lock call sits inside try so that the finally releases the discover key on every
        // path, including exceptions from a factory.
        Lock_Discover ();
        // Disposes and drops all existing adapters first, so instances from an earlier Discover
        // must not be used afterwards.
        Undiscover ();
        // Counts across all factories: if the first factory yields two drivers and the second
        // yields one, the adapters are numbered 1, 2 and 3.
        var num_found = 0;
        if (Is_Remoting_Client) {
          _Adapters.AddRange (Remoting_Helper.Discover ());
        } else {
          var all_hid_devices = HidDeviceFactory.Enumerate ();
          foreach (var factory in Driver_Factories) {
            if (factory == null) continue;
            var drivers = factory.Discover (all_hid_devices);
            if (drivers == null) continue;
            foreach (var driver in drivers) {
              var saa_driver = driver as SAADriver;
              var usb2gpio_driver = driver as USB2GPIODriver;
              // A driver of any other class gets no adapter, and num_found is not incremented for
              // it, because each increment sits only in the branch that is taken.
              var adapter = saa_driver != null ? new SMBusAdapter (++num_found, driver) :
                usb2gpio_driver != null ? new SMBusAdapter (++num_found, usb2gpio_driver) : null;
              if (adapter != null) {
                // Reads the version now, under the adapter lock, so the Version property needs no
                // device access later.
                adapter._Version = adapter.Get_Version();
                Adapters.Add (adapter);
                OnAdapterDiscovered (num_found, adapter);
                Logger.GInfo ("Found adapter #{}, {} v{}", num_found, driver.Short_Name, adapter.Version);
              }
            }
          }
        }

        return Num_Adapters;
      } finally {
        Unlock_Discover ();
      }
    }

    /// <summary>
    /// Returns new adapters without touching Adapters or raising AdapterFound. Numbers restart at 1
    /// and can repeat numbers already in Adapters. Every driver is wrapped whatever its class, and
    /// each adapter gets a fixed Version instead of a device query.
    /// </summary>
    public static List<SMBusAdapter> Discover_Only () {
      try {
        Lock_Discover ();
        var num_found = 0;
        var result = new List<SMBusAdapter> ();
        if (Is_Remoting_Client) {
          result.AddRange (Remoting_Helper.Discover ());
        } else {
          var all_hid_devices = HidDeviceFactory.Enumerate ();
          foreach (var factory in Driver_Factories) {
            var drivers = factory.Discover (all_hid_devices);
            if (drivers == null) continue;
            foreach (var driver in drivers) {
              var adapter = new SMBusAdapter (++num_found, driver);
              Version v = new Version(49,0);
              adapter._Version = v;
              result.Add (adapter);
            }
          }
        }

        return result;
      } finally {
        Unlock_Discover ();
      }
    }

    /// <summary>
    /// Close all connections to SSA, disposing all resurvces and releasing all handles upon unmanaged
    /// resources.
    /// </summary>
    public static void Undiscover () {
      // Each Dispose disposes that adapter's driver. Clearing the list afterwards leaves
      // Num_Adapters at 0 and Adapter null.
      if (Adapters != null) {
        foreach (var adapter in Adapters) {
          adapter.Dispose ();
        }
        Adapters.Clear ();
      }
    }

    #endregion

    public ByteEncodedResult Receive_Byte (byte addr)
    {
      var result=new ByteEncodedResult ();

      // The status and the byte are written straight into the result's fields through the out
      // parameter.
      result.SAA_Status = Receive_Byte (addr, out result.Data.Byte);

      return result;
    }

    /// <summary>
    /// Receive a byte of data from a device
    /// </summary>
    public SAAStatus Receive_Byte (byte addr, out byte data) {
      // Common request sequence: lock, set the out values so early returns leave them defined,
      // record the request, check support, address and attachment, and call the driver. Data is
      // recorded and counted only on success, then Release runs. Release already unlocks, so the
      // finally's Unlock_SAA does nothing on normal paths but still frees the lock if anything
      // throws before Release.
      Lock_SAA ();
      try {
        data = 0;
        // Receive Byte has no command code, so only the address is recorded.
        Current_Request = new SAAWithAddressRequest (SAARequestID.ReceiveByte, SAADriver.SAAResponseID.receiveByteResponse, true, addr);
        var result = Validate_SMBus_Is_Supported_And_Address_Valid (addr);
        if (result != SAAStatus.Success)
          return Release (result);
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        result = Driver_SMBus.Receive_Byte (addr, out data);
        if (result == SAAStatus.Success) {
          Current_Request.Set_Received (data);
          _Statistics.numReceiveByte++;
        }
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public ByteEncodedResult Read_Byte (byte addr, byte cmd_code)
    {
      var result = new ByteEncodedResult ();

      // The status and the byte go straight into the result's fields through the out parameter.
      result.SAA_Status = Read_Byte (addr, cmd_code, out result.Data.Byte);

      return result;
    }

    public SAAStatus Read_Byte (byte addr, byte cmd_code, out byte data)
    {
      Lock_SAA ();
      try {
        data = 0;
        Current_Request = new SAASMBusRequest (SAARequestID.ReadByte, SAADriver.SAAResponseID.readByteResponse, true, addr, cmd_code);
        var result = Validate_SMBus_Is_Supported_And_Address_Valid (addr);
        if (result != SAAStatus.Success)
          return Release (result);
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        result = Driver_SMBus.Read_Byte (addr, cmd_code, out data);
        if (result == SAAStatus.Success) {
          Current_Request.Set_Received (data);
          _Statistics.numReadByte++;
        }
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public WordEncodedResult Read_Word (byte addr, byte cmd_code)
    {
      // Bytes[0] receives the high byte and Bytes[1] the low byte through the out parameters.
      var result = new WordEncodedResult (true);

      result.SAA_Status = Read_Word (addr, cmd_code, out result.Data.Bytes [0], out result.Data.Bytes [1]);

      return result;
    }

    public SAAStatus Read_Word (byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte)
    {
      Lock_SAA ();
      try {
        hi_byte = lo_byte = 0;
        Current_Request = new SAASMBusRequest (SAARequestID.ReadWord, SAADriver.SAAResponseID.readWordResponse, true, addr, cmd_code);
        var result = Validate_SMBus_Is_Supported_And_Address_Valid (addr);
        if (result != SAAStatus.Success)
          return Release (result);
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        result = Driver_SMBus.Read_Word (addr, cmd_code, out hi_byte, out lo_byte);
        if (result == SAAStatus.Success) {
          // Recorded high byte first, matching the out parameter order.
          Current_Request.Set_Received (hi_byte, lo_byte);
          _Statistics.numReadWord++;
        }
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public BlockEncodedResult Read_Block (byte addr, byte cmd_code)
    {
      return Read_Block (addr, cmd_code, false);
    }

    /// <summary>
    /// block96 changes the logged request id and, on an SAA driver, which driver call is made.
    /// </summary>
    public BlockEncodedResult Read_Block (byte addr, byte cmd_code, bool block96)
    {
      byte[] result;
      SAAStatus saa_status = Read_Block (addr, cmd_code, out result, block96);
      return new BlockEncodedResult (saa_status, result);
    }

    public SAAStatus Read_Block (byte addr, byte cmd_code, out byte[] data) {
      return Read_Block (addr, cmd_code, out data, false);
    }

    public SAAStatus Read_Block (byte addr, byte cmd_code, out byte[] data, bool block96)
    {
      Lock_SAA ();
      try {
        // Starts as an empty array, so callers never receive null when an early check fails.
        data = new byte[0];
        if (block96) {
          Current_Request = new SAASMBusRequest (SAARequestID.BlockRead96, SAADriver.SAAResponseID.blockRead96Response, true, addr, cmd_code);
        } else {
          Current_Request = new SAASMBusRequest (SAARequestID.BlockRead, SAADriver.SAAResponseID.blockReadResponse, true, addr, cmd_code);
        }
        var result = Validate_SMBus_Is_Supported_And_Address_Valid (addr);
        if (result != SAAStatus.Success)
          return Release (result);
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        // The 96-byte read is used only when it is requested and the driver is SAADriver. Any
        // other driver does a normal block read, though the request is still logged as
        // BlockRead96.
        if (!block96 || Driver_SAA == null) {
          result = Driver_SMBus.Read_Block (addr, cmd_code, out data);
        } else {
          result = Driver_SAA.readBlock96 (addr, cmd_code, out data);
        }
        if (result == SAAStatus.Success) {
          Current_Request.Set_Received (data);
          _Statistics.numReadBlock++;
        }
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public SAAStatus Read_Block_Force_Copy_Data(byte addr, byte cmd_code, out byte[] data) {
      Lock_SAA();
      try {
        data = new byte[0];
        Current_Request = new SAASMBusRequest (SAARequestID.BlockRead, SAADriver.SAAResponseID.blockReadResponse, true, addr, cmd_code);
        var result = Validate_SMBus_Is_Supported_And_Address_Valid (addr);
        if (result != SAAStatus.Success)
          return Release (result);
        if (!Is_Attached)
          return Release(SAAStatus.AdapterDetached);

        // Calls the concrete driver class directly instead of an interface view, and increments no
        // statistics counter.
        if (Driver_SAA != null) {
          result = Driver_SAA.Read_Block_Force_Copy_Data (addr, cmd_code, out data);
        } else if (Driver_USB2GPIO != null) {
          Driver_USB2GPIO.Read_Block_Force_Copy_Data(addr, cmd_code, out data);
        }
        if (result == SAAStatus.Success)
          Current_Request.Set_Received(data);
        return Release (result);
      } finally {
        Unlock_SAA();
      }
    }

    /// <summary>
    /// Sends command send byte command (WIRE REQUEST)
    /// </summary>
    public SAAStatus Send_Byte (byte addr, byte cmd_code)
    {
      Lock_SAA ();
      try {
        // The command code is the only byte sent, so the address and command recorded here are the
        // whole payload.
        Current_Request = new SAASMBusRequest (SAARequestID.SendByte, SAADriver.SAAResponseID.sendByteResponse, true, addr, cmd_code);
        var result = Validate_SMBus_Is_Supported_And_Address_Valid (addr);
        if (result != SAAStatus.Success)
          return Release (result);
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        result = Driver_SMBus.Send_Byte (addr, cmd_code);
        if (result == SAAStatus.Success) {
          _Statistics.numSendByte++;
        }
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public SAAStatus Write_Byte (byte addr, byte cmd_code, string hex_data)
    {
      // Parses the hex text into one byte before the normal write; parse errors come from
      // BitUtils.
      return Write_Byte (addr, cmd_code, BitUtils.Parse_Hex_Byte(hex_data));
    }

    public SAAStatus Write_Byte (byte addr, byte cmd_code, byte data) {
      Lock_SAA ();
      try {
        Current_Request = new SAASMBusRequest (SAARequestID.WriteByte, SAADriver.SAAResponseID.writeByteResponse, true, addr, cmd_code);
        Current_Request.Set_Written (data);
        var result = Validate_SMBus_Is_Supported_And_Address_Valid (addr);
        if (result != SAAStatus.Success)
          return Release (result);
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        result = Driver_SMBus.Write_Byte (addr, cmd_code, data);
        if (result == SAAStatus.Success) {
          _Statistics.numWriteByte++;
        }
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public SAAStatus Write_Word (byte addr, byte cmd_code, string hex_word) {
      // The first parsed byte is sent as the high byte and the second as the low byte. Fewer than
      // two parsed bytes throw IndexOutOfRangeException.
      var word = BitUtils.Parse_Hex_Bytes (hex_word, false, false);
      return Write_Word (addr, cmd_code, word [0], word [1]);
    }

    public SAAStatus Write_Word (byte addr, byte cmd_code, byte[] word)
    {
      // word[0] is the high byte and word[1] the low byte.
      return Write_Word (addr, cmd_code, word [0], word [1]);
    }

    public SAAStatus Write_Word_MSP430 (byte addr, byte cmd_code, byte hi_byte, byte lo_byte)
    {
      // Only a definite true builds the raw frame. A null (unknown PEC state) or false takes the
      // ordinary Write_Word path.
      if (PEC_Enabled () == true) {
        byte[] buf = new byte[7];
        // Shifts the 7-bit address into its 8-bit write form, so 0x5A becomes 0xB4. Addresses
        // above 0x7F overflow a byte, and Convert.ToByte throws.
        buf [0] = Convert.ToByte (addr*2);
        buf [1] = cmd_code;
        // The byte count: two data bytes.
        buf [2] = 2;
        // The data goes low byte first, the SMBus order for a word.
        buf [3] = lo_byte;
        buf [4] = hi_byte;
        // The PEC is computed over the five bytes before it.
        buf [5] = BitUtils.SMBus_CRC8(buf, 5);
        buf [6] = 0xFF;

        // Sent as a generic I2C write, so the SMBus address check is skipped and the call counts
        // as numI2cWrite, not numWriteWord.
        return I2C_Write_Generic (buf);
      } else
        return Write_Word (addr, cmd_code, hi_byte, lo_byte);
    }

    public SAAStatus Write_Word (byte addr, byte cmd_code, byte hi_byte, byte lo_byte) {
      Lock_SAA ();
      try {
        Current_Request = new SAASMBusRequest (SAARequestID.WriteWord, SAADriver.SAAResponseID.writeWordResponse, true, addr, cmd_code);
        Current_Request.Set_Written (hi_byte, lo_byte);
        var result = Validate_SMBus_Is_Supported_And_Address_Valid (addr);
        if (result != SAAStatus.Success)
          return Release (result);
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        result = Driver_SMBus.Write_Word (addr, cmd_code, hi_byte, lo_byte);
        if (result == SAAStatus.Success)
          _Statistics.numWriteWord++;
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public SAAStatus Write_Block_MSP430(byte addr, byte cmd_code, byte[] data) {
      if (PEC_Enabled() == true) {
        // The frame is address, command, byte count, data, PEC and one trailing byte: three data
        // bytes give an eight-byte buffer whose PEC covers the first six.
        var buf = new byte[data.Length + 5];
        buf[0] = Convert.ToByte (addr * 2);
        buf[1] = cmd_code;
        buf[2] = (byte)data.Length;
        data.CopyTo(buf, 3);
        buf[buf.Length - 2] = BitUtils.SMBus_CRC8(buf, buf.Length - 2);
        buf[buf.Length - 1] = 0xFF;
        return I2C_Write_Generic (buf);
      }
      // Without a definite true PEC state, the ordinary block write is used.
      return Write_Block(addr, cmd_code, data.Length, data);
    }

    public SAAStatus Write_Block(byte addr, byte cmd_code, byte[] data) {
      return Write_Block (addr, cmd_code, data.Length, data, false);
    }

    public SAAStatus Write_Block(byte addr, byte cmd_code, byte[] data, bool block_workaround) {
      return Write_Block (addr, cmd_code, data.Length, data, block_workaround);
    }

    public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data) {
      return Write_Block (addr, cmd_code, len, data, false);
    }

    public SAAStatus Write_Block(byte addr, byte cmd_code, string hex_bytes) {
      return Write_Block (addr, cmd_code, BitUtils.Parse_Hex_Bytes (hex_bytes, false, false));
    }

    ///<summary>
    /// Writes the specified data bytes.
    ///
    ///Only uses the first n bytes specified.  You may specify more bytes in the array.
    /// </summary>
    public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data, bool block_workaround) {
      Lock_SAA();
      try {
        //
        // send start, write, addr, cmd, data, stop
        //
        if (len < 96) {
          Current_Request = new SAASMBusRequest(SAARequestID.BlockWrite, SAADriver.SAAResponseID.blockWriteResponse, true, addr, cmd_code);
        } else {
          Current_Request = new SAASMBusRequest(SAARequestID.BlockWrite96, SAADriver.SAAResponseID.blockWrite96Response, true, addr, cmd_code);
        }
        // Logs the first len bytes. A len of 0, or more than data holds, logs nothing.
        Current_Request.Set_Written (len, data);
        var result = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (result != SAAStatus.Success)
          return Release(result);
        if (!Is_Attached)
          return Release(SAAStatus.AdapterDetached);
        // The driver receives len and may use fewer bytes than data holds.
        result = Driver_SMBus.Write_Block(addr, cmd_code, len, data);
        if (result == SAAStatus.Success)
          _Statistics.numWriteBlock++;
        return Release(result);
      } finally {
        Unlock_SAA();
      }
    }

    public WordEncodedResult Process_Call (byte addr, byte cmd_code, byte writeHi, byte writeLo) {
      var result = new WordEncodedResult(true);

      // Bytes[0] receives the high byte and Bytes[1] the low byte, as in Read_Word.
      result.SAA_Status = Process_Call(addr, cmd_code, writeHi, writeLo, out result.Data.Bytes[0], out result.Data.Bytes[1]);

      return result;
    }

    public SAAStatus Process_Call(byte addr, byte cmd_code, byte writeHi, byte writeLo, out byte readHi, out byte readLo) {
      Lock_SAA();
      try {
        readLo=readHi=0;
        SAAStatus result = Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (result != SAAStatus.Success)
          return Release(result);
        Current_Request = new SAASMBusRequest(SAARequestID.ProcessCall, SAADriver.SAAResponseID.processCallResponse, true, addr, cmd_code);
        Current_Request.Set_Written(writeHi,writeLo);
        if (!Is_Attached)
          return Release(SAAStatus.AdapterDetached);
        // On failure the out bytes keep whatever the driver assigned. Only a success records them
        // and counts the call.
        result = Driver_SMBus.Process_Call(addr, cmd_code, writeHi, writeLo, out readHi, out readLo);
        if (result != SAAStatus.Success)
          return Release(result);

        Current_Request.Set_Received(readHi,readLo);
        _Statistics.numProcessCall++;
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    }

    public BlockEncodedResult Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, byte[] write_block) {
      var result = new BlockEncodedResult();
      // Stays empty when the request fails before the driver call, so Data becomes an empty block.
      var read_block = new byte[0];

      result.SAA_Status = Block_Write_Block_Read_Process_Call(addr, cmd_code, write_block.Length, write_block, ref read_block);
      result.Data = new PMBusBlock(read_block);

      return result;
    }

    public SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, int byteCount, byte[] write_block, ref byte[] read_block) {
      Lock_SAA();
      try {
        // Replaces the caller's array before any check, so a failed call never hands back the
        // array that was passed in.
        read_block = new byte[0];
        Current_Request = new SAASMBusRequest(SAARequestID.BlockProcessCall, SAADriver.SAAResponseID.blockReadProcessCallResponse, true, addr, cmd_code);
        Current_Request.Set_Written (byteCount,write_block);
        var result=Validate_SMBus_Is_Supported_And_Address_Valid(addr);
        if (result != SAAStatus.Success)
          return Release(result);
        if (!Is_Attached)
          return Release(SAAStatus.AdapterDetached);
        result = Driver_SMBus.Block_Write_Block_Read_Process_Call(addr, cmd_code, byteCount, write_block, out read_block);
        if (result != SAAStatus.Success)
          return Release(result);
        _Statistics.numBlockWriteBlockReadProcessCall++;
        Current_Request.Set_Received(read_block);
        return Release(SAAStatus.Success);
      } finally {
        Unlock_SAA();
      }
    }

    public bool? PEC_Enabled () {
      // USB2GPIO reads the state from the device once and caches it; a failed read leaves null,
      // and the next call tries again. Other drivers report only what Set_PEC_Enabled cached,
      // which is null if it was never set.
      if(Driver_USB2GPIO!=null && !_Pec_Enabled.HasValue) {
        // Takes the lock but records no request and never calls Release, so this read raises no
        // request event.
        Lock_SAA ();
        try {
          var b = false;
          var result = Driver_USB2GPIO.Get_PEC_Enabled (out b);
          if(result==SAAStatus.Success) {
            _Pec_Enabled = b;
          }
        } finally {
          Unlock_SAA ();
        }
      }
      return _Pec_Enabled;
    }

    public SAAStatus Set_PEC_Enabled (bool enabled) {
      Lock_SAA ();
      try {
        Log.Info ("Setting PEC mode on SAA #{} to {}", Number, enabled);
        Current_Request = new SAARequest (SAARequestID.SetPecMode, SAADriver.SAAResponseID.enablePecResponse,
                                          true);
        Current_Request.Set_Written (enabled ? "PEC" : "No PEC");
        // A driver without the SMBus interface fails with UnsupportedFeature, reported through
        // Release like any other failed request.
        if (Driver_SMBus == null)
          return Release (SAAStatus.UnsupportedFeature);
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        var result = Driver_SMBus.Set_PEC_Enabled (enabled);
        if (result != SAAStatus.Success)
          return Release (result);
        // Cached only after the driver succeeds, so reattach re-applies the last setting that
        // actually took effect.
        _Pec_Enabled = enabled;
        // SettingUpdated is raised before Release, while the adapter lock is still held.
        OnSettingUpdated (this, Current_Request);
        return Release (SAAStatus.Success);
      } finally {
        Unlock_SAA ();
      }
    }

    public SAAStatus Set_Bus_Mode (BusMode bus_mode) {
      return Set_Parallel_Mode (bus_mode == BusMode.Parallel);
    }

    public BusMode? Get_Bus_Mode () {
      // Get_Parallel_Mode runs twice. For USB2GPIO the result is always Serial.
      if (Get_Parallel_Mode () == null)
        return null;
      return Get_Parallel_Mode () == true ? BusMode.Parallel : BusMode.Serial;
    }

    public SAAStatus Set_Parallel_Mode (bool enabled) {
      // Checked before locking. This early return skips Release, so no warning, event or exception
      // is raised.
      if (!Is_Feature_Supported(SAAFeature.ParallelMode))
        return SAAStatus.SAAFirmwareDoesNotSupportParallelMode;
      Lock_SAA ();
      try {
        Log.Info ("Setting parallel mode on SAA #{} to {}", Number, enabled);
        Current_Request = new SAARequest (SAARequestID.SetBusMode, SAADriver.SAAResponseID.setParallelModeResponse, true);
        Current_Request.Set_Written (enabled ? "Parallel" : "Serial");

        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        var result = Driver_Optional.Set_Parallel_Mode (enabled);
        if (result != SAAStatus.Success)
          return Release (result);
        _Parallel_Mode_Enabled = enabled;
        OnSettingUpdated (this, Current_Request);
        return Release (SAAStatus.Success);
      } finally {
        Unlock_SAA ();
      }
    }

    public bool? Get_Parallel_Mode () {
      if (Driver_USB2GPIO != null) {
        // This class gives USB2GPIO no parallel mode, so the cache is forced to false and Serial
        // is reported.
        _Parallel_Mode_Enabled = false;
        return false;
      }
      return _Parallel_Mode_Enabled;
    }

    public MajorSettings Get_Major_Settings () {
      // For USB2GPIO the PEC and speed parts query the device; otherwise they are cached values,
      // possibly null.
      return new MajorSettings { Mode = Get_Bus_Mode (), PEC = PEC_Enabled (), Speed = Get_Bus_Speed () };
    }

    public SetMajorResult Set_Major_Settings (BusSpeed? speed, bool? enable_pec, BusMode? mode, bool force) {
      var result = new SetMajorResult ();
      // Snapshot taken before any change; Modified compares it with the snapshot taken afterwards.
      result.Orig = Get_Major_Settings ();

      var had_error=false;
      // Speed and PEC are compared with the cached fields, not the device, so a null cache always
      // triggers a write, and force re-sends even an equal value. For example, with 400 kHz
      // cached, requested 400 kHz and force false, no request is sent.
      if (speed.HasValue && (speed != _Bus_Speed || force)) had_error |= Set_Bus_Speed (speed.Value)!=SAAStatus.Success;
      if (enable_pec.HasValue && (enable_pec != _Pec_Enabled || force)) had_error |= Set_PEC_Enabled (enable_pec.Value)!=SAAStatus.Success;
      // Mode is skipped entirely when the driver does not support parallel mode.
      if (Is_Feature_Supported(SAAFeature.ParallelMode) && mode.HasValue && (mode != Get_Bus_Mode () || force)) had_error |= Set_Bus_Mode (mode.Value)!=SAAStatus.Success;

      result.Had_Set_Error = had_error;
      result.New = Get_Major_Settings ();
      return result;
    }

    public SetMajorResult Set_UCD_ROM_Settings()
    {
      var result = new SetMajorResult ();
      result.Orig = Get_Major_Settings ();

      // Turns PEC on when it is off or unknown, and switches to serial when the mode is parallel
      // or unknown. Speed is left alone, and the statuses are not checked.
      if (result.Orig.PEC == null || !result.Orig.PEC.Value)
        Set_PEC_Enabled(true);
      if (result.Orig.Mode == null || result.Orig.Mode.Value == BusMode.Parallel)
        Set_Bus_Mode(BusMode.Serial);

      result.New = Get_Major_Settings();
      return result;
    }

    public SetMajorResult Set_UCD_ROM_Settings(bool never_throw_exceptions) {
      var orig_exceptions_on_error = Exceptions_On_Error;

      // Silences exceptions for this call so that failures show only in Had_Set_Error. The flag is
      // process-wide, so other threads see the change meanwhile.
      if (never_throw_exceptions)
        Exceptions_On_Error = false;

      // force true sends PEC on and serial mode whatever is cached, and null leaves the speed
      // untouched.
      var result=Set_Major_Settings(null,true,BusMode.Serial,true);

      if (never_throw_exceptions)
        Exceptions_On_Error = orig_exceptions_on_error;

      return result;
    }

    public SAAStatus Set_Major_Settings (MajorSettings settings, bool force) {
      // The monitor on this instance serializes only callers of this overload; each setter still
      // takes the adapter mutex.
      lock (this) {
        // Keeps the last failing status: if both speed and PEC fail, PEC's status is returned.
        SAAStatus? result = null;
        if (settings.Speed != null && (settings.Speed != _Bus_Speed || force)) {
          var status = Set_Bus_Speed (settings.Speed.Value);
          if (status != SAAStatus.Success)
            result = status;
        }
        if (settings.PEC != null && (settings.PEC != _Pec_Enabled || force)) {
          var status = Set_PEC_Enabled (settings.PEC.Value);
          if (status != SAAStatus.Success)
            result = status;
        }
        if (Is_Feature_Supported(SAAFeature.ParallelMode) && settings.Mode != null && (settings.Mode != Get_Bus_Mode () || force)) {
          var status = Set_Bus_Mode (settings.Mode.Value);
          if (status != SAAStatus.Success)
            result = status;
        }
        if (result == null) return SAAStatus.Success;
        return result.Value;
      }
    }

    public SAAStatus Group_Command (byte[] buf) {
      Lock_SAA ();
      try {
        Current_Request = new SAARequest (SAARequestID.GroupCommand, SAADriver.SAAResponseID.groupCommandResponse,
                                          true);
        Current_Request.Set_Written ("GROUP command");
        // There is no address check. The buffer goes to the driver as is, and the request logs
        // only a fixed text.
        if (!Is_Attached)
          return Release (SAAStatus.AdapterDetached);
        var result = Driver_SMBus.Send_Group_Command (buf);
        if (result == SAAStatus.Success)
          _Statistics.numGroupCommand++;
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public LogicLevelResult Get_SMBus_Alert () {
      Lock_SAA ();
      try {
        Current_Request = new SAARequest (SAARequestID.PollPmbusSignalLines, SAADriver.SAAResponseID.pollPmbusSignalLinesResponse, false);

        var result = new LogicLevelResult ();

        if (!Is_Attached) {
          // The status is assigned and released in one step, so the returned result carries
          // AdapterDetached.
          Release (result.SAA_Status = SAAStatus.AdapterDetached);
          return result;
        }
        LogicLevel value;
        result.SAA_Status = Driver_SMBus.Get_SMBusAlert (out value);
        result.Level = value;

        if (!result.Success) {
          Release(result.SAA_Status);
          return result;
        }

        Current_Request.Set_Received (@"SMBALERT# is " + result.Level);

        // The first poll after discovery or reattach always counts as a change, because key 0 is
        // absent.
        var was_changed = !Old_Signal_Lines.ContainsKey (0) || Old_Signal_Lines[0] != result.Level;
        Old_Signal_Lines[0] = result.Level;
        // Released before the event, so alert-line handlers run without the adapter lock.
        Release (SAAStatus.Success);

        if (was_changed)
          OnSMBusAlertLineUpdated (this, result.Level);

        return result;
      } finally {
        Unlock_SAA ();
      }
    }

    public LogicLevelResult Get_Control () {
      return Get_Control(1);
    }

    public LogicLevelResult Get_Control(int control_line_number) {
      Lock_SAA();
      try {
        Current_Request = new SAARequest(SAARequestID.PollPmbusSignalLines, SAADriver.SAAResponseID.pollPmbusSignalLinesResponse, false);

        var result = new LogicLevelResult();

        if (!Is_Attached) {
          Release(result.SAA_Status = SAAStatus.AdapterDetached);
          return result;
        }

        LogicLevel value;
        result.SAA_Status = Driver_SMBus.Get_Control(control_line_number, out value);
        result.Level = value;

        if (!result.Success) {
          Release(result.SAA_Status);
          return result;
        }

        Current_Request.Set_Received("CONTROL #"+control_line_number+" is "+result.Level);

        // The same history check as the alert line, keyed by the line number.
        var was_changed = !Old_Signal_Lines.ContainsKey(control_line_number) || Old_Signal_Lines[control_line_number] != result.Level;
        Old_Signal_Lines[control_line_number] = result.Level;
        Release(SAAStatus.Success);

        if (was_changed) OnControlLineUpdated(this, control_line_number,result.Level);

        return result;
      } finally {
        Unlock_SAA();
      }
    }

    public SAAStatus Set_Control (LogicLevel logic_level) {
      return Set_Control(1,logic_level);
    }

    public SAAStatus Set_Control(bool control_high) {
      return Set_Control (Logic_Level(control_high));
    }

    public SAAStatus Set_Control(int control_line_number, bool control_on) {
      return Set_Control (control_line_number, Logic_Level(control_on));
    }

    public SAAStatus Set_Control(int control_line_number, LogicLevel logic_level) {
      // Checked before locking, so a detached adapter returns without a request record or events.
      if (!Is_Attached)
        return SAAStatus.AdapterDetached;
      // Stays Skipped if the driver call throws. The finally then releases with Skipped, which
      // Release treats as a failed status.
      var result = SAAStatus.Skipped;
      Lock_SAA();
      try {
        Current_Request = new SAARequest(SAARequestID.SetControl,
                                         SAADriver.SAAResponseID.setControlResponse, false);
        Current_Request.Set_Written ("Control #"+control_line_number + " "+logic_level);

        result = Driver_SMBus.Set_Control(control_line_number, logic_level);

        if (result == SAAStatus.Success) {
          var was_changed = !Old_Signal_Lines.ContainsKey(control_line_number) || Old_Signal_Lines[control_line_number] != logic_level;
          Old_Signal_Lines[control_line_number] = logic_level;
          // Unlike Get_Control, this event fires while the lock is held, because Release runs
          // afterwards in the finally.
          if (was_changed)
            OnControlLineUpdated(this, control_line_number, logic_level);
        }
      } finally {
        Release(result);
      }
      return result;
    }

    public SAAStatus I2C_Write (byte addr, byte command, params byte[] data)
    {
      // params lets callers pass no data; a null array becomes length 0.
      int len = data == null ? 0 : data.Length;
      return I2C_Write(addr,command,len,data);
    }

    public SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data, bool always_return_saa_success = false) {
      Lock_SAA();
      try {
        //
        // Start-BYTE
        // Dev_Addr-BYTE
        // Write Data BYTE[N]
        // Stop
        //
        Current_Request = new SAASMBusRequest(SAARequestID.I2CWrite, SAADriver.SAAResponseID.i2cWriteResponse, true, addr, command);

        // The data is logged before the support and address checks, so rejected writes still show
        // their payload.
        Current_Request.Set_Written (dataLen, data);
        if (Driver_I2C == null) return Release (SAAStatus.UnsupportedFeature);
        // I2C addresses are 7-bit: 0x00 to 0x7F pass, and 0x80 and above give InvalidAddress.
        var result = Validate_Address(addr); if (result != SAAStatus.Success) return Release(result);
        result = Driver_I2C.I2C_Write (addr, command, dataLen, data);
        if (result == SAAStatus.Success) _Statistics.numI2cWrite++;
        // With always_return_saa_success, the caller and the events see Success even after a
        // failed write, while numI2cWrite still counts only real successes.
        if (always_return_saa_success) return Release (SAAStatus.Success);
        return Release(result);
      } finally {
        Unlock_SAA();
      }
    }

    public BlockEncodedResult I2C_Read(byte addr, byte command, int dataLen) {
      var result = new BlockEncodedResult();
      byte[] tmp;

      result.SAA_Status = I2C_Read(addr, command, dataLen, out tmp);
      result.Data = new PMBusBlock(tmp);

      return result;
    }

    public SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data) {
      Lock_SAA();
      try {
        data = new byte[0];
        //
        // S-Dev_Addr-B-Command-Byte-Sr-Dev_Addr-B-DATA_BYTES read+ACK-P
        //
        Current_Request = new SAASMBusRequest(SAARequestID.I2CRead,
          SAADriver.SAAResponseID.i2cReadResponse, true, addr, command);

        if (Driver_I2C == null) return Release (SAAStatus.UnsupportedFeature);

        var result = Validate_Address(addr);
        if (result != SAAStatus.Success) {
          // Address failures are counted here and also when the driver itself reports
          // InvalidAddress.
          _Statistics.numI2cReadAddrErrors++;
          return Release(result);
        }

        result = Driver_I2C.I2C_Read(addr, command, dataLen, out data);
        // Statuses not listed, such as AdapterDetached, update no counter.
        switch (result) {
          case SAAStatus.Success:
            _Statistics.numI2cRead++;
            break;
          case SAAStatus.InvalidAddress:
            _Statistics.numI2cReadAddrErrors++;
            break;
          case SAAStatus.InvalidResponse:
          case SAAStatus.InvalidPEC:
          case SAAStatus.GeneralFailure:
          case SAAStatus.InvalidLength:
          case SAAStatus.InvalidArgument:
          case SAAStatus.DriverError:
          case SAAStatus.UnsupportedFeature:
          case SAAStatus.BadEncoding:
          case SAAStatus.Undefined:
          case SAAStatus.Timeout:
            _Statistics.numI2cReadReadByteErrors++;
            break;
        }
        // Recorded on every path, so a failed read logs whatever data holds.
        Current_Request.Set_Received(data);
        return Release(result);
      } finally {
        Unlock_SAA();
      }
    }

    public SAAStatus I2C_Write_Generic(params byte[] data) {
      return I2C_Write_Generic(data.Length, data, false);
    }

    public SAAStatus I2C_Write_Generic(string hex_bytes) {
      return I2C_Write_Generic (BitUtils.Parse_Hex_Bytes (hex_bytes, false, false));
    }

    /// <summary>
    /// The generic forms carry no separate address: it is part of the data bytes, as in the MSP430
    /// frames above, so no address check is made.
    /// </summary>
    public SAAStatus I2C_Write_Generic(int dataLen, byte[] data, bool always_return_saa_success = false)
    {
      Lock_SAA();
      try {
        //
        // Start-BYTE
        // Dev_Addr-BYTE
        // Write Data BYTE[N]
        // Stop
        //
        Current_Request = new SAARequest(SAARequestID.I2CWriteGeneric, SAADriver.SAAResponseID.i2cWriteGenericResponse, true);

        Current_Request.Set_Written(dataLen, data);
        if (Driver_I2C == null) return Release (SAAStatus.UnsupportedFeature);
        var result = Driver_I2C.I2C_Write_Generic (dataLen, data);
        if (result == SAAStatus.Success) _Statistics.numI2cWrite++;
        if (always_return_saa_success) return Release (SAAStatus.Success);
        return Release (result);
      } finally {
        Unlock_SAA();
      }
    }

    public BlockEncodedResult I2C_Read_Generic(int numBytesToWrite, byte[] dataWrite, byte lastWriteByte, int numBytesToRead) {
      // Pre-sized to numBytesToRead; the driver may replace it through ref.
      byte[] tmp = new byte[numBytesToRead];
      SAAStatus status = I2C_Read_Generic(numBytesToWrite, dataWrite, lastWriteByte, numBytesToRead, ref tmp);

      return new BlockEncodedResult(status,tmp);
    }

    public SAAStatus I2C_Read_Generic(int numBytesToWrite, byte[] dataWrite, byte lastWriteByte, int numBytesToRead, ref byte[] dataRead)
    {
      Lock_SAA();
      try {
        Current_Request = new SAARequest (SAARequestID.I2CReadGeneric,
                                         SAADriver.SAAResponseID.i2cReadGenericResponse, true);

        Current_Request.Set_Written (numBytesToWrite, dataWrite);
        if (Driver_I2C == null) return Release (SAAStatus.UnsupportedFeature);
        var result = Driver_I2C.I2C_Read_Generic (numBytesToWrite, dataWrite, lastWriteByte, numBytesToRead, ref dataRead);
        switch (result) {
          case SAAStatus.Success:
            _Statistics.numI2cRead++;
            break;
          case SAAStatus.InvalidAddress:
            _Statistics.numI2cReadAddrErrors++;
            break;
          case SAAStatus.InvalidResponse:
          case SAAStatus.InvalidPEC:
          case SAAStatus.GeneralFailure:
          case SAAStatus.InvalidLength:
          case SAAStatus.InvalidArgument:
          case SAAStatus.DriverError:
          case SAAStatus.UnsupportedFeature:
          case SAAStatus.BadEncoding:
          case SAAStatus.Undefined:
          case SAAStatus.Timeout:
            _Statistics.numI2cReadReadByteErrors++;
            break;
        }
        Current_Request.Set_Received (dataRead);
        return Release (result);
      } finally {
        Unlock_SAA ();
      }
    }

    public BlockEncodedResult I2C_Read_Generic_No_Restart(byte address, int numBytesToRead) {
      byte[] tmp = new byte[numBytesToRead];
      SAAStatus status = I2C_Read_Generic_No_Restart(address, numBytesToRead, ref tmp);

      return new BlockEncodedResult(status,tmp);
    }

    public SAAStatus I2C_Read_Generic_No_Restart(byte address, int numBytesToRead, ref byte[] data) {
      Lock_SAA();
      try {
        // Recorded with the address, so RequestComplete carries SMBus_Address for this read.
        Current_Request = new SAAWithAddressRequest (SAARequestID.I2CReadGeneric, SAADriver.SAAResponseID.i2cReadGenericResponse, true, address);
        if (Driver_I2C == null) return Release (SAAStatus.UnsupportedFeature);
        var result = Driver_I2C.I2C_Read_Generic_No_Restart (address, numBytesToRead, ref data);
        switch (result) {
          case SAAStatus.Success:
            _Statistics.numI2cRead++;
            break;
          case SAAStatus.InvalidAddress:
            _Statistics.numI2cReadAddrErrors++;
            break;
          case SAAStatus.InvalidResponse:
          case SAAStatus.InvalidPEC:
          case SAAStatus.GeneralFailure:
          case SAAStatus.InvalidLength:
          case SAAStatus.InvalidArgument:
          case SAAStatus.DriverError:
          case SAAStatus.UnsupportedFeature:
          case SAAStatus.BadEncoding:
          case SAAStatus.Undefined:
          case SAAStatus.Timeout:
            _Statistics.numI2cReadReadByteErrors++;
            break;
        }
        Current_Request.Set_Received(data);
        return Release(result);
      } finally {
        Unlock_SAA();
      }
    }

    public SAAStatus GPIO_Read_Write (byte readMask, byte writeData, ref byte readData) {
      Lock_SAA ();
      try {
        Current_Request = new SAARequest (SAARequestID.GpioReadWrite,
                                          SAADriver.SAAResponseID.gpioReadWriteResponse, true);

        // Both values are logged as two-digit hex, for example readMask 0x0F, writeData 0xA5.
        Current_Request.Set_Written ("readMask 0x" + readMask.ToString ("X2") + ", writeData 0x" +
                                      writeData.ToString ("X2"));
        if (Driver_Optional == null) return SAAStatus.UnsupportedFeature;
        var result = Driver_Optional.GPIO_Read_Write (readMask, writeData, ref readData);
        if (result != SAAStatus.Success)
          return Release (result);
        _Statistics.numGpioReadWrite++;
        Current_Request.Set_Received (readData);
        return Release (SAAStatus.Success);
      } finally {
        Unlock_SAA ();
      }
    }

    public PullupValues Get_Pull_Ups()
    {
      // Only USB2GPIO reads the values back. Other drivers return the cached object, which is null
      // until Set_Pull_Ups succeeds.
      if (Driver_USB2GPIO != null) {
        Lock_SAA();
        try {
          if (Pullups == null)
            Pullups = new PullupValues ();

          Pullups.Adapter = this;
          var tmp = 0;
          // Each line is queried separately. A failed query leaves that field at its previous
          // value, which is 2.2 kΩ for a new object.
          var result = Driver_USB2GPIO.Get_Pull_Ups(128, out tmp);
          if (result == SAAStatus.Success)
            Pullups.Alert = USB2GPIODriver.From_USB2GPIO_Alert_Resistor_Value((USB2GPIODriver.ALERTResistorValue)tmp);

          result = Driver_USB2GPIO.Get_Pull_Ups (112, out tmp);
          if (result == SAAStatus.Success)
            Pullups.Clock = USB2GPIODriver.From_USB2GPIO_Clock_Resistor_Value((USB2GPIODriver.SCLResistorValue)tmp);

          result = Driver_USB2GPIO.Get_Pull_Ups (7, out tmp);
          if (result == SAAStatus.Success)
            Pullups.Data = USB2GPIODriver.From_USB2GPIO_Data_Resistor_Value((USB2GPIODriver.SDAResistorValue)tmp);
        } finally {
          Unlock_SAA ();
        }
      }
      return Pullups;
    }

    public SAAStatus Set_Pull_Ups (PullupValues pullups) {
      // When the default Adapter has either known driver, an Alert value other than 2.2 kΩ or open
      // drain throws TIException, whatever Exceptions_On_Error says.
      if (Adapter != null && Adapter.Driver_SAA != null) {
        if (pullups.Alert != ResistorValue.Ohm22k && pullups.Alert != ResistorValue.OpenDrain)
          throw new TIException ("Alert pullup of {} is not supported", pullups.Alert);
      } else if(Adapter != null && Adapter.Driver_USB2GPIO != null) {
        if (pullups.Alert != ResistorValue.Ohm22k && pullups.Alert != ResistorValue.OpenDrain)
          throw new TIException ("Alert pullup of {} is not supported", pullups.Alert);
      }
      // Returns before locking, so no request is recorded or released.
      if (Driver_Optional == null)
        return SAAStatus.UnsupportedFeature;

      var result = SAAStatus.Skipped;
      Lock_SAA ();
      try {
        Current_Request = new SAARequest (SAARequestID.SetPullUps,
                                          SAADriver.SAAResponseID.setPullUpsResponse, true);

        Current_Request.Set_Written ("Set resistor pullup: " + pullups);
        result = Driver_Optional.Set_Pull_Ups (pullups);
        if (result == SAAStatus.Success) {
          // Stores a copy, so later edits to the caller's object do not change the cache; Clone
          // does not carry Adapter.
          Pullups = pullups.Clone ();
          OnSettingUpdated (this, Current_Request);
        }
      } finally {
        // Release in the finally also covers a driver that throws, reporting Skipped.
        Release (result);
      }
      return result;
    }

    public SAAStatus Set_Pull_Ups (ResistorValue sdaValue, ResistorValue sclValue, ResistorValue alertValue) {
      var pull = new PullupValues { Alert = alertValue, Clock = sclValue, Data = sdaValue, Adapter = this };
      return Set_Pull_Ups (pull);
    }

    public SAAStatus Set_Pull_Ups (ResistorMask resistor_mask, ResistorValue resistor_value) {
      if (Driver_USB2GPIO != null) {
        // Converts the mask and the value to the driver's own codes. Any mask other than Alert or
        // Clock is treated as Data.
        var mask = USB2GPIODriver.To_USB2GPIO_Resistor_Mask (resistor_mask);
        var value = 0;
        switch (resistor_mask) {
          case ResistorMask.Alert:
            value = (int)USB2GPIODriver.To_USB2GPIO_Alert_Resistor_Value(resistor_value);
            break;
          case ResistorMask.Clock:
            value = (int)USB2GPIODriver.To_USB2GPIO_Clock_Resistor_Value(resistor_value);
            break;
          default:
            value = (int)USB2GPIODriver.To_USB2GPIO_Data_Resistor_Value(resistor_value);
            break;
        }

        var result = SAAStatus.Skipped;
        Lock_SAA ();
        try {
          Current_Request = new SAARequest (SAARequestID.SetPullUps, SAADriver.SAAResponseID.setPullUpsResponse, true);
          Current_Request.Set_Written ("Set " + resistor_mask.ToString () + " pullup to " + Format (resistor_value));
          // This overload does not update the cached Pullups object.
          result = Driver_USB2GPIO.Set_Pull_Ups (mask, value);
          if (result == SAAStatus.Success) OnSettingUpdated (this, Current_Request);
        } finally {
          Release (result);
        }
        return result;
      }
      return SAAStatus.UnsupportedFeature;
    }

    #region "Other"

    public Version Get_Version () {
      Lock_SAA ();
      try {
        Current_Request = new SAARequest (SAARequestID.Version, SAADriver.SAAResponseID.versionResponse, false);

        var result = new Version(0, 0);
        // On failure null is returned after Release reports the driver's status, which is why the
        // Version property retries.
        var status = Driver.Get_Version (out result);
        if (status != SAAStatus.Success) {
          Release (status);
          return null;
        }
        Current_Request.Set_Received (result);
        Release (SAAStatus.Success);
        return result;
      } finally {
        Unlock_SAA ();
      }
    }

    public BusSpeed? Get_Bus_Speed () {
      // USB2GPIO re-reads the speed on every call and caches it. Other drivers return the last
      // speed set through this instance, or null.
      if(Driver_USB2GPIO != null) {
        Lock_SAA ();
        try {
          var speed = BusSpeed.Speed400KHz;
          var result = Driver_USB2GPIO.Get_Bus_Speed (out speed);
          if(result==SAAStatus.Success) {
            _Bus_Speed = speed;
          }
        } finally {
          Unlock_SAA ();
        }
      }

      return _Bus_Speed;
    }

    public SAAStatus Set_Bus_Speed (BusSpeed speed) {
      var result=SAAStatus.Skipped;
      Lock_SAA ();
      try {
        Log.Info ("Setting bus speed on SAA #{} to {}", Number, speed);
        Current_Request = new SAARequest (SAARequestID.SetBusSpeed,
                                          SAADriver.SAAResponseID.setBusSpeedResponse, false);
        Current_Request.Set_Written ("Set Bus Speed: " + speed);
        if (Driver_SMBus == null) {
          result = SAAStatus.UnsupportedFeature;
        } else {
          result = Driver_SMBus.Set_Bus_Speed (speed);
          if (result == SAAStatus.Success) {
            // Cached only on success, so reattach re-applies a speed the driver accepted.
            _Bus_Speed = speed;
            OnSettingUpdated (this, Current_Request);
          }
        }
      } finally {
        Release (result);
      }
      return result;
    }

    public SAAStatus Set_Board_Name(string board_name) {
      if (Driver_USB2GPIO == null) return SAAStatus.UnsupportedFeature;
      var result = SAAStatus.Skipped;
      Lock_SAA ();
      try {
        Current_Request = new SAARequest (SAARequestID.SetBoardName, SAADriver.SAAResponseID.setBoardName, true);
        Current_Request.Set_Written ("Set board name: " + board_name);
        result = Driver_USB2GPIO.Set_Board_Name (board_name);
        if (result == SAAStatus.Success) OnSettingUpdated (this, Current_Request);
      } finally {
        Release (result);
      }
      return result;
    }

    public SAAStatus Set_Clock_TimeOut(int clk_time_out) {
      if (Driver_USB2GPIO == null) return SAAStatus.UnsupportedFeature;
      var result = SAAStatus.Skipped;
      Lock_SAA();
      try {
        Current_Request = new SAARequest(SAARequestID.SetClockLowTimeOut, SAADriver.SAAResponseID.setClockLowTimeOut,
                                          true);

        // Logged in milliseconds; the value reaches the driver unchanged.
        Current_Request.Set_Written("Set clock time out: " + clk_time_out+" ms");
        result = Driver_USB2GPIO.Set_Clock_TimeOut(clk_time_out);
        if (result == SAAStatus.Success) {
          OnSettingUpdated(this, Current_Request);
        }
      } finally {
        Release(result);
      }
      return result;
    }

    public SAAStatus Save_Setting_To_NVM() {
      if (Driver_USB2GPIO == null) return SAAStatus.UnsupportedFeature;
      var result = SAAStatus.Skipped;
      Lock_SAA();
      try {
        Current_Request = new SAARequest(SAARequestID.SaveToNVM,SAADriver.SAAResponseID.saveToNVM, true);
        Current_Request.Set_Written("Save setting to NVM");
        result = Driver_USB2GPIO.Save_Setting_To_NVM();
        if (result == SAAStatus.Success) OnSettingUpdated (this, Current_Request);
      } finally {
        Release(result);
      }
      return result;
    }


    public static string Format(ResistorValue resistor)
    {
      // Gives the same text as PullupValues.Format. A value outside the enum, such as one cast
      // from an integer, throws.
      switch (resistor) {
        case ResistorValue.OpenDrain:
          return "Open Drain";
        case ResistorValue.Ohm22k:
          return "2.2 kΩ";
        case ResistorValue.Ohm1k:
          return "1 kΩ";
        case ResistorValue.Ohm668:
          return "668 Ω";
        case ResistorValue.Ohm289R:
          return "289 Ω";
        case ResistorValue.Ohm333R:
          return "333 Ω";
        case ResistorValue.Ohm407R:
          return "407 Ω";
        case ResistorValue.Ohm499:
          return "499 Ω";
        default:
          throw new Exception ("unknown ResistorValue");
      }
    }

    /// <summary>
    /// Returns false for requests that only affect the adapter itself rather than the bus
    /// </summary>
    public static bool Is_Wire_Request (SAARequestID request_id)
    {
      // Any id not listed, including the values from 128 up, UnsupportedCommand and NotACommand,
      // counts as a wire request and gets the post-execute delay in Release.
      switch (request_id) {
        case SAARequestID.Version:
        case SAARequestID.SetControl:
        case SAARequestID.SetReset:
        case SAARequestID.SetWriteProtect:
        case SAARequestID.PollPmbusSignalLines:
        case SAARequestID.SetPecMode:
        case SAARequestID.SetBusMode:
        case SAARequestID.EpromBlockWrite:
        case SAARequestID.EepromBlockRead:
        case SAARequestID.SetPullUps:
        case SAARequestID.SetBusSpeed:
        case SAARequestID.RunTestProgram:
          return false;
      }
      return true;
    }

    public void Dispose ()
    {
      // Disposes only the driver; the adapter stays in Adapters until Undiscover clears the list.
      Driver.Dispose ();
    }

    #endregion

    #region "Event Case"

    /// <summary>
    /// Base for the per-adapter event arguments. Adapter names the instance, since Fire_Event
    /// passes a null sender.
    /// </summary>
    [Serializable]
    public abstract class SAAEventEventArgs  : EventArgs
    {
      public SMBusAdapter Adapter;

      public bool Is_Offline_Psuedo_Adapter { get { return false; } }
    }

    /// <summary>
    /// The new value of a setting which can be set for the SAA
    /// </summary>
    [Serializable]
    public class SettingUpdatedEventArgs : SAAEventEventArgs
    {
      internal SAARequest Request;
      public string Msg;
    }

    [Serializable]
    public class SignalLineUpdatedEventArgs : SAAEventEventArgs
    {
      public LogicLevel Value;

      public bool Is_Low { get { return Value == LogicLevel.Low; } }

      public bool Is_High { get { return Value == LogicLevel.High; } }
    }

    [Serializable]
    public class ControlLineUpdatedEventArgs : SignalLineUpdatedEventArgs
    {
      public Int32 Line;

      public string Msg { get { return "CONTROL"+Line+" now "+Value; } }
    }

    [Serializable]
    public class SMBusAlertLineUpdatedEventArgs : SignalLineUpdatedEventArgs
    {
      public string Msg { get { return "SMBALERT# now "+Value; } }
    }

    [Serializable]
    public class USBDetachedEventArgs : SAAEventEventArgs
    {
      public string Msg {
        get { return "USB SAA detached"; }
      }
    }

    [Serializable]
    public class USBReattachedEventArgs : SAAEventEventArgs
    {
      public string Msg {
        get { return "USB SAA re-attached"; }
      }
    }

    [Serializable]
    public class WarningEventArgs : SAAEventEventArgs
    {
      public WarningType Warning_Type;
      public string Message;
    }

    /// <summary>
    /// Not marked Serializable, unlike the other argument classes. Request is set only for messages
    /// about completed requests.
    /// </summary>
    public class RemotingServerMessageEventArgs : EventArgs
    {
      public RemotingServerMessageCategory Category;
      public LogMessageType Type;
      public string Message;
      public IPAddress Client_IP;

      public RequestCompleteEventArgs Request;
    }

    [Serializable]
    public class RequestCompleteEventArgs : SAAEventEventArgs
    {
      public SAARequestID
        Request;

      /// <summary>
      /// null for requests without an address, such as the version and settings requests.
      /// </summary>
      public byte? SMBus_Address;
      public byte? SMBus_Command;

      /// <summary>
      /// null when the request has no sub-command bytes or has an empty array.
      /// </summary>
      public byte[] SMBus_Sub_Command;

      public byte[] SMBus_Data;

      public SAAStatus
        Status;

      /// <summary>
      /// True for the three requests that change the settings tracked by the Set_Major_Settings
      /// methods.
      /// </summary>
      public bool Is_SAA_Settings_Request { get { return Request == SAARequestID.SetBusSpeed || Request == SAARequestID.SetPecMode || Request == SAARequestID.SetBusMode; } }

      public bool Is_SMBus_Block_Write { get { return Request == SAARequestID.BlockWrite || Request == SAARequestID.BlockWrite96; } }

      public bool Is_SMBus_Block_Read { get { return Request == SAARequestID.BlockRead || Request == SAARequestID.BlockRead96; } }
      
      /// <summary>
      /// BlockProcessCall appears in both Is_Bus_Read and Is_Bus_Write because it writes a block
      /// and reads one back.
      /// </summary>
      public bool Is_Bus_Read { get {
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
        }
        return false;
      }}

      public bool Is_Bus_Write { get {
        switch (Request) {
          case SAARequestID.WriteByte:
          case SAARequestID.WriteWord:
          case SAARequestID.BlockWrite:
          case SAARequestID.BlockProcessCall:
          case SAARequestID.BlockWrite96:
          case SAARequestID.I2CWrite:
          case SAARequestID.I2CWriteGeneric:
            return true;
        }
        return false;
      }}

      public bool Is_Success { get { return this.Status == SAAStatus.Success; } }

      /// <summary>
      /// The name of the STATUS enum value, or a details about the unrecognized STATUS
      /// </summary>
      public string Status_String { get { return SAA.Status (Status); } }

      public string Received;

      public string Payload;

      public string Message;

      /// <summary>
      /// the time the signal was generated/the request completed
      /// </summary>
      public DateTime Time_Stamp = DateTime.Now;
    }

    #endregion

    #region "Events: Event Handlers"

    [Serializable]
    public class AdapterFoundEventArgs : SAAEventEventArgs {}

    #endregion

    #region "Events: event firing"

    private static void OnControlLineUpdated(SMBusAdapter adapter, int line, LogicLevel level) {
      // Copying the delegate first means a handler removed between the null check and the call
      // cannot cause a NullReferenceException.
      var handler = ControlLineUpdated;
      if (handler != null) {
        var e = new ControlLineUpdatedEventArgs {
          Line = line, Adapter = adapter, Value = level
        };
        Fire_Event (adapter, handler, e);
      }
    }

    private static void OnSMBusAlertLineUpdated(SMBusAdapter adapter, LogicLevel level) {
      var handler = SMBusAlertLineUpdated;
      if (handler != null) {
        var e = new SMBusAlertLineUpdatedEventArgs { Adapter = adapter, Value = level };
        Fire_Event (adapter, handler, e);
      }
    }

    private static void OnUSBDetached(SMBusAdapter adapter) {
      var handler = USBDetached;
      if (handler != null) {
        var e = new USBDetachedEventArgs { Adapter = adapter };
        Fire_Event (adapter, handler, e);
      }
    }

    private static void OnUSBReattached(SMBusAdapter adapter) {
      var handler = USBReattached;
      if (handler != null) {
        var e = new USBReattachedEventArgs { Adapter = adapter };
        Fire_Event (adapter, handler, e);
      }
    }

    private static void OnWarning(SMBusAdapter adapter, WarningType warning_type, string msg)
    {
      var handler = Warning;
      if (handler != null) {
        var e = new WarningEventArgs { Adapter = adapter, Warning_Type = warning_type, Message = msg };
        Fire_Event (adapter, handler, e);
      }
    }

    protected virtual void OnRequest (SAAStatus status)
    {
      // Any exception from building the arguments or from a handler is caught and traced, so
      // listeners cannot make a request call fail.
      try {
        var request_event = RequestComplete;
        var server_message_event = RemotingServerMessage;
        // Arguments are built only when at least one of the two events has listeners.
        if (request_event != null || server_message_event != null) {
          var e = new RequestCompleteEventArgs ();
          e.Adapter = this;
          e.Request = Current_Request.SAA_Request;
          e.Status = status;
          e.Received = Current_Request.Debug_Received;
          e.Message = Current_Request.Debug_Prefix+": "+ e.Status_String;
          e.Payload = Current_Request.Payload;
          e.Time_Stamp = DateTime.Now;
          // The received text, when present, is appended after the status with a space.
          if (Current_Request.Debug_Received != "")
            e.Message += " " + Current_Request.Debug_Received;
          var request_with_address = Current_Request as SAAWithAddressRequest;
          if(request_with_address!=null)
            e.SMBus_Address = request_with_address.Address;
          var request_with_smbus_cmd = Current_Request as SAASMBusRequest;
          if(request_with_smbus_cmd!=null) {
            e.SMBus_Command = request_with_smbus_cmd.Code;
            e.SMBus_Data = request_with_smbus_cmd.Data;
            // An empty sub-command array is reported as null.
            e.SMBus_Sub_Command = request_with_smbus_cmd.Sub_Command_Code != null && request_with_smbus_cmd.Sub_Command_Code.Length > 0  ? request_with_smbus_cmd.Sub_Command_Code : null;
          }
          if (request_event != null) {
            Fire_Event (this, request_event, e);
          }
          if (server_message_event != null) {
            // The same request is echoed to RemotingServerMessage, as a warning when it failed.
            var event_args = new RemotingServerMessageEventArgs {
              Category = RemotingServerMessageCategory.Request,
              Request = e,
              Message = e.Message,
              Type = e.Is_Success ? LogMessageType.Normal : LogMessageType.Warning
            };
            Fire_Event (this, server_message_event, event_args);
          }
        }
      } catch (Exception e) {
        Trace.WriteLine("error firing Request event: {}", e.Message);
        Trace.WriteLine ("full exception: "+e.ToString ());
      }
    }

    internal static void OnSettingUpdated(SMBusAdapter adapter, SAARequest request) {
      var handler = SettingUpdated;
      if (handler != null) {
        // Msg is the request's Debug_Sent text, for example Set Bus Speed: Speed400KHz.
        var e = new SettingUpdatedEventArgs { Adapter = adapter, Request = request, Msg = request != null ? request.Debug_Sent : "" };
        Fire_Event (adapter, handler, e);
      }
    }

    internal static void Fire_Event<TEventArgs>(object sender, EventHandler<TEventArgs> handler,TEventArgs e) where TEventArgs:EventArgs {
        // Handlers always receive a null sender, whatever was passed, and run synchronously on the
        // calling thread. Their exceptions propagate, except where OnRequest catches them.
        handler(null, e);
    }

    #region Remoting Stubs

    #region Server remoting stubs

    private static void Register_Server(Type type)
    { }

    private static void Unregister_Server(Type type)
    { }

    #endregion

    #region Client remoting stubs

    private static void Register_Client(ClientOptions opts, Type type) { }

    private static void Unregister_Client(Type type) { }

    #endregion

    #endregion

    internal static void OnRemotingServerMessage(RemotingServerMessageCategory cat,LogMessageType type,string format,params object[] args) {
      var handler = RemotingServerMessage;
      if (handler != null) {
        // The message is built with StringUtils.Format, whose {} placeholders take the args in
        // order.
        var e = new RemotingServerMessageEventArgs { Message = StringUtils.Format (format, args), Category = cat, Type = type };
        Fire_Event (null, handler, e);
      }
    }

    protected static void OnAdapterDiscovered(int number,SMBusAdapter adapter)
    {
      var handler = AdapterFound;
      if (handler != null) {
        var e = new AdapterFoundEventArgs { Adapter = adapter };
        Fire_Event (adapter, handler, e);
      }
    }

    #endregion

    #region "Helper Methods"

    private static LogicLevel Logic_Level(bool level_high) {
      if (level_high) return LogicLevel.High;
      return LogicLevel.Low;
    }

    #endregion

    private SAAStatus Validate_Address(byte addr) {
      // Accepts 7-bit addresses only: 0x7F passes, 0x80 fails.
      if (addr < 0 || addr > 0x7f)
        return SAAStatus.InvalidAddress;
      return SAAStatus.Success;
    }

    private SAAStatus Validate_SMBus_Is_Supported_And_Address_Valid (byte addr) {
      // Support is checked first, so a driver without SMBus reports UnsupportedFeature even for a
      // bad address.
      if (Driver_SMBus == null)
        return SAAStatus.UnsupportedFeature;
      return Validate_Address (addr);
    }

    #region "Helper Classes"

    /// <summary>
    /// A struct, so Equals compares PEC, Mode and Speed by value, which SetMajorResult.Modified
    /// relies on.
    /// </summary>
    [Serializable]
    public struct MajorSettings {
      public bool? PEC;
      public BusMode? Mode;
      public BusSpeed? Speed;
    }

    [Serializable]
    public class SetMajorResult {
      public MajorSettings Orig;
      public MajorSettings New;
      public bool Had_Set_Error;

      /// <summary>
      /// True when any of the three settings differs between the two snapshots, including null
      /// against a value.
      /// </summary>
      public bool Modified { get { return !Orig.Equals (New); } }
    }

    /// <summary>
    /// Describes one request for logs and events: Debug_Sent collects the parameters, and
    /// Debug_Received holds the reply text.
    /// </summary>
    internal class SAARequest {
      public SAARequestID SAA_Request;

      public SAADriver.SAAResponseID SAA_Response;

      public bool SAA_Response_Byte_1_Is_Ack_Nack;

      public bool Is_Wire_Request { get { return SMBusAdapter.Is_Wire_Request (this.SAA_Request); } }

      public string Payload;

      public byte[] Data;

      /// <summary>
      /// For a ReadByte at address 88 with command 0x22 this gives ReadByte (Address 88d, Cmd
      /// 0x22).
      /// </summary>
      public string Debug_Prefix {
        get {
          var result = SAA_Request.ToString ();
          if (Debug_Sent != "")
            result += " (" + Debug_Sent + ")";
          return result;
        }
      }

      /// <summary>
      /// A comma-separated list of sent command parameters, e.g. "Address 88d, Cmd 0x22"
      /// </summary>
      public string Debug_Sent = "";

      public string Debug_Received = "";



      #region "Returned element properties"

      public SAARequest ()
      { }

      public SAARequest (SAARequestID saa_cmd, SAADriver.SAAResponseID saa_response, bool byte_1_is_ack_nack)
      {
        this.SAA_Request = saa_cmd;
        this.SAA_Response = saa_response;
        this.SAA_Response_Byte_1_Is_Ack_Nack = byte_1_is_ack_nack;
      }

      public override string ToString () {
        return Debug_Prefix;
      }

      /// <summary>
      /// Specify data retrieved (result of a READ request).
      /// </summary>
      public void Set_Received (params byte[] data)
      {
        // Stores the bytes and sets both Payload and Debug_Received to their hex text.
        Data = data;
        this.Debug_Received = this.Payload = BitUtils.Format_Hex (data);
      }

      /// <summary>
      /// Specify value retrieved (result of a READ request).  If NULL the value will be set to "---"
      /// </summary>
      public void Set_Received (object obj) {
        // Payload and Debug_Received both get the object's text.
        Debug_Received = this.Payload = obj != null ? obj.ToString () : "---";
      }

      /// <summary>
      /// Specify data to be written.
      /// </summary>
      public void Set_Written(params byte[] data) {
        // Keeps the raw bytes in Data and appends their hex text to Debug_Sent.
        Data = data;
        Set_Written(BitUtils.Format_Hex(data));
      }

      public void Set_Written (int length, byte[] data) {
        // Logs bytes 0 to length-1, so length 3 gives data[0] to data[2]. A non-positive length,
        // null data or a short array log an empty string instead.
        if (length <= 0 || data == null || data.Length < length)
          Set_Written ("");
        else
        Set_Written(BitUtils.Extract(data, 0,length - 1));
      }

      public void Set_Written (int start_i, int end_i, byte[] data) {
        Set_Written(BitUtils.Extract(data, start_i, end_i));
      }

      public void Set_Written (object obj) {
        // Payload holds only the latest value, while Debug_Sent accumulates every value, separated
        // by commas.
        this.Payload = obj.ToString ();
        if(Debug_Sent!="") Debug_Sent += ", ";
        Debug_Sent += obj.ToString ();
      }

      #endregion
    }

    internal class SAAWithAddressRequest : SAARequest {
      public byte Address;

      public SAAWithAddressRequest ()
      { }

      public SAAWithAddressRequest (SAARequestID saa_cmd, SAADriver.SAAResponseID saa_response, bool byte_1_is_ack_nack,
                                    byte addr)
        : base (saa_cmd, saa_response, byte_1_is_ack_nack) {
        this.Address = addr;
        // The address is logged in decimal with a d suffix, for example Address 88d.
        Debug_Sent = "Address " + addr + "d";
      }
    }

    internal class SAASMBusRequest : SAAWithAddressRequest {
      public byte Code;
      public byte[] Sub_Command_Code;

      public SAASMBusRequest (SAARequestID saa_cmd, SAADriver.SAAResponseID saa_response, bool byte_1_is_ack_nack,
                              byte addr, byte cmd_code, params byte[] data)
        : base (saa_cmd, saa_response, byte_1_is_ack_nack, addr) {
        this.Code = cmd_code;
        // Overwrites Data with the params array, which is empty when no data bytes are passed.
        this.Data = data;
        // Appends the command as two-digit hex after the address, for example Address 88d, Cmd
        // 0x22.
        Debug_Sent = Debug_Sent + ", Cmd 0x" + cmd_code.ToString ("X2");
      }

      public SAASMBusRequest(SAARequestID saa_cmd, SAADriver.SAAResponseID saa_response, bool byte_1_is_ack_nack, byte addr, byte cmd_code, byte[] sub_cmd_code,params byte[] data)
      : base (saa_cmd, saa_response, byte_1_is_ack_nack, addr) {
        this.Code = cmd_code;
        this.Sub_Command_Code = sub_cmd_code;
        this.Data = data;
        Debug_Sent = Debug_Sent + ", Cmd 0x" + cmd_code.ToString ("X2");
      }
    }

    [Serializable]
    public class RequestException : Exception {
      public SAAStatus
        Status;

      public SAARequestID
        Request;

      public string
        Status_String { get { return SAA.Status(this.Status); } }

      private string _Message;

      /// <summary>
      /// Returns the text given to the constructor instead of the base Exception message.
      /// </summary>
      public override string Message { get { return _Message; } }

      public RequestException (SAAStatus status, SAARequestID request, string message) {
        this.Status = status;
        this.Request = request;
        this._Message = message;
      }
    }

    [Serializable,Guid("b5ec1de5-4045-4b9b-a772-aad5fa4e1cb0"),ComVisible(true)]
    public class PullupValues : System.ICloneable {

      /// <summary>
      /// Excluded from XML serialization, so the back reference to the adapter is not written.
      /// </summary>
      [XmlIgnore]
      public SMBusAdapter Adapter;

      /// <summary>
      /// All three lines default to 2.2 kΩ, which is what Is_Default checks.
      /// </summary>
      public ResistorValue Alert = ResistorValue.Ohm22k;
      public ResistorValue Clock = ResistorValue.Ohm22k;
      public ResistorValue Data = ResistorValue.Ohm22k;

      public PullupValues Clone()
      {
        // Copies the three values but not Adapter.
        return new PullupValues { Alert = this.Alert, Clock = this.Clock, Data = this.Data };
      }

      public static string Format(ResistorValue resistor)
      {
        switch (resistor) {
          case ResistorValue.OpenDrain:
            return "Open Drain";
          case ResistorValue.Ohm22k:
            return "2.2 kΩ";
          case ResistorValue.Ohm1k:
            return "1 kΩ";
          case ResistorValue.Ohm668:
            return "668 Ω";
          case ResistorValue.Ohm289R:
            return "289 Ω";
          case ResistorValue.Ohm333R:
            return "333 Ω";
          case ResistorValue.Ohm407R:
            return "407 Ω";
          case ResistorValue.Ohm499:
            return "499 Ω";
          default:
            throw new Exception ("unknown ResistorValue");
        }
      }

      #region ICloneable Implementation

      object ICloneable.Clone() { return Clone(); }

      #endregion

      public override string ToString()
      {
        // Each value is shown through Format, for example Alert: 2.2 kΩ; Clock: 1 kΩ; Data: Open
        // Drain.
        return StringUtils.Format ("Alert: {}; Clock: {}; Data: {}", Format (Alert), Format (Clock), Format (Data));
      }

      public bool Is_Default {
        get {
          return Alert==ResistorValue.Ohm22k && Clock==ResistorValue.Ohm22k && Data==ResistorValue.Ohm22k;
        }
      }
    }

    /// <summary>
    /// Counters incremented by the request methods, on success or by kind of error; Clear resets
    /// every one of them.
    /// </summary>
    public class StatsBlock {

      public int
      numReceiveByte;
      public int
      numReadByte;
      public int
      numReadWord;
      public int
      numReadBlock;
      public int
      numSendByte;
      public int
      numWriteByte;
      public int
      numWriteWord;
      public int
      numWriteBlock;
      public int
      numProcessCall;
      public int
      numBlockWriteBlockReadProcessCall;
      public int
      numGroupCommand;
      public int
      numI2cWrite;
      public int
      numI2cRead;
      public int
      numGpioReadWrite;
      public int
      numSendEZScale;

      public int numI2cReadAddrErrors;
      public int numI2cReadStartErrors;
      public int numI2cReadWriteByte1Errors;
      public int numI2cReadRestartErrors;
      public int numI2cReadWriteByte2Errors;
      public int numI2cReadReadByteErrors;
      public int numI2cReadStopErrors;
      public int numI2cBusBusyErrors;

      public void Clear()
      {
        numReceiveByte=0;
        numReadByte=0;
        numReadWord=0;
        numReadBlock=0;
        numSendByte=0;
        numWriteByte=0;
        numWriteWord=0;
        numWriteBlock=0;
        numProcessCall=0;
        numBlockWriteBlockReadProcessCall=0;
        numGroupCommand=0;
        numI2cWrite=0;
        numI2cRead=0;
        numGpioReadWrite=0;
        numSendEZScale=0;
        numI2cReadAddrErrors=0;
        numI2cReadStartErrors=0;
        numI2cReadWriteByte1Errors=0;
        numI2cReadRestartErrors=0;
        numI2cReadWriteByte2Errors=0;
        numI2cReadReadByteErrors=0;
        numI2cReadStopErrors=0;
        numI2cBusBusyErrors=0;
      }
    }

    /// <summary>
    /// Table of named system mutexes, one per thread and key, plus a flag per key telling whether
    /// it is currently held, so a second Release returns without effect.
    /// </summary>
    protected class MutexLocks {
      private MutexHash Mutexes = new MutexHash ();

      private TIDictionary<string, bool> Locked = new TIDictionary<string, bool> ();

      protected class MutexHash : Dictionary<string, Mutex> { }

      public void Lock (string key) {
        var real_key = Key2 (key);
        Mutex mutex;
        lock (Mutexes) {
          // Created lazily and not owned at first. Its system name joins a fixed prefix with the
          // thread id and key from Key2.
          if (!Mutexes.ContainsKey (real_key)) Mutexes[real_key] = new Mutex (false, "TI-Dallas-DP-SAA-" + real_key);
          mutex = Mutexes[real_key];
        }
        try {
          while (true) {
            // Polls with 1 ms waits and 1 ms sleeps until acquired. There is no overall timeout,
            // so a key held elsewhere blocks indefinitely.
            if (mutex.WaitOne (1, false)) {
              break;
            } else {
              System.Threading.Thread.Sleep (1);
            }
          }
        } catch (AbandonedMutexException) { }
        // The flag is set only after acquisition, under the table lock.
        lock (Mutexes) Locked[real_key] = true;

      }

      public void Release (string key) {
        var real_key = Key2 (key);
        lock (Mutexes) {
          // Releasing a key this thread never locked throws.
          if (!Mutexes.ContainsKey (real_key)) throw new Exception ("can not call Release(\"" + real_key + "\") before first caling Lock(\"" + real_key + "\")");
          // Already released. This is what lets Release(status) unlock and the caller's finally
          // call Unlock_SAA again without error.
          if (!Locked[real_key]) return;
          // ReleaseMutex must run on the owning thread, and Key2 maps the same key to the mutex
          // this thread took.
          Mutexes[real_key].ReleaseMutex ();
          Locked[real_key] = false;
        }
      }

      private string Key2 (string key) {
        // Thread 7 with key 12345-main gives 7-12345-main, so each thread uses its own mutex for a
        // given key.
        return System.Threading.Thread.CurrentThread.ManagedThreadId + "-" + key;
      }
    }

    #endregion

  }

}
