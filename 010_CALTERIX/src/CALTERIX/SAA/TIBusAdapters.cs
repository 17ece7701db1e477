/*
 * Exposes USB SMBus/I2C adapters to COM clients and .NET callers as one object that forwards each
 * call to the shared static SMBusAdapter layer. Every per-adapter method turns a 1-based adapter
 * number into an entry of the static SMBusAdapter.Adapters list through Adapter() and calls the
 * matching adapter method. Status-only results are wrapped in AdapterResult. The constructor
 * subscribes to the static SMBusAdapter events and re-raises them with COM-friendly argument
 * classes. A static count of live instances lets Dispose undiscover the shared adapter list only
 * when the last instance goes away.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace CALTERIX.SAA
{
    #region from c#
    /// <summary>
    /// Plain version triple whose fields are public and settable directly.
    /// </summary>
    public class AdapterVersion
    {
        public int Major;
        public int Minor;
        public int Patch;
        public override string ToString()
        {
            // Joins the three parts with dots, so new AdapterVersion(1, 2, 3) prints "1.2.3".
            return Major + "." + Minor + "." + Patch;
        }

        /// <summary>
        /// Leaves all three parts at zero, so ToString gives "0.0.0" until the fields are set.
        /// </summary>
        public AdapterVersion()
        {

        }

        public AdapterVersion(int major, int minor, int patch)
        {
            Major = major;
            Minor = minor;
            Patch = patch;
        }

    }
    #endregion

    /// <summary>
    /// ClassInterfaceType.None means COM clients reach this class only through ITIBusAdapters, and
    /// ComSourceInterfaces publishes the events through ITIBusAdaptersEvents. The fixed Guid acts
    /// as the COM class id, so changing it breaks clients registered against it.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.Guid("29014398-8143-4E1E-ADB0-85B6C07F7162")]
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ComSourceInterfaces(typeof(ITIBusAdaptersEvents))]
    public class TIBusAdapters : ITIBusAdapters, IDisposable
    {
        #region Events

        /// <summary>
        /// This event is triggered when a SAA firmware task request completes,whether from a timeout or a response received from the board
        /// </summary>
        public event RequestCompleteEventHandler RequestComplete;

        /// <summary>
        /// This event is triggered when the host PC detects a changed state of a control line. This is enabled by using the Enable_Control_Line_Event_Monitoring settings command
        /// </summary>

        public event ControlLineUpdatedEventHandler ControlLineUpdated;
        /// <summary>
        /// This event is triggered when the host PC detects a changed state of the SMBALERT# line. This is enabled by using the Enable_SMBALERT_Event_Monitoring settings command
        /// </summary>

        public event SMBusAlertLineUpdatedEventHandler SMBusAlertLineUpdated;
        /// <summary>
        /// This event is triggered any time the API internally detects a WARNING condition, usually occurring due to inconsistencies between settings and actual states.
        /// </summary>

        public event WarningEventHandler Warning;

        /// <summary>
        /// This event is triggered when the host PC detects that a USB device has been detached
        /// </summary>

        public event USBDetachedEventHandler USBDetached;
        /// <summary>
        /// This event is triggered when the host PC detects that a USB device has been re-attached
        /// </summary>

        public event USBReattachedEventHandler USBReattached;

        #endregion

        #region Public properties


        /// <summary>
        /// Counts the static adapter list, so every instance reports the same number; it is 0
        /// before Discover() runs or after Undiscover() runs.
        /// </summary>
        public int Num_Adapters {
            get { return (SMBusAdapter.Adapters.Count); }
        }

        private string _GUID;
        /// <summary>
        /// Shared by all instances and changed only through Interlocked, so Dispose can tell when
        /// the last live instance is released.
        /// </summary>
        private static int _Live_Instances;
        private bool _Disposed;
        /// <summary>
        /// Random per instance and set once in the constructor; it is copied only into
        /// USBDetachedEventArgs so a handler can tell which instance raised the event.
        /// </summary>
        public string GUID {
            get { return (_GUID); }
        }

        /// <summary>
        /// Reads and writes a static SMBusAdapter setting, so setting it on one instance changes
        /// the behaviour of all instances.
        /// </summary>
        public bool Exceptions_On_Error
        {
            get { return (SMBusAdapter.Exceptions_On_Error); }
            set { SMBusAdapter.Exceptions_On_Error = value; }
        }

    #endregion

    #region Constructor/destructor

        /// <summary>
        /// Must be paired with Dispose, which reverses both the instance count and the event
        /// subscriptions made here.
        /// </summary>
        public TIBusAdapters()
        {
            _GUID = Guid.NewGuid().ToString();
            // Counted before subscribing, so the count includes this instance even if a static
            // event fires during construction.
            System.Threading.Interlocked.Increment(ref _Live_Instances);

            // Subscribing to static events makes the static layer keep this instance alive until
            // Dispose unsubscribes, and each instance re-raises every adapter's events, not only
            // those of adapters it used.
            SMBusAdapter.ControlLineUpdated += SMBusAdapter_ControlLineUpdated;
            SMBusAdapter.RequestComplete += SMBusAdapter_RequestComplete;
            SMBusAdapter.Warning += SMBusAdapter_Warning;
            SMBusAdapter.USBDetached += SMBusAdapter_USBDetached;
            SMBusAdapter.USBReattached += SMBusAdapter_USBReattached;
            SMBusAdapter.SMBusAlertLineUpdated += SMBusAdapter_SMBusAlertLineUpdated;

        }
        /// <summary>
        /// Fills the shared static adapter list that Num_Adapters and Adapter() read; it needs to
        /// run before any per-adapter call, or those calls throw.
        /// </summary>
        public int Discover()
        {
            return (SMBusAdapter.Discover());
        }

#endregion

    /// <summary>
    /// Like the other per-adapter methods, this throws through Adapter() when adapter_num is below
    /// 1 or above Num_Adapters, instead of returning a status.
    /// </summary>
    public bool Is_Attached(int adapter_num)
        {
            return (Adapter(adapter_num).Is_Attached);
        }


        public System.Version Version(int adapter_num)
        {
            return (Adapter(adapter_num).Version);
        }


        /// <summary>
        /// Needs no adapter and returns the text that SAA.Status gives for the code.
        /// </summary>
        public string Status_String(SAAStatus status_code)
        {
            return (SAA.Status(status_code));
        }


        #region Recieve Functions
        /// <summary>
        /// Read results are passed back as the adapter returns them. Only the status-only write
        /// calls below are wrapped in a new AdapterResult.
        /// </summary>
        public IReadByteResult Read_Byte(int adapter_num,byte addr, byte cmd_code)
        {
            return (Adapter(adapter_num).Read_Byte(addr, cmd_code));
        }

        public IReadWordResult Read_Word(int adapter_num, byte addr, byte cmd_code)
        {
            return (Adapter(adapter_num).Read_Word(addr, cmd_code));
        }

        public IReceiveByteResult Receive_Byte(int adapter_num, byte addr)
        {
            return (Adapter(adapter_num).Receive_Byte(addr));
        }

        public IReadBlockResult Read_Block(int adapter_num, byte addr, byte cmd_code)
        {
            return (Adapter(adapter_num).Read_Block(addr, cmd_code));
        }
        #endregion


        #region Transmit Functions
        /// <summary>
        /// Each transmit call wraps the adapter's returned status in a new AdapterResult so COM
        /// clients receive an object exposing the IAdapterResult interface.
        /// </summary>
        public IAdapterResult Send_Byte(int adapter_num,byte addr, byte cmd_code)
        {
            return (new AdapterResult(Adapter(adapter_num).Send_Byte(addr, cmd_code)));
        }

        public IAdapterResult Write_Byte(int adapter_num, byte addr, byte cmd_code, byte data_byte)
        {
            return (new AdapterResult(Adapter(adapter_num).Write_Byte(addr, cmd_code, data_byte)));
        }

        public IAdapterResult Write_Word(int adapter_num, byte addr, byte cmd_code, byte hi_byte, byte lo_byte)
        {
            return (new AdapterResult(Adapter(adapter_num).Write_Word(addr, cmd_code, hi_byte, lo_byte)));
        }

        /// <summary>
        /// The overloads differ only in how the payload is given: an explicit length plus bytes, a
        /// byte array, or a string of hex digits that the adapter parses.
        /// </summary>
        public IAdapterResult Write_Block(int adapter_num, byte addr, byte cmd_code, int len, byte[] data)
        {
            return (new AdapterResult(Adapter(adapter_num).Write_Block(addr, cmd_code, len, data)));
        }

        public IAdapterResult Write_Block(int adapter_num, byte addr, byte cmd_code, byte[] data)
        {
            return (new AdapterResult(Adapter(adapter_num).Write_Block(addr, cmd_code, data)));
        }

        public IAdapterResult Write_Block(int adapter_num, byte addr, byte cmd_code, string hex_bytes)
        {
            return (new AdapterResult(Adapter(adapter_num).Write_Block(addr, cmd_code, hex_bytes)));
        }

        public IAdapterResult Write_Byte(int adapter_num, byte addr, byte cmd_code, string hex_byte)
        {
            return (new AdapterResult(Adapter(adapter_num).Write_Byte(addr, cmd_code, hex_byte)));
        }


        public IAdapterResult Write_Word(int adapter_num, byte addr, byte cmd_code, string hex_word)
        {
            return (new AdapterResult(Adapter(adapter_num).Write_Word(addr, cmd_code, hex_word)));
        }

        public IAdapterResult Write_Word(int adapter_num, byte addr, byte cmd_code, byte[] word)
        {
            return (new AdapterResult(Adapter(adapter_num).Write_Word(addr, cmd_code, word)));
        }
        #endregion


        #region Process Transactions

        /// <summary>
        /// Writes hi and lo bytes under the command code and returns the word read back, all in one
        /// adapter call.
        /// </summary>
        public IReadWordResult Process_Call(int adapter_num, byte addr, byte cmd_code, byte write_hi, byte write_lo)
        {
            return (Adapter(adapter_num).Process_Call(addr, cmd_code, write_hi, write_lo));
        }
        #endregion

        #region I2C Functions
        public IReadBlockResult I2C_Read(int adapter_num, byte addr, byte command, int len)
        {
            return (Adapter(adapter_num).I2C_Read(addr, command, len));
        }


        /// <summary>
        /// Forwards the write prefix, the final write byte and the read count to the adapter
        /// without checking them here.
        /// </summary>
        public IReadBlockResult I2C_Read_Generic(int adapter_num, int num_bytes_to_write, byte[] data_to_write, byte last_write_byte, int num_bytes_to_read)
        {
            return (Adapter(adapter_num).I2C_Read_Generic(num_bytes_to_write, data_to_write, last_write_byte, num_bytes_to_read));
        }


        public IReadBlockResult I2C_Read_Generic_No_Restart(int adapter_num, byte address, int num_bytes_to_read)
        {
            return (Adapter(adapter_num).I2C_Read_Generic_No_Restart(address, num_bytes_to_read));
        }

        /// <summary>
        /// The interface declares a ref array for COM callers, while this explicit implementation
        /// forwards to the public by-value overload. The caller's array reference is never
        /// reassigned.
        /// </summary>
        IAdapterResult ITIBusAdapters.I2C_Write(int adapter_num, byte addr, byte command, ref byte[] data)
        {
            return (I2C_Write(adapter_num, addr, command, data));
        }

        IAdapterResult ITIBusAdapters.I2C_Write(int adapter_num, byte addr, byte command, int len, ref byte[] data)
        {
            return (I2C_Write(adapter_num, addr, command, len, data));
        }

        public IAdapterResult I2C_Write(int adapter_num, byte addr, byte command, byte[] data)
        {
            return (new AdapterResult(Adapter(adapter_num).I2C_Write(addr, command, data)));

        }

        /// <summary>
        /// Passes false as the last argument of the adapter's I2C_Write overload. The byte-array
        /// overload above calls the shorter adapter overload instead.
        /// </summary>
        public IAdapterResult I2C_Write(int adapter_num, byte addr, byte command, int len, byte[] data)
        {
            return (new AdapterResult(Adapter(adapter_num).I2C_Write(addr, command, len, data, false)));

        }
        /// <summary>
        /// The params form lets .NET callers list bytes inline; COM callers reach it through the
        /// explicit ref-array implementation below.
        /// </summary>
        public IAdapterResult I2C_Write_Generic(int adapter_num, params byte[] data)
        {
            return (new AdapterResult(Adapter(adapter_num).I2C_Write_Generic(data)));
        }

         public IAdapterResult I2C_Write_Generic(int adapter_num, string hex_bytes)
        {
            return (new AdapterResult(Adapter(adapter_num).I2C_Write_Generic(hex_bytes)));
        }

        IAdapterResult ITIBusAdapters.I2C_Write_Generic(int adapter_num, ref byte[] data)
        {
            return (I2C_Write_Generic(adapter_num, data));
        }

        /// <summary>
        /// Like the length-taking I2C_Write, this passes false as the last argument of the
        /// adapter's overload.
        /// </summary>
        public IAdapterResult I2C_Write_Generic(int adapter_num, int data_len, params byte[] data)
        {
            return (new AdapterResult(Adapter(adapter_num).I2C_Write_Generic(data_len, data, false)));
        }

        IAdapterResult ITIBusAdapters.I2C_Write_Generic(int adapter_num, int data_len, ref byte[] data)
        {
            return (I2C_Write_Generic(adapter_num, data_len, data));
        }

        #endregion

        #region GPIO
        /// <summary>
        /// Builds the result object first so the adapter can write the byte it reads straight into
        /// it.
        /// </summary>
        public IReadByteResult GPIO_Read_Write(int adapter_num, byte readMask, byte writeData)
        {
            ByteEncodedResult result;
            result = new ByteEncodedResult();
            
            // The returned status goes into SAA_Status, and the byte read back is stored by
            // reference into result.Data.Byte in the same call.
            result.SAA_Status = Adapter (adapter_num).GPIO_Read_Write(readMask, writeData, ref result.Data.Byte);
            return (result);

        }

        #endregion


        #region Specialized Functions
        /// <summary>
        /// Speed and PEC are settings on the chosen adapter only; other adapters keep their own
        /// values.
        /// </summary>
        public IAdapterResult Set_Bus_Speed(int adapter_num,SMBusAdapter.BusSpeed speed)
        {
            return (new AdapterResult(Adapter (adapter_num).Set_Bus_Speed(speed)));
        }

        public IAdapterResult Set_PEC(int adapter_num, bool enabled)
        {
            return (new AdapterResult(Adapter(adapter_num).Set_PEC_Enabled(enabled)));
        }

        #endregion


        #region SMBALERT# and general control lines
        /// <summary>
        /// Returns the current level of the SMBALERT# line. Changes to it arrive through the
        /// SMBusAlertLineUpdated event.
        /// </summary>
        public ILogicLevelResult Get_SMBus_Alert(int adapter_num)
        {
            return (Adapter (adapter_num).Get_SMBus_Alert());

        }
        public ILogicLevelResult Get_Control(int adapter_num, int control_line_number)
        {
            return (Adapter(adapter_num).Get_Control(control_line_number));
        }

        /// <summary>
        /// control_line_number is passed through unchecked; the adapter decides which line numbers
        /// are valid.
        /// </summary>
        public IAdapterResult Set_Control(int adapter_num, int control_line_number, LogicLevel logic_level)
        {
            return (new AdapterResult(Adapter(adapter_num).Set_Control(control_line_number, logic_level)));
        }
        #endregion

        #region Pull-up configuration
        /// <summary>
        /// Two forms: a combined PullupValues setting, or separate resistor values for data, clock
        /// and alert, each forwarded to the adapter's Set_Pull_Ups.
        /// </summary>
        public IAdapterResult Set_Pullups(int adapter_num, SMBusAdapter.PullupValues pullups)
        {
            return (new AdapterResult(Adapter (adapter_num).Set_Pull_Ups(pullups)));
        }

        public IAdapterResult Set_Pullups (int adapter_num, SMBusAdapter.ResistorValue data, SMBusAdapter.ResistorValue clock, SMBusAdapter.ResistorValue alert)
        {
            return (new AdapterResult (Adapter (adapter_num).Set_Pull_Ups (data, clock, alert)));
        }
        #endregion

        #region Undiscover, Dispose

        /// <summary>
        /// Acts on the shared static list, so calling it directly affects every instance, not only
        /// this one.
        /// </summary>
        public void Undiscover()
        {
            SMBusAdapter.Undiscover();
        }

        /// <summary>
        /// The _Disposed flag makes repeated calls harmless, so the live count drops at most once
        /// per instance.
        /// </summary>
        public void Dispose()
        {

            // Undiscover() empties the shared static adapter list, so it runs only when the last
            // live instance is disposed.
            if (_Disposed)
                return;
            _Disposed = true;
            if (System.Threading.Interlocked.Decrement(ref _Live_Instances) == 0)
                Undiscover();

            // Unsubscribing releases this instance from the static events, so it stops re-raising
            // them and can be collected.
            SMBusAdapter.ControlLineUpdated -= SMBusAdapter_ControlLineUpdated;
            SMBusAdapter.RequestComplete -= SMBusAdapter_RequestComplete;
            SMBusAdapter.Warning -= SMBusAdapter_Warning;
            SMBusAdapter.USBDetached -= SMBusAdapter_USBDetached;
            SMBusAdapter.USBReattached -= SMBusAdapter_USBReattached;
            SMBusAdapter.SMBusAlertLineUpdated -= SMBusAdapter_SMBusAlertLineUpdated;

        }
        #endregion

        #region Locking

        /// <summary>
        /// Both lock calls go to the static layer by name, so a lock taken through one instance is
        /// seen by all instances that use the same name.
        /// </summary>
        public void Lock(string lock_name)
        {
            SMBusAdapter.Lock(lock_name);
        }

        public void Release(string lock_name)
        {
            SMBusAdapter.Release(lock_name);
        }
        #endregion

        #region Event handling

        /// <summary>
        /// Each handler drops the sender and passes a wrapper built from the internal event args,
        /// since the COM-facing delegates take only an args object. No wrapper is built when no one
        /// is subscribed.
        /// </summary>
        private void SMBusAdapter_RequestComplete(object sender, SMBusAdapter.RequestCompleteEventArgs e)
        {
            if (RequestComplete != null)
                RequestComplete (new RequestCompleteEventArgs (e));
        }

        private void SMBusAdapter_ControlLineUpdated (object sender, SMBusAdapter.ControlLineUpdatedEventArgs e)
        {
            if (ControlLineUpdated != null)
                ControlLineUpdated (new ControlLineUpdatedEventArgs(e));
        }

        void SMBusAdapter_USBReattached(object sender, SMBusAdapter.USBReattachedEventArgs e)
        {
            if (USBReattached != null)
                USBReattached (new USBReattachedEventArgs(e));
        }

        /// <summary>
        /// Only this handler passes the instance, so USBDetachedEventArgs is the only wrapper whose
        /// Adapters_GUID gets filled.
        /// </summary>
        void SMBusAdapter_USBDetached(object sender, SMBusAdapter.USBDetachedEventArgs e)
        {
            if (USBDetached != null)
                USBDetached (new USBDetachedEventArgs(this, e));
        }

            /// <summary>
            /// Forwards the internal warning as a COM-visible WarningEventArgs that carries the
            /// warning type, message and adapter number.
            /// </summary>
            void SMBusAdapter_Warning(object sender, SMBusAdapter.WarningEventArgs e)
        {

            if (Warning != null)
                Warning (new WarningEventArgs(e));
        }

        void SMBusAdapter_SMBusAlertLineUpdated(object sender, SMBusAdapter.SMBusAlertLineUpdatedEventArgs e)
        {
            if (SMBusAlertLineUpdated != null)
                SMBusAlertLineUpdated (new SMBusAlertLineUpdatedEventArgs(e));
        }
    #endregion

    #region Private Methods

        #region Adapter()
        /// <summary>
        /// Returns a reference to an adapter. adapter_num is 1-based; a convenience method for making code more readable
        /// </summary>
        /// <param name="adapter_num"></param>
        /// <returns></returns>
        SMBusAdapter Adapter(int adapter_num)
        {
            // Example: with two adapters discovered, 1 maps to index 0 and 2 to index 1, while 0
            // or 3 throws before the list is indexed.
            if (adapter_num <= 0)
                throw (new Exception ("adapter numering starts at 1"));

            if (adapter_num > Num_Adapters)
                throw new TIException ("adapter #{} was not found; Discover() found {} adapters on this PC", adapter_num, Num_Adapters);

            // The list is 0-based while callers count from 1, so the index is adapter_num minus 1.
            return (SMBusAdapter.Adapters[adapter_num-1]);
        }
        #endregion

        #endregion


        #region Purpose-specific wrappers to conform to Microsoft's COM interop standards (self-made classes passed as references triggers an error)
        /// <summary>
        /// AutoDual gives each wrapper class a generated dual interface so COM clients can read its
        /// members directly. The per-class Guid values identify those interfaces.
        /// </summary>
        [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
        [System.Runtime.InteropServices.Guid("750ea049-3ca1-4185-a31d-06ee54f5db73")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public class AdapterEventArgs
        {
            #region Protected members
            /// <summary>
            /// Protected so each derived constructor can copy the number from the internal event's
            /// adapter; there is no setter.
            /// </summary>
            protected int _Adapter_Number;
            #endregion


            #region Public Members
            public int Adapter_Number {
                get { return (_Adapter_Number); }
            }

            /// <summary>
            /// Public and settable, yet filled only by USBDetachedEventArgs; in the other wrappers
            /// it stays null.
            /// </summary>
            public string Adapters_GUID;
            #endregion

        }

        /// <summary>
        /// Copies a snapshot of the internal completion event into read-only properties so COM
        /// clients can read it after the call.
        /// </summary>
        [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
        [System.Runtime.InteropServices.Guid("8a49e3e0-afea-4641-9d9d-9b306c3586b5")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public class RequestCompleteEventArgs : AdapterEventArgs 
        {
            private SMBusAdapter.SAARequestID _Request;
            public SMBusAdapter.SAARequestID Request
            {
                get { return (_Request); }
            }          

            private bool _Is_SAA_Settings_Request;
            public bool Is_SAA_Settings_Request
            {
                get { return (_Is_SAA_Settings_Request); }
            }

 
            private byte _SMBus_Address;
            public byte SMBus_Address
            {
                get { return (_SMBus_Address); }
            }

            private byte _SMBus_Command;
            public byte SMBus_Command
            {
                get { return (_SMBus_Command); }
            }

            private Byte[] _SMBus_Data;
            public Byte[] SMBus_Data
            {
                get { return (_SMBus_Data); }
            }

            private SAAStatus _Status;
            public SAAStatus Status
            {
                get { return (_Status); }
            }

            private bool _Is_Success;
            public bool Is_Success
            {
                get { return (_Is_Success); }
            }

            private string _Received;
            public string Received
            {
                get { return (_Received); }
            }

            private string _Status_String;
            public string Status_String
            {
                get { return (_Status_String); }
            }


            private string _Message;
            public string Message
            {
                get { return (_Message); }
            }

            public RequestCompleteEventArgs (SMBusAdapter.RequestCompleteEventArgs e) 
            {
                _Is_SAA_Settings_Request = e.Is_SAA_Settings_Request;
                _Is_Success = e.Is_Success;
                _Status_String = e.Status_String;
                _Message = e.Message;
                _Received = e.Received;
                _Request = e.Request;
                
                // The internal address and command are nullable; when either has no value it is
                // stored as 255, so a missing address reads as 255 here.
                _SMBus_Address = e.SMBus_Address.GetValueOrDefault (255);
                _SMBus_Command = e.SMBus_Command.GetValueOrDefault (255);
                _SMBus_Data = e.SMBus_Data;

                _Status = e.Status;
                _Status_String = e.Status_String;
                // Every wrapper takes the number from e.Adapter.Number, so the internal event is
                // expected to carry a non-null adapter.
                _Adapter_Number = e.Adapter.Number;

            }

        }

        /// <summary>
        /// Carries the warning's type and message plus the adapter number to Warning subscribers.
        /// </summary>
        [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
        [System.Runtime.InteropServices.Guid ("4deec993-34b8-40fe-bb4a-b23fc34e337b")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public class WarningEventArgs : AdapterEventArgs 
        {
            private string _Message;
            public string Message
            {
                get { return (_Message); }
            }

            private SMBusAdapter.WarningType _Warning_Type;
            public SMBusAdapter.WarningType Warning_Type
            {
                get { return (_Warning_Type); }
            }

            public WarningEventArgs (SMBusAdapter.WarningEventArgs e)
            {
                _Warning_Type = e.Warning_Type;
                _Message = e.Message;
                _Adapter_Number = e.Adapter.Number;
            }
        }

        /// <summary>
        /// Shared base for the two signal-line events; derived constructors set Value, and Is_Low
        /// and Is_High are derived from it.
        /// </summary>
        [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
        [System.Runtime.InteropServices.Guid("3c11207d-f04d-4969-a513-ab24207c462a")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public abstract class SignalLineUpdatedEventArgs : AdapterEventArgs
        {
            /// <summary>
            /// A public field, so a subscriber can change it, and Is_Low, Is_High and Message
            /// follow the changed value.
            /// </summary>
            public LogicLevel Value;

            /// <summary>
            /// Each flag is true only for its exact LogicLevel member.
            /// </summary>
            public bool Is_Low
            {
                get {return (Value == LogicLevel.Low); }
            }

            public bool Is_High
            {
                get { return (Value == LogicLevel.High); }
            }


        }

        [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
        [System.Runtime.InteropServices.Guid("b75a00a4-64b1-40a3-ada0-743b0e943f5c")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public class ControlLineUpdatedEventArgs : SignalLineUpdatedEventArgs
        {
            public string Message
            {
                get { return ("USB #" + Adapter_Number + " CONTROL" + Line.ToString() + " now " + Value.ToString()); }
            }

            public int Line;

            public ControlLineUpdatedEventArgs(SMBusAdapter.ControlLineUpdatedEventArgs e)
            {
                _Adapter_Number = e.Adapter.Number;
                Line = e.Line;
                Value = e.Value;

            }
        }

        /// <summary>
        /// Like the control-line wrapper but with no line number, since SMBALERT# is a single line
        /// per adapter.
        /// </summary>
        [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
        [System.Runtime.InteropServices.Guid("d2ef6401-3bc3-4413-98f4-37a780d0a61a")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public class SMBusAlertLineUpdatedEventArgs : SignalLineUpdatedEventArgs 
        {
            public string Message
            {
                get { return ("USB #" + Adapter_Number + " SMBALERT# now " + Value.ToString()); }
            }


            public SMBusAlertLineUpdatedEventArgs(SMBusAdapter.SMBusAlertLineUpdatedEventArgs e)
            {
                _Adapter_Number = e.Adapter.Number;
                Value = e.Value;
            }
        }

        /// <summary>
        /// Carries the adapter number and the raising instance's GUID. Message reads, for adapter
        /// 3, "USB #3 serial adapter detached".
        /// </summary>
        [System.Runtime.InteropServices.ClassInterface (System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
        [System.Runtime.InteropServices.Guid("b7d23d9e-b317-4d20-b65c-db8bddcb3ca3")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public class USBDetachedEventArgs : AdapterEventArgs 
        {
            public string Message
            {
                get { return ("USB #" + Adapter_Number + " serial adapter detached"); }
            }

            public USBDetachedEventArgs(TIBusAdapters adapters, SMBusAdapter.USBDetachedEventArgs e)
            {
                _Adapter_Number = e.Adapter.Number;
                // Takes the GUID from the TIBusAdapters instance whose handler raised the event,
                // so each instance reports its own GUID for the same detach.
                Adapters_GUID = adapters.GUID;
            }
        }


        /// <summary>
        /// Carries only the adapter number; Message reads, for adapter 1, "USB #1 serial adapter
        /// re-attached".
        /// </summary>
        [System.Runtime.InteropServices.ClassInterface (System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
        [System.Runtime.InteropServices.Guid("e118f4fa-b0f0-4c7e-abe4-eef6fc31ac7a")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public class USBReattachedEventArgs : AdapterEventArgs
        {
            public string Message
            {
                get { return ("USB #" + Adapter_Number + " serial adapter re-attached"); }
            }

            public USBReattachedEventArgs (SMBusAdapter.USBReattachedEventArgs e)
            {
                _Adapter_Number = e.Adapter.Number;
            }
        }


        #region Event Handler delegates
        /// <summary>
        /// Each delegate takes just the args object with no sender, matching how the handlers above
        /// invoke them for COM event sinks.
        /// </summary>
        public delegate void RequestCompleteEventHandler (RequestCompleteEventArgs e);
        public delegate void ControlLineUpdatedEventHandler (ControlLineUpdatedEventArgs e);
        public delegate void SMBusAlertLineUpdatedEventHandler (SMBusAlertLineUpdatedEventArgs e);
        public delegate void WarningEventHandler (WarningEventArgs e);
        public delegate void USBDetachedEventHandler (USBDetachedEventArgs e);
        public delegate void USBReattachedEventHandler (USBReattachedEventArgs e);
        #endregion

        #endregion
    }
}
