/*
 * Drives a USB HID adapter that reaches SMBus and I2C devices, a few GPIO control lines and its
 * own 8 KB EEPROM, all by trading 64-byte reports. Each public operation builds a 65-byte request;
 * sendAndReceive puts the request id from Adapter.Current_Request into byte 0, and
 * sendAndReceiveSimple sends the report and copies the reply into the shared Rx_Buffer. In the
 * reply, byte 1 is the response id, byte 2 an ack or status byte, and the payload starts at byte 3
 * or 4. Firmware images are loaded, written in 32-byte EEPROM chunks and optionally read back,
 * with progress events along the way. Feature and length checks depend on Adapter.Version, and HID
 * detach and reattach notices reopen the device by its path.
 */
using System;
using System.Diagnostics;
using System.IO;
using Hid;
using Hid.Win32;
using System.Resources;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Activation;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Ipc;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Remoting.Contexts;
using System.Runtime.Remoting.Lifetime;
using System.Security.Principal;
using System.Security.Permissions;
using System.Threading;
using CALTERIX.Misc;

namespace CALTERIX.SAA {
    /// <summary>
    /// One instance wraps one HID device and answers through the SMBusAdapter assigned to Adapter.
    /// That adapter must be set before any transfer, because sendAndReceive reads its
    /// Current_Request and the version checks read its Version. Being a MarshalByRefObject, the
    /// driver can be used across remoting boundaries by reference.
    /// </summary>
    public class SAADriver :
        MarshalByRefObject,
        IAdapterDriver, IDisposable, ISMBusAdapterDriver,
        IAdapterDriverExtras, II2CAdapterDriver {
        /// <summary>
        /// Response ids the firmware puts in reply byte 1. sendAndReceive compares that byte with
        /// the id expected by the current request, and Send_Group_Command compares it with
        /// groupCommandResponse directly. A mismatch becomes DriverError.
        /// </summary>
        internal enum SAAResponseID {
            versionResponse = 0x80,
            sendByteResponse = 0x81,
            receiveByteResponse = 0x82,
            writeByteResponse = 0x83,
            writeWordResponse = 0x84,
            readByteResponse = 0x85,
            readWordResponse = 0x86,
            processCallResponse = 0x87,
            blockWriteResponse = 0x88,
            blockReadResponse = 0x89,
            blockReadProcessCallResponse = 0x8A,
            groupCommandResponse = 0x8B,
            setControlResponse = 0x8C,
            setResetResponse = 0x8D,
            setWriteProtectResponse = 0x8E,
            pollPmbusSignalLinesResponse = 0x8F,
            alertLineAction = 0x90,
            enablePecResponse = 0x91,
            blockWrite96Response = 0x92,
            blockRead96Response = 0x93,
            i2cWriteResponse = 0x94,
            i2cReadResponse = 0x95,
            gpioReadWriteResponse = 0x96,
            setParallelModeResponse = 0x97,
            eepromBlockWriteResponse = 0x98,
            eepromBlockReadResponse = 0x99,
            setPullUpsResponse = 0x9a,
            setBusSpeedResponse = 0x9b,

            i2cWriteGenericResponse = 0x9C,
            i2cReadGenericResponse = 0x9D,

            runTestProgramResponse = 0xff,

            writeByteExtendedResponse = 0xA1,
            writeWordExtendedResponse = 0xA2,
            readByteExtendedResponse = 0xA3,
            readWordExtendedResponse = 0xA4,
        }

        /// <summary>
        /// A single logger shared by all instances; it records HID errors caught in
        /// sendAndReceiveSimple.
        /// </summary>
        static Logger Log = new Logger();
        /// <summary>
        /// The opened HID device set. Create replaces it and Dispose releases it. Slot 0, bound in
        /// Create, is the one WriteRead uses.
        /// </summary>
        public Hid.Win32.Win32DeviceSet Device;
        /// <summary>
        /// Backing field for Adapter. It stays null until a caller assigns it, and nearly every
        /// transfer dereferences it.
        /// </summary>
        SMBusAdapter _Adapter;
        /// <summary>
        /// Holds the reply of the most recent transfer: index 0 unused, 1..64 the 64 reply bytes.
        /// Each driver instance has its own buffer.
        /// </summary>
        internal byte[] Rx_Buffer = new byte[65];
 
        /// <summary>
        /// Firmware older than 1.0.5 makes Firmware_Upgrade_Required true.
        /// </summary>
        public static Version Version_Acceptable = new Version(1, 0, 5);
        /// <summary>
        /// With Version_Recommended, this sets the limit for Firmware_Upgrade_Recommended. Because
        /// both comparisons must hold, only versions below 1.0.10 report true.
        /// </summary>
        public static Version Version_Acceptable_And_Dont_Offer_Upgrade = new Version(1, 0, 10);
        public static Version Version_Recommended = new Version(1, 0, 11);
        /// <summary>first firmware version that supports parallel mode</summary>
        public static Version Version_With_Parallel_Mode = new Version(1, 0, 14);
        /// <summary>firmware version that supports 58 bytes of data at a time</summary>
        public static Version Version_Supports_58_Bytes_Data = new Version(1, 0, 13);

        /// <summary>the list of firmware versions available for download to the adapter</summary>
        public static Version[] Available_For_Download_Versions = new Version[] {
            Version_Acceptable_And_Dont_Offer_Upgrade,
            Version_Recommended, Version_Supports_58_Bytes_Data, Version_With_Parallel_Mode,
        };

        /// <summary>
        /// Passed unchanged as the timeout argument of every Device.WriteRead call.
        /// </summary>
        const int TIMEOUT = 0;

        /// <summary>
        /// Base for the two progress argument types. It is serializable, so events can carry it
        /// across a remoting boundary.
        /// </summary>
        [Serializable]
        public abstract class FirmwareProgressEventArgs : EventArgs {
            public int Percent_Complete;
            /// <summary>user should reset any progress bar they are displaying</summary>
            public bool Is_Starting { get { return Percent_Complete == 0; } }

            /// <summary>
            /// The percentage is rounded up. For example, address 4000 of length 8192 gives 48.83,
            /// which becomes 49. Address 0 gives 0, and that is what Is_Starting tests.
            /// </summary>
            public FirmwareProgressEventArgs(int address, int length) {
                int percent = (int)Math.Ceiling(100.0 * address / length);
                Percent_Complete = percent;
            }
        }

        [Serializable]
        public class FirmwareVerifyProgressEventArgs : FirmwareProgressEventArgs {
            public FirmwareVerifyProgressEventArgs(int address, int length) : base(address, length) {
            }
        }

        [Serializable]
        public class FirmwareDownloadProgressEventArgs : FirmwareProgressEventArgs {
            public FirmwareDownloadProgressEventArgs(int address, int length) : base(address, length) {
            }
        }


        /// <summary>as the download progresses, this event fires giving progress information to the client</summary>
        public event EventHandler<FirmwareDownloadProgressEventArgs> FirmwareDownloadProgress;
        /// <summary>
        /// Raised once per 32-byte chunk written by Download_Firmware(byte[]). The percentage is
        /// worked out again so that only values from 1 to 98 are raised. Address 0 gives 0 and is
        /// skipped. Address 8128 of 8192 gives 99.2, rounded up to 100, and is also skipped, so the
        /// first and last chunks raise nothing.
        /// </summary>
        protected virtual void OnFirmwareDownloadProgress(int address, int length) {
            EventHandler<FirmwareDownloadProgressEventArgs> h = FirmwareDownloadProgress;
            if (h != null) {
                FirmwareDownloadProgressEventArgs ev = new FirmwareDownloadProgressEventArgs(address, length);
                int percent = (int)Math.Ceiling(100.0 * address / length);
                // This filter means events raised here never carry 0, so Is_Starting is never true
                // for them.
                if (percent > 0 && percent < 99) {
                    SMBusAdapter.Fire_Event(this, h, ev);
                }
            }
        }

        /// <summary>as the download's read-back verification progresses, this event fires giving progress information to the client</summary>
        public event EventHandler<FirmwareVerifyProgressEventArgs> FirmwareVerifyProgress;
        /// <summary>
        /// Works like the download progress event, but is measured against the image length passed
        /// to Verify_Firmware_On_SAA rather than the full memory size. Only percentages from 1 to
        /// 98 are raised.
        /// </summary>
        protected virtual void OnFirmwareVerifyProgress(int address, int length) {
            EventHandler<FirmwareVerifyProgressEventArgs> h = FirmwareVerifyProgress;
            if (h != null) {
                FirmwareVerifyProgressEventArgs ev = new FirmwareVerifyProgressEventArgs(address, length);
                int percent = (int)Math.Ceiling(100.0 * address / length);
                if (percent > 0 && percent < 99) {
                    SMBusAdapter.Fire_Event(this, h, ev);
                }
            }
        }

        #region new HLP API
        /// <summary>
        /// Five lines, matching bits 0 to 4 of the status byte that Get_Control reads; Get_Control
        /// maps line n to bit n-1.
        /// </summary>
        public int Num_Control_Lines { get { return 5; } }
        public string Short_Name { get { return "USB-TO-GPIO"; } }
        /// <summary>Long name, the short name followed by the USB path name</summary>
        public string Long_Name { get { return "USB-TO-GPIO " + USB_Pathname; } }
        /// <summary>test for presence of this specific device</summary>
        public bool Is_Attached { get { return Device.Is_Attached; } }
        #endregion

        /// <summary>
        /// Raised from Device_DeviceChange when the HID layer reports the device gone; no reconnect
        /// is attempted here.
        /// </summary>
        public event EventHandler AdapterDetached;
        /// <summary>
        /// Raised only after Recreate has reopened the device by its old path, so handlers can use
        /// the driver straight away.
        /// </summary>
        public event EventHandler AdapterReattached;

        public SMBusAdapter Adapter { get { return _Adapter; } set { _Adapter = value; } }

        /// <summary>Does this adapter need a firmware upgrade in order to be used?</summary>
        public bool Firmware_Upgrade_Required {
            get {
                // Compares the version the adapter has recorded for this device with 1.0.5; it
                // sends no request of its own.
                return Adapter.Version < Version_Acceptable;
            }
        }

        /// <summary>It is recommended to download firmware to fix known issue</summary>
        public bool Firmware_Upgrade_Recommended {
            get {
                // Example: 1.0.9 is below both 1.0.11 and 1.0.10, so this is true. Version 1.0.10
                // fails the second test, so it is false. A null version gives false.
                return Adapter.Version != null &&
                    Adapter.Version < Version_Recommended &&
                    Adapter.Version < Version_Acceptable_And_Dont_Offer_Upgrade;
            }
        }

        public string USB_Pathname {
            get { return Device.Pathname; }
        }

        /// <summary>
        /// Decides the payload length a block transfer may use for the current firmware. Up to 32
        /// bytes is always allowed, and 33 to 58 only from firmware 1.0.13. Lengths 192 and 194
        /// pass only for writes, which sends Write_Block to its two-packet path. A missing Adapter
        /// or version, or a negative length, is refused.
        /// </summary>
        private bool Is_Valid_Data_Length(int len, bool write_operation) {
            if (Adapter == null || Adapter.Version == null) {
                return false;
            }
            if (len < 0) return false;
            if (len <= 32) return true;
            if (len <= 58 && Adapter.Version >= Version_Supports_58_Bytes_Data) return true;
            if ((len == 192 || len == 194) & write_operation) return true; // allow block_write_96
            return false;
        }
        
        /// <summary>
        /// The finalizer runs only when Dispose() was not called; Dispose() suppresses it.
        /// </summary>
        ~SAADriver() {
            Dispose(false);
        }

        /// <summary>
        /// Opens the device at once, so a new instance is already bound to its HID device and
        /// listening for device changes.
        /// </summary>
        internal SAADriver(Hid.HidDevice device) {
            Create(device);
        }

         public void Dispose() {
             Dispose(true);
             GC.SuppressFinalize(this);
         }

        bool disposed;
        /// <summary>
        /// Unhooks the device-change handler before disposing the device, so no reattach notice can
        /// call Recreate on a released driver. The disposed flag turns any later call into a no-op.
        /// The same cleanup runs whether it is called from Dispose() or from the finalizer.
        /// </summary>
        public virtual void Dispose(bool disposing) {
            if (!disposed) {
                if (Device != null) {
                    Device.DeviceChange -= new EventHandler<HidDevice.DeviceChangeEventArgs>(Device_DeviceChange);
                    Device.Dispose();
                }
                disposed = true;
            }
        }

        /// <summary>whether the given feature is supported by the current SAA firmware</summary>
        public bool Is_Feature_Supported(SAAFeature feature) {
            switch (feature) {
                case SAAFeature.BlockWriteBlockReadProcessCall: return Adapter.Version != null && Adapter.Version != new Version(1, 0, 14);
                case SAAFeature.GPIO: return true;
                case SAAFeature.GroupCommand: return Adapter.Version != null && Adapter.Version <= new Version(1, 0, 5);
                case SAAFeature.ParallelMode: return Adapter.Version != null && Adapter.Version >= Version_With_Parallel_Mode;
                case SAAFeature.ProcessCall: return Adapter.Version != null && Adapter.Version != new Version(1, 0, 14);
                case SAAFeature.PullupResistors: return true;
                case SAAFeature.SMBAlert: return true;
                default: throw new Exception("unexpected SAAFeature");
            }
        }

        /// <summary>
        /// Last known control-line byte from the adapter. The value 0xFF means it has not been read
        /// yet. Get_Signal sets it from every status reply, and Set_Control changes it only after a
        /// successful write.
        /// </summary>
        byte mLastControl = 0xFF;
        /// <summary>
        /// Guards both transfer methods so two threads cannot interleave report writes and reads on
        /// one device. Monitor locks are reentrant, so sendAndReceive can call sendAndReceiveSimple
        /// while already holding it.
        /// </summary>
        private readonly object MyLock = new object();

        /// <summary>Get SAA firmware Version number</summary>
        public SAAStatus Get_Version(out System.Version version) {
            // On failure the caller receives version 0.0 together with the error status.
            version = new Version(0, 0);
            byte[] inBuf = new byte[65];
            // The request is all zeros apart from byte 0, which sendAndReceive fills from the
            // adapter's current request.
            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }
            // Reply bytes 2, 3 and 4 are major, minor and build. For example, 01 00 0B becomes
            // 1.0.11.
            version = new Version(Rx_Buffer[2], Rx_Buffer[3], Rx_Buffer[4]);
            return SAAStatus.Success;
        }
        public SAAStatus Receive_Byte(byte addr, out byte data) {
            data = 0;
            byte[] inBuf = new byte[65];
            // Turns the 7-bit address into the 8-bit address with the read bit set. For example,
            // 0x5A becomes 0xB5. Addresses of 0x80 or more make Convert.ToByte throw
            // OverflowException, not return a status.
            inBuf[1] = Convert.ToByte((addr * 2) + 1);

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }

            data = Rx_Buffer[3];
            return SAAStatus.Success;
        }

        public SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data) {
            data = 0;
            byte[] inBuf = new byte[65];
            // Write address, then command code, then the read address for the repeated start. For
            // 0x5A that is B4, cmd, B5.
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = Convert.ToByte((addr * 2) + 1);

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }

            // In the reply, byte 2 is the ack that sendAndReceive may check, and the data byte
            // follows it at index 3.
            data = Rx_Buffer[3];
            return status;
        }

        public SAAStatus Read_Word(byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte) {
            hi_byte = lo_byte = 0;
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = Convert.ToByte((addr * 2) + 1);

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }

            // The word comes back low byte first: Rx_Buffer[3] is the low byte and Rx_Buffer[4]
            // the high byte. For example, bytes 34 12 give hi 0x12 and lo 0x34.
            hi_byte = Rx_Buffer[4];
            lo_byte = Rx_Buffer[3];
            return SAAStatus.Success;
        }

        /// <summary>The SAA reads and returns 1-32 byte block</summary>
        public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data) {
            data = new byte[0];
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = Convert.ToByte((addr * 2) + 1);

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }

            // Reply byte 3 is the block count reported by the device, and the block starts at byte
            // 4. The copy stops at the end of Rx_Buffer, so at most 61 bytes are taken even if the
            // count says more.
            int returned = Rx_Buffer[3];
            int i = 0;
            data = new byte[returned];
            for (i = 0; i < returned && i + 4 < Rx_Buffer.Length; i++) {
                data[i] = Rx_Buffer[i + 4];
            }
            // The length is checked after the copy. A block of 40 bytes on firmware older than
            // 1.0.13 therefore returns InvalidLength while data still holds those 40 bytes.
            if (!Is_Valid_Data_Length(returned, false)) {
                return SAAStatus.InvalidLength;
            }
            return SAAStatus.Success;
        }

        public SAAStatus Send_Byte(byte addr, byte cmd_code) {
            byte[] inBuf = new byte[65];
            // A send-byte request carries only the write address and the command code; no reply
            // data is read.
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;

            return sendAndReceive(inBuf);
        }

        public SAAStatus Write_Byte(byte addr, byte cmd_code, byte data_byte) {
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = data_byte;

            return sendAndReceive(inBuf);
        }

        public SAAStatus Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte) {
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            // Words go out low byte first, the same order Read_Word expects back.
            inBuf[3] = lo_byte;
            inBuf[4] = hi_byte;
            return sendAndReceive(inBuf);
        }

        public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data) {
            // Refuses lengths the firmware cannot take. Any length from 0 to 58 that passes uses
            // the single-packet path below.
            if (!Is_Valid_Data_Length(len, true)) {
                return SAAStatus.InvalidLength;
            }

            // normal case writes from 1-32 bytes to one device
            if (len < 96) {
                byte[] inBuf = new byte[65];
                inBuf[1] = Convert.ToByte(addr * 2);
                inBuf[2] = cmd_code;
                // With up to 58 data bytes from index 4, the last index used is 61, inside the 64
                // bytes that are sent. The data array must hold at least len bytes.
                inBuf[3] = Convert.ToByte(len); // byte count

                int i = 0;
                for (i = 0; i < len; i++) {
                    inBuf[i + 4] = data[i];
                }
                return sendAndReceive(inBuf);
            }

            // 96-byte block write, issued as (2) regular block writes
            byte[] inBuf2 = new byte[65];
            inBuf2[1] = Convert.ToByte(addr * 2);
            inBuf2[2] = cmd_code;
            inBuf2[3] = 1; // block part 1

            int j = 0;
            for (j = 0; j <= 47; j++) {
                inBuf2[j + 4] = data[j];
            }

            // Part 2 is sent only if part 1 succeeds, so a failure leaves the device with the
            // first part only.
            SAAStatus status = sendAndReceive(inBuf2);
            if (status != SAAStatus.Success) {
                return status;
            }

            inBuf2[1] = Convert.ToByte(addr * 2);
            inBuf2[2] = cmd_code;
            inBuf2[3] = 2; // block part 2

            // Reuses the part 1 buffer and overwrites bytes 4 to 53. That covers every byte part 1
            // set, and the part 2 data starts at data[48].
            for (j = 0; j <= 49; j++) {
                inBuf2[j + 4] = data[j + 48];
            }

            return sendAndReceive(inBuf2);
        }

        public SAAStatus Process_Call(byte addr, byte cmd_code,
            byte writeHi, byte writeLo, out byte readHi, out byte readLo) {
            readHi = readLo = 0;
            // Firmware 1.0.14 is refused before anything is sent.
            if (!Is_Feature_Supported(SAAFeature.ProcessCall)) {
                return SAAStatus.SAAFirmwareDoesNotSupportProcessCall;
            }

            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            // The written word goes low byte first, then the read address for the repeated start
            // at byte 5.
            inBuf[3] = writeLo;
            inBuf[4] = writeHi;
            inBuf[5] = Convert.ToByte((addr * 2) + 1);

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }

            // The returned word arrives low byte first, like Read_Word.
            readLo = Rx_Buffer[3];
            readHi = Rx_Buffer[4];
            return SAAStatus.Success;
        }

        public SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code,
            int byteCount, byte[] Write_Block, out byte[] Read_Block) {
            Read_Block = new byte[0];
            // Uses the same firmware rule as Process_Call and returns the same status when
            // refused.
            if (!Is_Feature_Supported(SAAFeature.BlockWriteBlockReadProcessCall)) {
                return SAAStatus.SAAFirmwareDoesNotSupportProcessCall;
            }
            // Counts above 31 are refused. With the write block starting at byte 5, 31 bytes end
            // at index 35.
            if (byteCount > 0x1F) { // can only do 1-31 bytes at a time
                return SAAStatus.InvalidLength;
            }

            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = Convert.ToByte(byteCount);
            // Here the read address comes before the write data, unlike Process_Call. Byte 3 is
            // the count and byte 4 the read address.
            inBuf[4] = Convert.ToByte((addr * 2) + 1);
            int i = 0;
            for (i = 0; i < byteCount; i++) {
                inBuf[i + 5] = Write_Block[i];
            }

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }

            // Reply byte 3 holds the count of bytes the device returned, and they start at byte 4.
            int returned = Rx_Buffer[3];
            Read_Block = new Byte[returned];
            for (i = 0; i < returned; i++) {
                Read_Block[i] = Rx_Buffer[i + 4];
            }
            return SAAStatus.Success;
        }

        public SAAStatus Set_Bus_Speed(SMBusAdapter.BusSpeed speed) {
            byte[] inBuf = new byte[65];
            // 100 kHz is sent as 0 and 400 kHz as 1. For 1 MHz nothing is sent. Any other enum
            // value leaves byte 1 at zero, the same as 100 kHz.
            if (speed == SMBusAdapter.BusSpeed.Speed100KHz) {
                inBuf[1] = 0;
            }else if (speed == SMBusAdapter.BusSpeed.Speed400KHz) {
                inBuf[1] = 1;
            }else if (speed == SMBusAdapter.BusSpeed.Speed1MHz) {
                return SAAStatus.UnsupportedFeature;
            }

            return sendAndReceive(inBuf);
        }

        public SAAStatus Set_PEC_Enabled(bool enabled) {
            byte[] inBuf = new byte[65];
            // Byte 1 is 1 to switch packet error checking on and 0 to switch it off. Nothing else
            // goes in the request.
            if (enabled) {
                inBuf[1] = 1;
            } else {
                inBuf[1] = 0;
            }

            return sendAndReceive(inBuf);
        }

        public SAAStatus Get_SMBusAlert(out LogicLevel logic_level) {
            return Get_Signal(5, out logic_level);
        }

        public SAAStatus Get_Control(int control_line_number, out LogicLevel logic_level) {
            return Get_Signal(control_line_number - 1, out logic_level);
        }

        /// <summary>
        /// Reads the adapter's signal byte from reply byte 2 and tests one bit. For example, a byte
        /// of 0x22 and signal index 1 give mask 0x02, so the result is High. Every successful read
        /// also refreshes mLastControl, which Set_Control builds on.
        /// </summary>
        SAAStatus Get_Signal(int signal_index, out LogicLevel logic_level) {
            logic_level = LogicLevel.Low;
            byte[] inBuf = new byte[65];
            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }
            // Cached even when a line other than the one asked for is read, so later Set_Control
            // calls start from the current state of every line.
            mLastControl = Rx_Buffer[2];
            byte pow = Convert.ToByte(Math.Pow(2.0, signal_index));
            if ((Rx_Buffer[2] & pow) != 0) {
                logic_level = LogicLevel.High;
            } else {
                logic_level = LogicLevel.Low;
            }
            return SAAStatus.Success;
        }

        /// <summary>
        /// Changes one control line by writing the whole line byte. The last known byte has the
        /// chosen bit set or cleared. The line must be 1 to 8, or Convert.ToByte overflows.
        /// </summary>
        public SAAStatus Set_Control(int control_line_number, LogicLevel logic_level) {
            LogicLevel ll;
            // The byte is not known yet, so it is read once first; the status of that read is not
            // checked.
            if (mLastControl == 0xFF) {
                Get_Control(1, out ll);
            }
            byte[] inBuf = new byte[65];
            byte pow = Convert.ToByte(Math.Pow(2.0, control_line_number - 1));
            if (logic_level == LogicLevel.High || mLastControl == 0xFF) {
                inBuf[1] = (byte)(mLastControl | pow);
            } else {
                inBuf[1] = (byte)(mLastControl & ~(pow));
            }
            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }
            // The cache moves only when the write succeeded, so a failed write leaves the last
            // confirmed state.
            mLastControl = inBuf[1];
            return SAAStatus.Success;
        }

        // The Group Command routine sends a packet to the adapter ( USB ) that should include any number of commands to execute. 
        // This packet is type 139. 
        // All commands must be contained within the 64 byte packet. 
        // Each command must start with a byte stating the length of the command at the beginning. 
        // After this byte should be the actual command. 
        // This repeats until the USB packet has been filled.
        public SAAStatus Send_Group_Command(byte[] group) {
            // Packets longer than one report are refused before anything is sent.
            if (group.Length > 64) {
                return SAAStatus.DriverError;
            }
            // Sent through the simple path, so byte 0 of the caller's array is not overwritten.
            // The caller must place the request id there. The reply is checked here against
            // groupCommandResponse, not against Adapter.Current_Request.
            SAAStatus status = sendAndReceiveSimple(group);
            if (status != SAAStatus.Success) {
                return status;
            }
            if (Rx_Buffer[1] != (byte)SAAResponseID.groupCommandResponse) {
                return SAAStatus.DriverError;
            }
            // Reply byte 2 is the adapter's status for the whole group; any nonzero value fails
            // the call.
            if (Rx_Buffer[2] != 0) {
                return SAAStatus.InvalidResponse;
            }
            return SAAStatus.Success;
        }

        public SAAStatus Set_Parallel_Mode(bool enabled) {
            byte[] inBuf = new byte[65];
            // Byte 1 is 1 to turn parallel mode on and 0 to turn it off. This method does not
            // check the firmware version first.
            if (enabled) {
                inBuf[1] = 1;
            } else {
                inBuf[1] = 0;
            }
            return sendAndReceive(inBuf);
        }

        public SAAStatus Set_Pull_Ups(SMBusAdapter.PullupValues pullups) {
            byte[] inBuf = new byte[65];
            // Each pull-up setting goes in its own byte: data line, clock line, then alert line.
            // Values above 255 make Convert.ToByte throw.
            inBuf[1] = Convert.ToByte(pullups.Data);
            inBuf[2] = Convert.ToByte(pullups.Clock);
            inBuf[3] = Convert.ToByte(pullups.Alert);

            return sendAndReceive(inBuf);
        }

        /// <summary>
        /// A combined GPIO exchange. The read mask and the output data go in bytes 1 and 2, and the
        /// pin levels come back in reply byte 3. On failure readData keeps whatever the caller
        /// passed in.
        /// </summary>
        public SAAStatus GPIO_Read_Write(byte readMask, byte writeData, ref byte readData) {
            byte[] inBuf = new byte[65];
            inBuf[1] = readMask;
            inBuf[2] = writeData;

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }
            readData = Rx_Buffer[3];
            return SAAStatus.Success;
        }

        public SAAStatus readBlock96(byte addr, byte cmd_code, out byte[] data) {
            data = new byte[0];
            // The array is larger than one report, but sendAndReceiveSimple sends only its first
            // 64 bytes.
            byte[] inBuf = new byte[63 + 32 + 4];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = 2; // Read
            inBuf[3] = Convert.ToByte((addr * 2) + 1);
            // The 96 bytes are fetched in two requests that differ only in the sub-command at byte
            // 4. The first fetches bytes 0 to 47 and the second bytes 48 to 95.
            inBuf[4] = 1; // subcommand to read first 48 bytes
            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }
            // The reply echoes the part number at byte 3. Any other value is treated as an
            // out-of-step reply, and the call stops before copying.
            if (Rx_Buffer[3] != 1) {
                return SAAStatus.DriverError;
            }
            data = new byte[96];
            int i = 0;
            for (i = 0; i <= 47; i++) {
                // 48 data bytes start at reply byte 4.
                data[i] = Rx_Buffer[i + 4];
            }
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = 2; // Read
            inBuf[3] = Convert.ToByte((addr * 2) + 1);
            inBuf[4] = 2; // subcommand to read next 48 bytes
            status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }
            // If the second part fails, data already holds the first 48 bytes and the other 48 are
            // zero.
            if (Rx_Buffer[3] != 2) {
                return SAAStatus.DriverError;
            }
            for (i = 0; i <= 47; i++) {
                data[i + 48] = Rx_Buffer[i + 4];
            }
            return SAAStatus.Success;
        }

        /// <summary>read the specified firmware image into a byte array</summary>
        /// <param name="filename">the name of the firmware image file</param>
        /// <exception cref="System.Exception">If anything goes wrong; see the inner exception</exception>
        /// <returns>byte array of the firmware image</returns>
        public byte[] Read_Firmware_Image(string filename) {
            try {
                // FileMode.Open throws if the file is missing. The stream is closed by the stream
                // overload in every case.
                FileStream s = new FileStream(filename, FileMode.Open);
                return Read_Firmware_Image(s);
            } catch (Exception e) {
                // Errors come back wrapped twice: this message wraps the stream overload's
                // message, which wraps the original exception.
                throw new Exception("error reading or parsing SAA firmware file " + filename, e);
            }
        }
       
        /// <summary>read the firmware image from the given file and download it</summary>
        /// <param name="filename">the name of the firmware image file</param>
        /// <param name="read_back_validate">If true, each byte is read back after being written and checked for accuracy.</param>
        /// <exception cref="System.Exception">If anything goes wrong; see the inner exception</exception> 
        public void Download_Firmware(string filename, bool read_back_validate) {
            // Loading happens before any EEPROM write, so a bad or oversized file fails without
            // touching the adapter.
            byte[] eeprom_data = Read_Firmware_Image(filename);

            // write the image to the SAA's serial EEPROM
            Download_Firmware(eeprom_data);

            if (read_back_validate) {
                // read back image and check syntax and values
                Verify_Firmware_On_SAA(eeprom_data);
            }
        }

        /// <summary>download the latest firmware x hex file embedded in the code</summary>
        /// <param name="read_back_validate">If true, each byte is read back after being written and checked for accuracy.</param>
        /// <exception cref="System.Exception">If anything goes wrong; see the inner exception</exception> 
        public void Download_Latest_Firmware(bool read_back_validate) {
            // The image embedded as usb_saa_v1_0_11_bin, the same one Download_Firmware(Version)
            // uses for 1.0.11.
            Byte[] hex = CALTERIX.SAA.Properties.Resources.usb_saa_v1_0_11_bin;

            // write the image to the SAA's serial EEPROM
            Download_Firmware(hex);

            if (read_back_validate) {
                // read back image and check syntax and values
                Verify_Firmware_On_SAA(hex);
            }
        }

        /// <summary>download the specified firmware x hex file embedded in the code</summary>
        /// <param name="read_back_validate">If true, each byte is read back after being written and checked for accuracy.</param>
        /// <exception cref="System.Exception">If anything goes wrong</exception> 
        public void Download_Firmware(Version version, bool read_back_validate) {
            // version-dependent resources.hex file embedded in the DLL
            byte[] hex = null;
            // Only 1.0.10, 1.0.11, 1.0.13 and 1.0.14 are embedded, matching
            // Available_For_Download_Versions; any other version throws below.
            if (version == new Version(1, 0, 10)) {
                hex = CALTERIX.SAA.Properties.Resources.usb_saa_v1_0_10_bin;
            } else if (version == new Version(1, 0, 11)) {
                hex = CALTERIX.SAA.Properties.Resources.usb_saa_v1_0_11_bin;
            } else if (version == new Version(1, 0, 13)) {
                hex = CALTERIX.SAA.Properties.Resources.usb_saa_v1_0_13_bin;
            } else if (version == new Version(1, 0, 14)) {
                hex = CALTERIX.SAA.Properties.Resources.usb_saa_v1_0_14_bin;
            }
            if (hex != null) {
                // write the image to the SAA's serial EEPROM
                Download_Firmware(hex);

                if (read_back_validate) {
                    // read back image and check syntax and values
                    Verify_Firmware_On_SAA(hex);
                }
            } else {
                throw new Exception("Firmware " + version.ToString() + " is not embedded in CALTERIX.SAA");
            }

            }

        /// <summary>write a firmare image into eeprom on this adapter</summary>
        /// <param name="firmware_data">byte data for the image; use Read_Firmware_Image to get this</param>
        /// <exception cref="System.Exception">If anything goes wrong</exception>
        /// <remarks>
        /// Once the firmware has been downloaded, you should re-enumerate the SAA and verify Get_Firmware_Version.
        /// </remarks>
        public void Download_Firmware(Byte[] firmware_data) {
            // Always writes the whole 8192-byte memory in 32-byte chunks, 256 writes in all, and
            // fills everything past the end of the image with 0xFF. For example, a 1000-byte image
            // fills chunk 31 up to offset 7 and pads the rest.
            int address = 0;
            int numBytes = 0;
            byte[] data = new byte[32];
            int length = USB_Adapter_Memory_Size;
            while (length > 0) {
                int i = 0;
                if (length >= 32) {
                    numBytes = 32;
                } else {
                    numBytes = length;
                }
                for (i = 0; i < numBytes; i++) {
                    if (i + address < firmware_data.Length) {
                        data[i] = firmware_data[i + address];
                    } else {
                        data[i] = 0xFF;
                    }
                }

                // Progress is reported before each chunk is written, measured against the full
                // memory size, not the image length.
                OnFirmwareDownloadProgress(address, USB_Adapter_Memory_Size);
                SAAStatus status = writeEeprom(address, numBytes, data);
                if (status != SAAStatus.Success) {
                    // The first failed chunk stops the download and leaves the EEPROM partly
                    // rewritten. The message gives the chunk address and its size.
                    throw new Exception("error writing SAA EEPROM at address " + address + ", offset " + numBytes + ": " + status);
                }
                address = address + numBytes;
                length = length - numBytes;

                // protection from drivers that don't 'fully' write the eeprom, i.e. interruptions in a stream of writes
                System.Threading.Thread.Sleep(25);
            }
        }


        /// <summary>compare a specified firmware hex file to EEPROM on this SAA</summary>
        /// <param name="filename">the filname to read; use Read_Firmware_Image to load the file and pass the bytes directly to Verify_Firmware_On_SAA</param>
        /// <exception cref="System.Exception">If validation failed</exception>
        public void Verify_Firmware_On_SAA(string filename) {
	        // The file is read and parsed again here, not shared with an earlier download.
	        this.Verify_Firmware_On_SAA( Read_Firmware_Image( filename ) );
        }

        /// <summary>compare a specified firmware image with entire EEPROM on this SAA</summary>
        /// <param name="firmware_data">firmware image loaded into bytes; you can use Read_Firmware_Image to convert a firmware hex file</param>
        /// <exception cref="System.Exception">If any bytes are incorrect in EEPROM on SAA adapter</exception>
        public void Verify_Firmware_On_SAA(byte[] firmware_data) {
            int address = 0;
            int numBytes = 0;
            byte[] write_data = new byte[32];
            int remain = firmware_data.Length;
            while (remain > 0) {
                int i = 0;
                if (remain >= 32) {
                    numBytes = 32;
                } else {
                    numBytes = remain;
                }

                OnFirmwareVerifyProgress(address, firmware_data.Length);
                // Despite its name, write_data receives the bytes read back. It is reused for
                // every chunk, and readEeprom fills only numBytes of it.
                SAAStatus status = readEeprom(address, numBytes, ref write_data);
                if (status != SAAStatus.Success) {
                    throw new Exception("error reading SAA EEPROM at address " + address + ", offset " + numBytes + ": " + status);
                }

                for (i = 0; i < numBytes; i++) {
                    if (firmware_data[i + address] != write_data[i]) {
                        throw new Exception("SAA EEPROM validate failed: at address " + address + ", offset " + i + " the EEPROM contained 0x" + write_data[i].ToString("X2") + " but we expected to find " + firmware_data[i + address].ToString("X2"));
                    }
                }
                address = address + numBytes;
                remain = remain - numBytes;
            }
        }

        /// <summary>
        /// Writes up to 32 bytes at an EEPROM address under the adapter's lock. Current_Request is
        /// set first, because sendAndReceive takes the request id from it and checks the reply
        /// against it. Every return goes through Adapter.Release, and Unlock_SAA in finally frees
        /// the lock on every path, exceptions included.
        /// </summary>
        public SAAStatus writeEeprom(int address, int numBytes, byte[] data) {
            Adapter.Lock_SAA();
            try {
                Adapter.Current_Request = new SMBusAdapter.SAARequest(SMBusAdapter.SAARequestID.eepromBlockWriteRequest, SAAResponseID.eepromBlockWriteResponse, true);
                Adapter.Current_Request.Set_Written("Address " + address + "d, " + BitUtils.Format_Hex(numBytes, data));

                // The address must be 0 to 8191, the count 1 to 32, and the chunk must not run
                // past the end of memory. For example, address 8180 with 32 bytes is refused,
                // since only 12 remain.
                if (address < 0 || address >= USB_Adapter_Memory_Size) {
                    return Adapter.Release(SAAStatus.InvalidAddress);
                }
                if (numBytes < 1 || numBytes > 32) {
                    return Adapter.Release(SAAStatus.InvalidLength);
                }
                if (numBytes > (USB_Adapter_Memory_Size - address)) {
                    return Adapter.Release(SAAStatus.InvalidLength);
                }

                byte[] inBuf = new byte[65];
                // The address goes high byte first. For example, 0x1FE0 is sent as 1F E0.
                inBuf[1] = Convert.ToByte((address >> 8) & 0xff);
                inBuf[2] = Convert.ToByte(address & 255);
                inBuf[3] = Convert.ToByte(numBytes);
                int i = 0;
                for (i = 0; i < numBytes; i++) {
                    inBuf[i + 4] = data[i];
                }

                return Adapter.Release(sendAndReceive(inBuf));
            } finally {
                Adapter.Unlock_SAA();
            }
        }
        /// <summary>
        /// Same framing and limits as writeEeprom. The caller's array must hold at least numBytes,
        /// and the read bytes are also recorded on the current request.
        /// </summary>
        public SAAStatus readEeprom(int address, int numBytes, ref byte[] data) {
            Adapter.Lock_SAA(); // header
            try {
                Adapter.Current_Request = new SMBusAdapter.SAARequest(SMBusAdapter.SAARequestID.eepromBlockReadRequest, SAAResponseID.eepromBlockReadResponse, true);
                Adapter.Current_Request.Set_Written("Address " + address + "d");

                if (address < 0 || address >= USB_Adapter_Memory_Size) return Adapter.Release(SAAStatus.InvalidAddress);
                if (numBytes < 1 || numBytes > 32) return Adapter.Release(SAAStatus.InvalidLength);
                if (numBytes > (USB_Adapter_Memory_Size - address)) return Adapter.Release(SAAStatus.InvalidLength);

                byte[] inBuf = new byte[65];
                inBuf[1] = Convert.ToByte((address >> 8) & 0xff);
                inBuf[2] = Convert.ToByte(address & 255);
                inBuf[3] = Convert.ToByte(numBytes);

                SAAStatus status = sendAndReceive(inBuf);
                if (status != SAAStatus.Success) {
                    return Adapter.Release(status);
                }

                int i = 0;
                for (i = 0; i < numBytes; i++) {
                    // EEPROM data starts at reply byte 3, right after the response id and the ack
                    // byte.
                    data[i] = Rx_Buffer[i + 3];
                }
                Adapter.Current_Request.Set_Received(data);
                return Adapter.Release(SAAStatus.Success);
            } finally {
                Adapter.Unlock_SAA(); // footer
            }
        }

        /// <summary>execute test code previously loaded at a preset memory address</summary>
	    /// <returns>see documentation</returns>
        public SAAStatus runTestProgram() {
            Adapter.Lock_SAA(); // header
            try {
                Adapter.Current_Request = new SMBusAdapter.SAARequest(SMBusAdapter.SAARequestID.runTestProgramRequest, SAAResponseID.runTestProgramResponse, true);

                byte[] inBuf = new byte[65];

                SAAStatus status = sendAndReceive(inBuf);
                if (status != SAAStatus.Success) {
                    return Adapter.Release(status);
                }
                return Adapter.Release(SAAStatus.Success);
            } finally {
                Adapter.Unlock_SAA(); // footer
            }
        }

        // I2C master read (USB HID version > 1.0.4) [also known as 'generic']
        public SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data) {
            data = new byte[0];
            // 1 to 62 bytes, the most that fits from reply byte 3 to the end of Rx_Buffer at index
            // 64.
            if (dataLen < 1 || dataLen > 62) {
                return SAAStatus.InvalidLength;
            }
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = command;
            inBuf[3] = Convert.ToByte((addr * 2) + 1);
            // The request carries the write address, the command, the read address and then the
            // byte count.
            inBuf[4] = Convert.ToByte(dataLen);

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }

            int i = 0;
            data = new byte[dataLen];
            for (i = 0; i < dataLen; i++) {
                // The data starts at reply byte 3. No count is read from the reply; dataLen bytes
                // are always copied.
                data[i] = Rx_Buffer[i + 3];
            }

            return SAAStatus.Success;
        }

        // I2C master write (USB HID version > 1.0.4) [also known as 'generic']
        public SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data) {
            // 1 to 60 bytes, so the last data index is 63, the final byte of the 64-byte report.
            if (dataLen < 1 || dataLen > 60) {
                return SAAStatus.InvalidLength;
            }
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = command;
            inBuf[3] = Convert.ToByte(dataLen);
            int i = 0;
            for (i = 0; i < dataLen; i++) {
                inBuf[i + 4] = data[i];
            }

            return sendAndReceive(inBuf);
        }


        // Restart versions of I2C read and write .
        // ---------------------------------------------------------
        // The user stuffs the 62 bytes arg with the bytes to be written.

        // In the read version, the last write byte represents an address called
        // SystemManagerAddress in Intel documents. This the 8-bit single byte program value. Do not
        // treat this byte as an index.
        public SAAStatus I2C_Read_Generic(int numBytesToWrite, byte[] dataWrite, byte lastWriteByte, int numBytesToRead, ref byte[] dataRead) {
            // The write count must be 2 to 60 and the read count 1 to 62. The write bytes start at
            // index 2, and bytes 62 and 63 are kept for the last write byte and the read count.
            if (numBytesToWrite < 2 || numBytesToWrite > 60) {
                return SAAStatus.InvalidLength;
            }
            if (numBytesToRead < 1 || numBytesToRead > 62) {
                return SAAStatus.InvalidLength;
            }
            byte[] inBuf = new byte[65];

            inBuf[1] = Convert.ToByte(numBytesToWrite); // see above
            int i = 0;
            // Every element of dataWrite is copied, not just numBytesToWrite of them; the count
            // byte tells the firmware how many to use.
            for (i = 0; i <= dataWrite.Length - 1; i++) {
                inBuf[i + 2] = dataWrite[i]; // see above
            }
            inBuf[62] = lastWriteByte; // Last write char
            inBuf[63] = Convert.ToByte(numBytesToRead); // See above

            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }
            for (i = 0; i < numBytesToRead; i++) {
                // The caller's dataRead must already hold at least numBytesToRead elements; it is
                // filled, not allocated.
                dataRead[i] = Rx_Buffer[i + 3];
            }

            return SAAStatus.Success;
        }

        // This function is used for I2C Generic Restart (Write Only)
        public SAAStatus I2C_Write_Generic(int dataLen, params Byte[] data) {
            int i = 0;
            byte[] inBuf;

            // 2 to 62 bytes fill indices 2 to 63, the rest of the report after the count byte.
            if (dataLen < 2 || dataLen > 62)
                return SAAStatus.InvalidLength;

            inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(dataLen);
            for (i = 0; i < dataLen; i++) {
                inBuf[i + 2] = data[i];
            }
            return sendAndReceive(inBuf);
        }

        //# This function implements a Generic Restart Read without any Address bytes
        public SAAStatus I2C_Read_Generic_No_Restart(Byte address, int numBytesToRead, ref Byte[] data) {
            int i = 0;
            if (address < 0 || address > 0xff) {
                return SAAStatus.InvalidAddress;
            }
            if (numBytesToRead < 1 || numBytesToRead > 62) {
                return SAAStatus.InvalidLength;
            }
            Byte[] inBuf = new Byte[65];
            // Byte 1 stays zero, so nothing is written first. Only the address at byte 62 and the
            // read count at byte 63 are set, the same slots that I2C_Read_Generic uses.
            inBuf[62] = address;
            inBuf[63] = Convert.ToByte(numBytesToRead);
            SAAStatus status = sendAndReceive(inBuf);
            if (status != SAAStatus.Success) {
                return status;
            }
            for (i = 0; i < numBytesToRead; i++) {
                // As in I2C_Read_Generic, data must be allocated by the caller with room for
                // numBytesToRead.
                data[i] = Rx_Buffer[i + 3];
            }
            return SAAStatus.Success;
        }

        void Device_DeviceChange(object sender, HidDevice.DeviceChangeEventArgs e) {
            switch (e.Change) {
                case HidDevice.ChangeID.Detached:
                    OnAdapterDetached();
                    break;
                case HidDevice.ChangeID.Reattached:
                    // The device is reopened before AdapterReattached is raised, so handlers
                    // already see the new Device.
                    Recreate();
                    OnAdapterReattached();
                    break;
            }
        }

        /// <summary>
        /// Binds a newly created HID device, disposing any previous one. The cast needs a
        /// Win32DeviceSet, and the first unallocated device is placed in slot 0, which WriteRead
        /// uses.
        /// </summary>
        void Create(Hid.HidDevice device) {
            if (Device != null) {
                Device.Dispose();
            }
            Device = (Win32DeviceSet)device;
            Device.AddDevice(0, Device.UnallocatedDevices[0]);
            // Removing the handler before adding it keeps at most one subscription from this
            // method, even if the same device object comes through again.
            Device.DeviceChange -= new EventHandler<HidDevice.DeviceChangeEventArgs>(Device_DeviceChange);
            Device.DeviceChange += new EventHandler<HidDevice.DeviceChangeEventArgs>(Device_DeviceChange);
        }

        internal bool Recreate() {
            // Device.Pathname is read while the argument is evaluated, before Create disposes the
            // old device.
            Create(HidDeviceFactory.CreateDevice(Device.Pathname));
            return true;
        }


        /// <summary>
        /// Sends one request and checks the reply against Adapter.Current_Request. Byte 0 is
        /// overwritten with its request id. The reply must carry the expected response id in byte
        /// 1, or the result is DriverError. When the request marks byte 2 as ack/nack, a nonzero
        /// value gives InvalidResponse. With MaxRetryCount at 0 the loop body runs exactly once.
        /// </summary>
        SAAStatus sendAndReceive(byte[] inBuf) {
            int MaxRetryCount = 0;
            int MaxRetryCount2 = 0;
            lock (MyLock) {
                int RetryCount = 0;
                SAAStatus result;
                do {
                    RetryCount++;
                    inBuf[0] = Convert.ToByte(Adapter.Current_Request.SAA_Request);
                    result = sendAndReceiveSimple(inBuf);
                    if (result == SAAStatus.Success) {
                        if (Rx_Buffer[1] != (byte)Adapter.Current_Request.SAA_Response) {
                            result = SAAStatus.DriverError;
                        } else {
                            if (Adapter.Current_Request.SAA_Response_Byte_1_Is_Ack_Nack) {
                                if (Rx_Buffer[2] != 0) {
                                    result = SAAStatus.InvalidResponse;
                                } else {
                                    result = SAAStatus.Success;
                                }
                            } else {
                                result = SAAStatus.Success;
                            }
                        }
                    }
                } while (result != SAAStatus.Success && MaxRetryCount > 0 && RetryCount < MaxRetryCount2 + 1);
                return result;
            }
        }

        /// <summary>
        /// Copies the first 64 bytes of the request into a report and writes it with a blocking
        /// read on slot 0. The 64 reply bytes land in Rx_Buffer[1..64], leaving index 0 unused. A
        /// TimeoutException maps to Timeout. Any other exception is logged and maps to DriverError,
        /// so callers receive a status rather than an exception.
        /// </summary>
        SAAStatus sendAndReceiveSimple(byte[] inBuf) {
            lock (MyLock) {
                byte[] outbuf = new byte[64];
                for (int i = 0; i < outbuf.Length; i++) outbuf[i] = inBuf[i];

                try {
                    byte[] outBuf = Device.WriteRead(0, outbuf, TIMEOUT);
                    for (int i = 0; i < 64; i++) Rx_Buffer[i + 1] = outBuf[i];

                    return SAAStatus.Success;
                } catch (TimeoutException) {
                    return SAAStatus.Timeout;
                } catch (Exception ex) {
                    Log.Error("HID error: {}", MiscUtils.Concat_Exceptions(ex));
                    return SAAStatus.DriverError;
                }
            }
        }

        /// <summary>
        /// Dumps all 65 bytes of Rx_Buffer, including the unused index 0, to the trace listeners.
        /// </summary>
        protected void Trace_RxBuffer() {
            Trace.WriteLine("SMBusAdapter rxbuffer=" + BitUtils.Format_Hex(HexFormat.Spaces, Rx_Buffer));
        }

        void OnAdapterReattached() {
            // The handler is copied to a local first, so an unsubscribe on another thread after
            // the null check cannot cause a null call.
            EventHandler h = AdapterReattached;
            if (h != null) {
                h(this, new EventArgs());
            }
        }
        void OnAdapterDetached() {
            EventHandler h = AdapterDetached;
            if (h != null) {
                h(this, new EventArgs());
            }
        }


        /// <summary>read the bytes of a binary firmware image into memory</summary>
        /// <param name="stream">the stream holding the firmware image; it is closed afterwards</param>
        /// <exception cref="System.Exception">If anything went wrong, with a useful message</exception>
        byte[] Read_Firmware_Image(System.IO.Stream stream) {
            // Loads a raw binary image no larger than the 8192-byte memory. Length is checked
            // before the array is allocated, and bytes are read one at a time until the position
            // reaches the end. Any failure is wrapped with a message, and both the reader and the
            // stream are closed in finally.
            BinaryReader b = null;
            try {
                b = new BinaryReader(stream);
                if (stream.Length > USB_Adapter_Memory_Size) {
                    throw new Exception("firmware hex file too large; expected 8*1024 or less bytes in file");
                }
                byte[] array = new byte[stream.Length];
                int index = 0;
                while (b.BaseStream.Position != stream.Length) {
                    array[index] = b.ReadByte();
                    index++;
                }
                return array;

            } catch (Exception e) {
                throw new Exception("error reading or parsing SAA firmware image ", e);
            } finally {
                if (b != null) b.Close();
                if (stream != null) stream.Close();
            }
        }


        /// <summary>
        /// Size of the adapter's EEPROM. It caps image size, bounds EEPROM addresses, and sets how
        /// much Download_Firmware writes: all of it, every time.
        /// </summary>
        private const int USB_Adapter_Memory_Size = 8 * 1024; // size of USB-GPIO-SAA adapter's on-chip memory
    }
}
