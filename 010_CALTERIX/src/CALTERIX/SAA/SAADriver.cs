/*
 * Drives a USB-to-GPIO SMBus adapter over HID. It packs SMBus, I2C, GPIO, control-line and EEPROM
 * requests into 64-byte reports and unpacks the 64-byte replies. Each framed operation fills a
 * 65-byte buffer from index 1 onward and passes it to sendAndReceive. That method stamps index 0
 * with the request code from Adapter.Current_Request, runs one write/read through
 * sendAndReceiveSimple into the shared Rx_Buffer, and checks the reply code and ack byte, so
 * Adapter.Current_Request must be set before the exchange; the EEPROM and test-program methods set
 * it themselves under Adapter.Lock_SAA. Firmware images are written and verified in 32-byte EEPROM
 * chunks with progress events, and attach/detach notifications rebuild the HID handle and are
 * re-raised as events.
 */
using System;
using System.IO;

using Com.Elbetec;
using Hid;
using Hid.Win32;
using CALTERIX.SAA.Properties;

namespace CALTERIX.SAA
{
    /// <summary>
    /// The CALTERIX.SAA.SAADriver class provides basic access to the USB-to-GPIO SMBus Adapter,
    /// and is used internally by CALTERIX.SAA.SMBusAdapter.
    /// </summary>
    public class SAADriver : MarshalByRefObject, IAdapterDriver, IDisposable, ISMBusAdapterDriver, IAdapterDriverExtras, II2CAdapterDriver
    {
        /// <summary>
        /// Firmware at or above this version passes the minimum check in Firmware_Upgrade_Required;
        /// older or unknown versions require an upgrade.
        /// </summary>
        public static Version Version_Acceptable = new Version(1, 0, 5);
        /// <summary>
        /// Firmware_Upgrade_Recommended returns true only below this version; for example 1.0.7 is
        /// offered an upgrade and 1.0.10 is not.
        /// </summary>
        public static Version Version_Acceptable_And_Dont_Offer_Upgrade = new Version(1, 0, 10);
        /// <summary>
        /// Download_Latest_Firmware writes the embedded resource named for this version.
        /// </summary>
        public static Version Version_Recommended = new Version(1, 0, 11);
        /// <summary>
        /// Is_Feature_Supported reports ParallelMode only for firmware at or above this version.
        /// </summary>
        public static Version Version_With_Parallel_Mode = new Version(1, 0, 14);
        /// <summary>
        /// Is_Valid_Data_Length accepts 33 to 58 data bytes only from this version on; for example
        /// 40 bytes pass on 1.0.13 but fail on 1.0.11.
        /// </summary>
        public static Version Version_Supports_58_Bytes_Data = new Version(1, 0, 13);

        /// <summary>
        /// Download_Firmware(Version) matches exactly these four versions to embedded images, and
        /// any other version makes it throw.
        /// </summary>
        public static Version[] Available_For_Download_Versions = new Version[] {
            Version_Acceptable_And_Dont_Offer_Upgrade,
            Version_Recommended,
            Version_Supports_58_Bytes_Data,
            Version_With_Parallel_Mode
        };

        /// <summary>
        /// Internal enum to specify legal return types from the USB-to-GPIO board
        /// </summary>
        internal enum SAAResponseID : int
        {
            /// <summary>
            /// Each value is a code the board returns in Rx_Buffer[1]. sendAndReceive compares it
            /// with the response that Adapter.Current_Request expects and reports DriverError on a
            /// mismatch.
            /// </summary>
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
            /// <summary>
            /// 0x8B is 139, the literal Send_Group_Command compares against, because that path
            /// bypasses the request-based check in sendAndReceive.
            /// </summary>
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
            /// <summary>
            /// This code and the next are the responses that writeEeprom and readEeprom register
            /// when they build their own requests.
            /// </summary>
            eepromBlockWriteResponse = 0x98,
            eepromBlockReadResponse = 0x99,
            setPullUpsResponse = 0x9A,
            setBusSpeedResponse = 0x9B,
            i2cWriteGenericResponse = 0x9C,
            i2cReadGenericResponse = 0x9D,
            quickCommand = 0x9E,
            write32 = 0x9F,
            read32 = 0xA0,
            write64 = 0xA1,
            read64 = 0xA2,
            getBusSpeed = 0xA3,
            getPecMode = 0xA4,
            getControl = 0xA5,
            getBoardName = 0xA6,
            setBoardName = 0xA7,
            setClockLowTimeOut = 0xA8,
            getClockLowTimeOut = 0xA9,
            readBusState = 0xAA,
            simulateClockLowTimeOut = 0xAB,
            setSMBAlertInt = 0xAC,
            getSMBAlertInt = 0xAD,
            getSMBAlert = 0xAE,
            getSMBARA = 0xAF,
            extendedWriteByte = 0xB0,
            extendedReadByte = 0xB1,
            extendedWriteWord = 0xB2,
            extendedReadWord = 0xB3,
            extendedGroupCommand = 0xB4,
            zoneReadByte = 0xB5,
            zoneReadWord = 0xB6,
            i2cWriteRead = 0xB7,
            burstI2CWrite = 0xB8,
            burstI2CRead = 0xB9,
            burstI2CWriteRead = 0xBA,
            saveToNVM = 0xBB,
            /// <summary>
            /// Expected reply code for the request built in runTestProgram.
            /// </summary>
            runTestProgramResponse = 0xFF
        }

        /// <summary>
        /// Raised from OnFirmwareDownloadProgress at most once per 32-byte chunk, and only for
        /// percentages from 1 to 98.
        /// </summary>
        public event EventHandler<FirmwareDownloadProgressEventArgs> FirmwareDownloadProgress;
        public event EventHandler<FirmwareVerifyProgressEventArgs> FirmwareVerifyProgress;

        /// <summary>
        /// Base for both progress argument types. The percentage is fixed at construction from the
        /// chunk start address and the total length.
        /// </summary>
        [Serializable]
        public abstract class FirmwareProgressEventArgs : EventArgs
        {
            public int Percent_Complete;

            public FirmwareProgressEventArgs(int address, int length)
            {
                // Rounded up, so any progress past zero shows at least 1. Address 32 of 8192 gives
                // 0.39, reported as 1; address 8160 gives 99.6, reported as 100.
                double pct = (address * 100d) / length;
                int c = (int)Math.Ceiling(pct);
                Percent_Complete = c;
            }

            public bool Is_Starting
            {
                get
                {
                    // True only for address 0, because Math.Ceiling turns every positive fraction
                    // into at least 1.
                    return (Percent_Complete == 0);
                }
            }
        }

        [Serializable]
        public class FirmwareVerifyProgressEventArgs : FirmwareProgressEventArgs
        {
            public FirmwareVerifyProgressEventArgs(int address, int length)
                : base(address, length)
            {
            }
        }

        [Serializable]
        public class FirmwareDownloadProgressEventArgs : FirmwareProgressEventArgs
        {
            public FirmwareDownloadProgressEventArgs(int address, int length)
                : base(address, length)
            {
            }
        }

        /// <summary>
        /// Raised from Device_DeviceChange on detach. On attach the device handle is rebuilt first,
        /// and then AdapterReattached is raised.
        /// </summary>
        public event EventHandler AdapterDetached;
        public event EventHandler AdapterReattached;

        /// <summary>
        /// Shared by all instances; only sendAndReceiveSimple writes to it, for HID exceptions
        /// other than timeouts.
        /// </summary>
        private static Logger Log = new Logger();

        /// <summary>
        /// Holds the reply of the most recent exchange made through this SAADriver; read it before
        /// the next exchange. It has 65 bytes: index 0 is left unused and 1..64 take the 64-byte
        /// reply.
        /// </summary>
        internal byte[] Rx_Buffer = new byte[65];

        /// <summary>
        /// The HID device set used for every exchange. Create replaces and disposes it on each
        /// reattach, so a reference read earlier points at the disposed set.
        /// </summary>
        public Win32DeviceSet Device;
        private SMBusAdapter _Adapter;
        /// <summary>
        /// Cached bit pattern of the control lines. 0xFF means no state has been read or written
        /// yet, which makes Set_Control read the lines first.
        /// </summary>
        private byte mLastControl = 0xFF;
        /// <summary>
        /// Passed as the timeout argument of every Device.WriteRead call.
        /// </summary>
        private const int TIMEOUT = 0;
        /// <summary>
        /// EEPROM size in bytes. The firmware download always writes this many bytes, and EEPROM
        /// addresses must lie in 0..8191.
        /// </summary>
        private const int USB_Adapter_Memory_Size = 8 * 1024;
        /// <summary>
        /// Filled by Create from the device path. It stays unset if the path lacks "pid" and "vid"
        /// or if parsing throws.
        /// </summary>
        public string Serial_Number;
        private bool disposed = false;                                  // returns TRUE if Dispose has been called
        private readonly object MyLock = new object();                  // instance variables to lock I2C bus and Receive variable.

        /// <summary>
        /// The given device must be a Win32DeviceSet, or the cast in Create throws.
        /// </summary>
        internal SAADriver(HidDevice device)
        {
            Create(device);
        }

        /// <summary>
        /// Runs Dispose(false), which takes the same path as Dispose(true) and disposes Device as
        /// well.
        /// </summary>
        ~SAADriver()
        {
            Dispose(false);
        }

        public int Num_Control_Lines
        {
            get
            {
                return 5;
            }
        }

        public string Short_Name
        {
            get
            {
                return "USB-TO-GPIO";
            }
        }

        public string Long_Name
        {
            get
            {
                // Appends the HID device path to the fixed short name, so two attached adapters
                // get distinct names.
                return "USB-TO-GPIO " + USB_Pathname;
            }
        }

        public bool Is_Attached
        {
            get
            {
                return Device.Is_Attached;
            }
        }

        public SMBusAdapter Adapter
        {
            get
            {
                return _Adapter;
            }
            set
            {
                _Adapter = value;
            }
        }

        public bool Firmware_Upgrade_Required
        {
            get
            {
                // Requires an upgrade when the version is unknown, older than 1.0.5, or has a
                // major number above 1. For example 0.9.0 and 2.0.0 both require one, while 1.0.5
                // does not. A null Adapter makes this throw NullReferenceException.
                return (Adapter.Version == null
                    || Adapter.Version < Version_Acceptable
                    || Adapter.Version.Major > 1);
            }
        }

        public bool Firmware_Upgrade_Recommended
        {
            get
            {
                // Only a known version below 1.0.10 returns true, because anything under 1.0.10 is
                // also under 1.0.11. An unknown version returns false here and is handled by
                // Firmware_Upgrade_Required instead.
                return (Adapter.Version != null
                    && Adapter.Version < Version_Recommended
                    && Adapter.Version < Version_Acceptable_And_Dont_Offer_Upgrade);
            }
        }

        public string USB_Pathname
        {
            get
            {
                return Device.Pathname;
            }
        }

        /// <summary>
        /// Returns false while the firmware version is unknown, so block reads and writes fail with
        /// InvalidLength until a version has been read. Example: 194 with write_operation true
        /// passes on any known version, while the same 194 for a read fails.
        /// </summary>
        private bool Is_Valid_Data_Length(int len, bool write_operation)
        {
            if (Adapter == null || Adapter.Version == null) return false;
            // Up to 32 bytes are always allowed; up to 58 with the firmware that supports it;
            // write operations may have 192 or 194, sent as two packets.
            if (len < 0)
                return false;
            else if (len <= 32)
                return true;
            else if (len <= 58 && Adapter.Version >= Version_Supports_58_Bytes_Data)
                return true;
            else if ((len == 192 || len == 194) & write_operation)
                return true;
            else
                return false;
        }

        public SAAStatus Get_Version(out Version version)
        {
            // Preset to 0.0 so callers get a defined value even when the exchange fails.
            version = new Version(0, 0);
            byte[] inBuf = new byte[65];
            // The request carries no parameters; only byte 0, stamped from
            // Adapter.Current_Request, identifies it.
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            // Reply bytes 2, 3 and 4 hold the major, minor and build numbers.
            version = new Version(Rx_Buffer[2], Rx_Buffer[3], Rx_Buffer[4]);
            return SAAStatus.Success;
        }

        #region from saaGroundWorkInterfaces.cs
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs its body only once, because the disposed flag stops a second call from unhooking or
        /// disposing Device again. The disposing argument does not change what is released.
        /// </summary>
        public virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Indicate that the instance has been disposed.
                if (Device != null)
                {
                    // Unhooked first, so this instance stops receiving attach and detach
                    // notifications from the set being disposed.
                    Device.DeviceChange -= Device_DeviceChange;
                    Device.Dispose();
                }
                disposed = true;
            }
        }

        // Common I2C packets instructions
        //--------------------------------

        public bool Is_Feature_Supported(SAAFeature feature)
        {
            // Throws for any feature not listed, so each new SAAFeature value needs a case here.
            switch (feature)
            {
                case SAAFeature.SMBAlert:
                case SAAFeature.PullupResistors:
                case SAAFeature.GPIO:
                    return true;
                case SAAFeature.GroupCommand:
                    // Group commands are reported only for firmware 1.0.5 or older.
                    return (Adapter.Version != null && Adapter.Version <= new Version(1, 0, 5));
                case SAAFeature.ParallelMode:
                    return (Adapter.Version != null && Adapter.Version >= Version_With_Parallel_Mode);
                case SAAFeature.ProcessCall:
                case SAAFeature.BlockWriteBlockReadProcessCall:
                    // Process calls are reported for every known version except exactly 1.0.14.
                    // Process_Call and Block_Write_Block_Read_Process_Call check this before
                    // sending anything.
                    return (Adapter.Version != null && Adapter.Version != new Version(1, 0, 14));
                default:
                    throw new Exception("unexpected SAAFeature");
            }
        }

        public SAAStatus Receive_Byte(byte addr, out byte data)
        {
            data = 0;
            byte[] inBuf = new byte[65];

            // Builds the SMBus address byte from the 7-bit address shifted left with the read bit
            // set, so 0x5A becomes 0xB5. Addresses above 0x7F make Convert.ToByte throw
            // OverflowException.
            inBuf[1] = Convert.ToByte(addr * 2 + 1);
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            // Reply data starts at Rx_Buffer[3]; bytes 1 and 2 hold the response code and the ack
            // status checked in sendAndReceive.
            data = Rx_Buffer[3];
            return SAAStatus.Success;
        }

        public SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data)
        {
            data = 0;
            byte[] inBuf = new byte[65];

            // Sends the write address, the command code, then the read address, so the board runs
            // the command write and the repeated-start read in one exchange. Address 0x5A gives
            // 0xB4 then 0xB5.
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = Convert.ToByte(addr * 2 + 1);
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            data = Rx_Buffer[3];
            return answer;
        }

        public SAAStatus Read_Word(byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte)
        {
            hi_byte = 0;
            lo_byte = 0;
            byte[] inBuf = new byte[65];

            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = Convert.ToByte(addr * 2 + 1);
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            // SMBus words arrive low byte first, so Rx_Buffer[3] is the low byte and Rx_Buffer[4]
            // the high byte.
            hi_byte = Rx_Buffer[4];
            lo_byte = Rx_Buffer[3];
            return SAAStatus.Success;
        }

        //------------------------------------
        // I2C/SMBus Read Block Common Packets
        //------------------------------------

        public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data)
        {
            data = new byte[0];
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = Convert.ToByte(addr * 2 + 1);
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            // The first reply data byte is the block count the device returned, and the block
            // bytes follow it.
            int numBytes = Rx_Buffer[3];
            int j = 0;
            data = new byte[numBytes];
            // The bound on Rx_Buffer.Length stops copying after 61 bytes, so a larger count leaves
            // the tail of data as zeros.
            for (j = 0; j < numBytes && (j + 4) < Rx_Buffer.Length; j++)
                data[j] = Rx_Buffer[j + 4];
            // Checked after copying, so on InvalidLength the out array still holds what was
            // received. A 40-byte block on firmware before 1.0.13 returns 40 bytes together with
            // InvalidLength.
            if (!Is_Valid_Data_Length(numBytes, false))
            {
                return SAAStatus.InvalidLength;
            }
            return SAAStatus.Success;
        }

        // Copies the returned data even when the transfer reports an error.
        public SAAStatus Read_Block_Force_Copy_Data(byte addr, byte cmd_code, out byte[] data)
        {
            data = new byte[0];
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = Convert.ToByte(addr * 2 + 1);
            // The status is held until the copy below is done, so data reflects Rx_Buffer even
            // after a failed exchange.
            SAAStatus answer = sendAndReceive(inBuf);

            // When WriteRead fails, Rx_Buffer is not overwritten, so the count and bytes come from
            // the previous reply. On a response-code or ack failure they come from the new reply.
            int numBytes = Rx_Buffer[3];
            int j = 0;
            data = new byte[numBytes];
            for (j = 0; j < numBytes && (j + 4) < Rx_Buffer.Length; j++)
                data[j] = Rx_Buffer[j + 4];

            if (answer != SAAStatus.Success) return answer;
            if (!Is_Valid_Data_Length(numBytes, false))
            {
                return SAAStatus.InvalidLength;
            }
            return SAAStatus.Success;
        }

        public SAAStatus Send_Byte(byte addr, byte cmd_code)
        {
            byte[] inBuf = new byte[65];
            // Send-byte puts the command code right after the write address, and no data follows.
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            return sendAndReceive(inBuf);
        }

        public SAAStatus Write_Byte(byte addr, byte cmd_code, byte data_byte)
        {
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            inBuf[3] = data_byte;
            return sendAndReceive(inBuf);
        }

        public SAAStatus Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte)
        {
            byte[] inBuf = new byte[65];

            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            // Little-endian order on the wire: the low byte goes in index 3 and the high byte in
            // index 4.
            inBuf[3] = lo_byte;
            inBuf[4] = hi_byte;
            return sendAndReceive(inBuf);
        }

        public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data)
        {
            // Rejects lengths that fit neither a single packet nor the two-part form. Lengths 59
            // to 191 and 193 are refused, so the single-packet branch only sees 0 to 58.
            if (!Is_Valid_Data_Length(len, true))
            {
                return SAAStatus.InvalidLength;
            }
            if (len < 96)
            {
                // Single Write Packet
                byte[] inBuf = new byte[65];
                inBuf[1] = Convert.ToByte(addr * 2);
                inBuf[2] = cmd_code;
                // With at most 58 data bytes the payload ends at index 61, inside the 65-byte
                // buffer.
                inBuf[3] = Convert.ToByte(len);
                int j = 0;
                for (j = 0; j < len; j++)
                    inBuf[j + 4] = data[j];
                return sendAndReceive(inBuf);
            }
            else
            {
                // Block write sent in two parts.
                byte[] inBuf = new byte[65];
                // Part 1
                inBuf[1] = Convert.ToByte(addr * 2);
                inBuf[2] = cmd_code;
                // Byte 3 carries a part number rather than a length; the second packet uses 2.
                inBuf[3] = 1;

                int j = 0;
                // Part 1 carries data[0..47] in indexes 4..51, and part 2 then carries
                // data[48..97] in indexes 4..53. data must hold at least 98 bytes or indexing
                // throws.
                for (j = 0; j <= 47; j++) // 0..47
                    inBuf[j + 4] = data[j];
                SAAStatus answer = sendAndReceive(inBuf);
                // Part 2 is sent only after part 1 succeeds. The same buffer is rewritten, and
                // part 2 overwrites every payload index part 1 used.
                if (answer != SAAStatus.Success) return answer;

                // Part 2
                inBuf[1] = Convert.ToByte(addr * 2);
                inBuf[2] = cmd_code;
                inBuf[3] = 2; // 0x02

                j = 0;
                for (j = 0; j <= 49; j++) // 0..49
                    inBuf[j + 4] = data[j + 48];
                return sendAndReceive(inBuf);
            }
        }

        public SAAStatus Process_Call(byte addr, byte cmd_code, byte writeHi, byte writeLo,
            out byte readHi, out byte readLo)
        {
            readLo = 0;
            readHi = 0;
            // Checked before any traffic, so unsupported firmware gets
            // SAAFirmwareDoesNotSupportProcessCall without an exchange.
            if (!Is_Feature_Supported(SAAFeature.ProcessCall)) return SAAStatus.SAAFirmwareDoesNotSupportProcessCall;
            byte[] inBuf = new byte[65];
            inBuf[1] = Convert.ToByte(addr * 2);
            inBuf[2] = cmd_code;
            // The word to write goes low byte first, followed by the read address that turns the
            // bus around.
            inBuf[3] = writeLo;
            inBuf[4] = writeHi;
            inBuf[5] = Convert.ToByte(addr * 2 + 1);
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            // The returned word also comes low byte first.
            readLo = Rx_Buffer[3];
            readHi = Rx_Buffer[4];
            return SAAStatus.Success;
        }

        public SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code,
            int byteCount, byte[] Write_Block, out byte[] Read_Block)
        {
            Read_Block = new byte[0];
            if (!Is_Feature_Supported(SAAFeature.BlockWriteBlockReadProcessCall)) return SAAStatus.SAAFirmwareDoesNotSupportProcessCall;
            // Caps the written block at 32 bytes; with 32 bytes the payload ends at index 36.
            if (byteCount > 32) return SAAStatus.InvalidLength;
            byte[] inbuf = new byte[65];
            inbuf[1] = Convert.ToByte(addr * 2);
            inbuf[2] = cmd_code;
            inbuf[3] = Convert.ToByte(byteCount);
            // Unlike Read_Block, the read address precedes the written data: it sits at index 4,
            // and the data starts at index 5.
            inbuf[4] = Convert.ToByte(addr * 2 + 1);
            int j = 0;
            for (j = 0; j < byteCount; j++)
                inbuf[j + 5] = Write_Block[j];
            SAAStatus answer = sendAndReceive(inbuf);
            if (answer != SAAStatus.Success) return answer;
            // The count comes from the reply, not from byteCount, so the read block may differ in
            // size from the written one.
            int numReadBytes = Rx_Buffer[3];
            Read_Block = new byte[numReadBytes];
            for (j = 0; j < numReadBytes; j++)
                Read_Block[j] = Rx_Buffer[j + 4];
            return SAAStatus.Success;
        }

        // ---------------------------
        // USB to GPIO Host Commands
        // ---------------------------

        // Set Bus Speed (0 = 100KHz, 1 = 400KHz)
        public SAAStatus Set_Bus_Speed(SMBusAdapter.BusSpeed speed)
        {
            // Any speed other than 100 kHz is sent as the 400 kHz code 0x01.
            byte[] inBuf = new byte[65]; // all 0
            // Transmit Buffer: 0x9B - Set Bus Speed
            // 0x00 - 100 KHz
            // 0x01 - 400 KHZ

            if (speed == SMBusAdapter.BusSpeed.Speed100KHz)
                inBuf[1] = 0x00;
            else
                inBuf[1] = 0x01;
            return sendAndReceive(inBuf);
        }

        // Set SMBus PEC AWARE msg type: <LEN>-<ADD><W>-<CMD><ADD><R>-<byte0><byte1>	...	<byte254><PEC>
        public SAAStatus Set_PEC_Enabled(bool enabled)
        {
            byte[] inBuf = new byte[65]; // all 0
            // Byte 1 is the only parameter: 1 turns packet error checking on and 0 turns it off.
            if (enabled) inBuf[1] = 0x01; else inBuf[1] = 0x00;
            return sendAndReceive(inBuf);
        }

        /// <summary>
        /// Each call polls the board, caches the whole state byte in mLastControl for Set_Control,
        /// and then tests one bit.
        /// </summary>
        private SAAStatus Get_Signal(int signal_index, out LogicLevel logic_level)
        {
            logic_level = LogicLevel.Low;
            byte[] inBuf = new byte[65]; // all 0
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            mLastControl = Rx_Buffer[2];
            byte mask = Convert.ToByte(Math.Pow(2, signal_index));
            if ((Rx_Buffer[2] & mask) != 0)
                logic_level = LogicLevel.High;
            else
                logic_level = LogicLevel.Low;
            return SAAStatus.Success;
        }

        public SAAStatus Get_SMBusAlert(out LogicLevel logic_level)
        {
            return Get_Signal(5, out logic_level);
        }

        public SAAStatus Get_Control(int control_line_number, out LogicLevel logic_level)
        {
            return Get_Signal((control_line_number - 1), out logic_level);
        }

        public SAAStatus Set_Control(int control_line_number, LogicLevel logic_level)
        {
            LogicLevel m;
            // Reads the lines first when no state is cached, so unchanged lines keep their current
            // levels in the packet sent below.
            if (mLastControl == 0xFF)
            {
                Get_Control(1, out m);  // read the data first
            }
            byte[] inBuf = new byte[65]; // all 0
            byte mask = Convert.ToByte(Math.Pow(2, (control_line_number - 1)));
            if (logic_level == LogicLevel.High || mLastControl == 0xFF)
                inBuf[1] = (byte)(mLastControl | mask);
            else
                inBuf[1] = (byte)(mLastControl & ~mask);
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            // The cache follows the board only after a successful write, so a failed write keeps
            // the previous pattern.
            mLastControl = inBuf[1];
            return SAAStatus.Success;
        }

        public SAAStatus Send_Group_Command(byte[] group)
        {
            // The array is sent as the whole report, byte 0 included, through
            // sendAndReceiveSimple. The caller therefore supplies the request code itself, and
            // Adapter.Current_Request is not consulted.
            if (group.Length > 64) return SAAStatus.DriverError;
            SAAStatus answer = sendAndReceiveSimple(group);
            if (answer != SAAStatus.Success) return answer;
            // 139 is groupCommandResponse (0x8B), and a zero in byte 2 is the board's ack.
            if (Rx_Buffer[1] == 139)
            {
                if (Rx_Buffer[2] == 0)
                    return SAAStatus.Success;
                else
                    return SAAStatus.InvalidResponse;
            }
            else
            {
                return SAAStatus.DriverError;
            }
        }

        // Set Parallel Mode
        // can only use when USB to I2C master is disabled and using channels
        // usb to GPIO acts as a bridge from the SMB CMD Tester Board to the 
        // Selected test boards
        public SAAStatus Set_Parallel_Mode(bool enabled)
        {
            byte[] inBuf = new byte[65]; // all 0
            // Byte 1 is the only parameter: 1 enables parallel mode and 0 disables it.
            if (enabled) inBuf[1] = 0x01; else inBuf[1] = 0x00;
            return sendAndReceive(inBuf);
        }

        // Set Pull-Up Resistors
        public SAAStatus Set_Pull_Ups(SMBusAdapter.PullupValues pullups)
        {
            byte[] inBuf = new byte[65]; // all 0
            // Each pull-up setting takes one byte, in data, clock, alert order.
            inBuf[1] = Convert.ToByte(pullups.Data);
            inBuf[2] = Convert.ToByte(pullups.Clock);
            inBuf[3] = Convert.ToByte(pullups.Alert);
            return sendAndReceive(inBuf);
        }

        // GPIO READ - WRITE
        public SAAStatus GPIO_Read_Write(byte readMask, byte writeData, ref byte readData)
        {
            byte[] inBuf = new byte[65]; // all 0

            // Transmit Buffer:
            // Byte 0 (0x00)
            // Byte 1 (0x96) - Write/Read SAA GPIO expander.
            // Byte 2 (ReadMask) - 1's = Read / 0's = Don't Care
            // Byte 3 (WriteData) - 1's = Write High / 0's Write Low

            inBuf[1] = readMask;
            inBuf[2] = writeData;
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;
            // The read-back bits come from reply byte 3. Because readData is passed by ref, it
            // keeps the caller's value when the exchange fails.
            readData = Rx_Buffer[3];
            return SAAStatus.Success;
        } // GPIO READ - WRITE

        //----------------------------------------
        // These routines used in firmware updates
        //----------------------------------------
        // return block read, but readback 96 bytes instead.
        // used only in firmware updates
        public SAAStatus readBlock96(byte addr, byte cmd_code, out byte[] data)
        {
            data = new byte[0];
            // Sized 99, but sendAndReceiveSimple transmits only the first 64 bytes.
            byte[] inbuf = new byte[99]; // all 0

            // Part 1
            inbuf[1] = Convert.ToByte(addr * 2);
            // Byte 2 is fixed at 2, and byte 4 names the half to fetch: 1 for bytes 0..47 and 2
            // for bytes 48..95.
            inbuf[2] = 2;
            inbuf[3] = Convert.ToByte(addr * 2 + 1);
            inbuf[4] = 1;
            SAAStatus answer = sendAndReceive(inbuf);
            if (answer != SAAStatus.Success) return answer;
            // The reply echoes the half number in byte 3; any other value means the wrong half
            // came back.
            if (Rx_Buffer[3] != 1) return SAAStatus.DriverError; // Error Ensuring we are reading the correct block
            data = new byte[96];
            int j = 0;
            for (j = 0; j <= 47; j++)
                data[j] = Rx_Buffer[j + 4];

            // Part 2
            inbuf[1] = Convert.ToByte(addr * 2);
            inbuf[2] = 2;
            inbuf[3] = Convert.ToByte(addr * 2 + 1);
            inbuf[4] = 2;
            answer = sendAndReceive(inbuf);
            if (answer != SAAStatus.Success) return answer;
            // The second half must be echoed as 2 before it is copied into data[48..95].
            if (Rx_Buffer[3] != 2) return SAAStatus.DriverError; // Error Ensuring we are reading the correct block
            j = 0;
            for (j = 0; j <= 47; j++)
                data[j + 48] = Rx_Buffer[j + 4];

            // no more data to transfer - transaction complete.	
            return SAAStatus.Success;
        }


        /// <summary>
        /// Read the USB-to-GPIO firmware image from a hex file.
        /// </summary>
        /// <param name="filename">Name of the file containing the firmware image</param>
        /// <returns>Firmware image</returns>
        public byte[] Read_Firmware_Image(string filename)
        {
            try
            {
                // The stream is closed in the finally block of the stream overload, including when
                // reading fails. Errors arrive wrapped twice, with this message outermost.
                return Read_Firmware_Image(new FileStream(filename, FileMode.Open));
            }
            catch (Exception ex)
            {
                throw new Exception("error reading or parsing SAA firmware file " + filename, ex);
            }
        }

        public void Download_Firmware(string filename, bool read_back_validate)
        {
            // The image is read fully before any EEPROM write, so an unreadable or oversized file
            // leaves the board untouched.
            byte[] image = Read_Firmware_Image(filename);
            Download_Firmware(image);
            if (read_back_validate) Verify_Firmware_On_SAA(image);
        }

        public void Download_Latest_Firmware(bool read_back_validate)
        {
            // Writes the embedded resource named for 1.0.11, the same version as
            // Version_Recommended.
            byte[] image = Resources.usb_saa_v1_0_11_bin;
            Download_Firmware(image);
            if (read_back_validate) Verify_Firmware_On_SAA(image);
        }

        public void Download_Firmware(Version version, bool read_back_validate)
        {
            byte[] image = null;
            if (version == new Version(1, 0, 10))
                image = Resources.usb_saa_v1_0_10_bin;
            else if (version == new Version(1, 0, 11))
                image = Resources.usb_saa_v1_0_11_bin;
            else if (version == new Version(1, 0, 13))
                image = Resources.usb_saa_v1_0_13_bin;
            else if (version == new Version(1, 0, 14))
                image = Resources.usb_saa_v1_0_14_bin;
            if (image != null)
            {
                Download_Firmware(image);
                if (read_back_validate) Verify_Firmware_On_SAA(image);
            }
            else
            {
                // A version without an embedded image is refused before the EEPROM is touched.
                throw new Exception("Firmware " + version.ToString() + " is not embedded in CALTERIX.SAA");
            }
        }

        /// <summary>
        /// Download firmware to a USB-to-GPIO board
        /// </summary>
        /// <param name="firmware_data"></param>
        public void Download_Firmware(byte[] firmware_data)
        {
            // Writes the whole 8 KB EEPROM, not just the image: 8192 / 32 = 256 chunks. Bytes past
            // the image end are sent as 0xFF, and image bytes past 8192 are never written.
            int address = 0;
            int bytesToWrite = 0;
            byte[] data = new byte[32];
            int remaining = USB_Adapter_Memory_Size;
            while (remaining > 0)
            {
                int i = 0;
                if (remaining >= 32) bytesToWrite = 32; else bytesToWrite = remaining;

                for (i = 0; i < bytesToWrite; i++)
                {
                    // Padding example: an 8000-byte image has its last 192 bytes, from address
                    // 8000, written as 0xFF.
                    if ((i + address) < firmware_data.Length) data[i] = firmware_data[i + address]; else data[i] = 0xFF;
                }

                // Reported before the chunk is written, so the value counts the bytes already
                // sent.
                OnFirmwareDownloadProgress(address, USB_Adapter_Memory_Size);
                SAAStatus answer = writeEeprom(address, bytesToWrite, data);
                // The first failed chunk aborts the download with an exception, and earlier chunks
                // stay written.
                if (answer != SAAStatus.Success) throw new Exception("error writing SAA EEPROM at address " + address + ", offset " + bytesToWrite + ": " + answer);
                address += bytesToWrite;
                remaining -= bytesToWrite;
                // Pauses 25 ms after each chunk, which adds about 6.4 seconds over the 256 chunks.
                System.Threading.Thread.Sleep(25);
            }
        }


        public void Verify_Firmware_On_SAA(string filename)
        {
            Verify_Firmware_On_SAA(Read_Firmware_Image(filename));
        }


        /// <summary>
        /// Verify the contents of the USB-To-GPIO EEPROM
        /// </summary>
        /// <param name="firmware_data">Firmware image</param>
        public void Verify_Firmware_On_SAA(byte[] firmware_data)
        {
            int address = 0;
            int bytesToRead = 0;
            byte[] eepromBytes = new byte[32]; // bytes read back from the EEPROM
            // Only the image's own length is compared, so the 0xFF padding written by
            // Download_Firmware is not checked.
            int length = firmware_data.Length;

            while (length > 0)
            {
                int i = 0;
                // The last chunk may be short: an 8000-byte image gives exactly 250 full chunks,
                // while 8010 gives 250 full chunks and one of 10.
                if (length < 32) bytesToRead = length; else bytesToRead = 32;

                OnFirmwareVerifyProgress(address, firmware_data.Length);
                // eepromBytes is reused, and readEeprom fills only its first bytesToRead entries.
                SAAStatus answer = readEeprom(address, bytesToRead, ref eepromBytes);
                if (answer != SAAStatus.Success)
                {
                    throw new Exception("error reading SAA EEPROM at address " + address + ", offset " + bytesToRead + ": " + answer);
                }

                for (i = 0; i < bytesToRead; i++)
                {
                    // Stops at the first mismatch, and the exception names the chunk address and
                    // the offset within it.
                    if (firmware_data[i + address] != eepromBytes[i])
                    {
                        throw new Exception("SAA EEPROM validate failed: at address " + address + ", offset " + i +
                            " the EEPROM contained 0x" + eepromBytes[i].ToString("X2") + " but we expected to find " + firmware_data[i + address].ToString("X2"));
                    }
                }

                address += bytesToRead;
                length -= bytesToRead;
            }
        }

        public SAAStatus writeEeprom(int address, int numBytes, byte[] data)
        {
            // Holds the adapter lock for the whole request, so no other exchange replaces
            // Current_Request before sendAndReceive reads it. The finally block releases the lock
            // on every path.
            Adapter.Lock_SAA();
            try
            {
                Adapter.Current_Request = new SMBusAdapter.SAARequest(SMBusAdapter.SAARequestID.EpromBlockWrite, SAAResponseID.eepromBlockWriteResponse, true);
                // Records the written payload on the request before validation, so rejected
                // requests are recorded too.
                Adapter.Current_Request.Set_Written("Address " + address.ToString() + "d, " + BitUtils.Format_Hex(numBytes, data));

                // Rejections go through Adapter.Release just as the exchange result does, so every
                // return passes through the same adapter bookkeeping.
                if (address < 0 || address >= USB_Adapter_Memory_Size) return Adapter.Release(SAAStatus.InvalidAddress);
                if (numBytes < 1 || numBytes > 32) return Adapter.Release(SAAStatus.InvalidLength);
                // Stops a chunk from running past the end: address 8180 with 32 bytes is refused
                // because only 12 bytes remain.
                if (numBytes > (USB_Adapter_Memory_Size - address)) return Adapter.Release(SAAStatus.InvalidLength);

                byte[] inBuf = new byte[65];
                // The address is big-endian in bytes 1 and 2, so 0x1FE0 becomes 0x1F, 0xE0. The
                // count goes in byte 3 and the data starts at byte 4.
                inBuf[1] = Convert.ToByte((address >> 8) & 0xFF);
                inBuf[2] = Convert.ToByte(address & 0xFF);
                inBuf[3] = Convert.ToByte(numBytes);
                int i = 0;
                for (i = 0; i < numBytes; i++)
                    inBuf[i + 4] = data[i];

                return Adapter.Release(sendAndReceive(inBuf));
            }
            finally
            {
                Adapter.Unlock_SAA();
            }
        }

        public SAAStatus readEeprom(int address, int numBytes, ref byte[] data)
        {
            Adapter.Lock_SAA();
            try
            {
                Adapter.Current_Request = new SMBusAdapter.SAARequest(SMBusAdapter.SAARequestID.EepromBlockRead, SAAResponseID.eepromBlockReadResponse, true);
                Adapter.Current_Request.Set_Written("Address " + address.ToString() + "d");

                if (address < 0 || address >= USB_Adapter_Memory_Size) return Adapter.Release(SAAStatus.InvalidAddress);
                if (numBytes < 1 || numBytes > 32) return Adapter.Release(SAAStatus.InvalidLength);
                if (numBytes > (USB_Adapter_Memory_Size - address)) return Adapter.Release(SAAStatus.InvalidLength);

                byte[] inBuf = new byte[65];
                inBuf[1] = Convert.ToByte((address >> 8) & 0xFF);
                inBuf[2] = Convert.ToByte(address & 0xFF);
                inBuf[3] = Convert.ToByte(numBytes);

                // Same framing as writeEeprom, but no data bytes follow the count.
                SAAStatus answer = sendAndReceive(inBuf);
                if (answer != SAAStatus.Success) return Adapter.Release(answer);

                int i = 0;
                // EEPROM data starts at reply byte 3, and data must have room for numBytes
                // entries.
                for (i = 0; i < numBytes; i++)
                    data[i] = Rx_Buffer[i + 3];

                // The received bytes are recorded on the request only after a successful read.
                Adapter.Current_Request.Set_Received(data);

                return Adapter.Release(SAAStatus.Success);
            }
            finally
            {
                Adapter.Unlock_SAA();
            }
        }

        public SAAStatus runTestProgram()
        {
            Adapter.Lock_SAA();
            try
            {
                // The request carries no parameters, and the result is only the ack status.
                Adapter.Current_Request = new SMBusAdapter.SAARequest(SMBusAdapter.SAARequestID.RunTestProgram, SAAResponseID.runTestProgramResponse, true);
                byte[] inBuf = new byte[65];

                SAAStatus answer = sendAndReceive(inBuf);
                return Adapter.Release(answer);
            }
            finally
            {
                Adapter.Unlock_SAA();
            }
        }

        // USB-TO-GPIO v1.08
        public SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data)
        {
            data = new byte[0];
            // limit dataLen from 1 to 64-2
            if (dataLen < 1 || dataLen > 62) return SAAStatus.InvalidLength;

            byte[] inbuf = new byte[65];
            inbuf[1] = Convert.ToByte(addr * 2);
            inbuf[2] = command;
            inbuf[3] = Convert.ToByte(addr * 2 + 1);
            // Unlike the SMBus block read, the caller states the read length in byte 4 instead of
            // taking a count from the device.
            inbuf[4] = Convert.ToByte(dataLen);
            SAAStatus answer = sendAndReceive(inbuf);
            if (answer != SAAStatus.Success) return answer;

            int j = 0;
            data = new byte[dataLen];
            // Data starts at reply byte 3 with no count byte before it, which is why at most 62
            // bytes fit in the 64-byte reply.
            for (j = 0; j < dataLen; j++)
                data[j] = Rx_Buffer[j + 3];
            return SAAStatus.Success;
        }

        // USB-TO-GPIO v1.08
        public SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data)
        {
            // limit dataLen from 1 to 64-4
            if (dataLen < 1 || dataLen > 60) return SAAStatus.InvalidLength;

            byte[] inbuf = new byte[65];
            inbuf[1] = Convert.ToByte(addr * 2);
            inbuf[2] = command;
            inbuf[3] = Convert.ToByte(dataLen); // number of bytes to write - from data in packet.
            int j = 0;
            // A null or short data array leaves the remaining payload bytes at zero, while byte 3
            // still announces dataLen.
            if (data != null)
            {
                for (j = 0; j < dataLen && j < data.Length; j++) // 0..(dataLen-1)
                    inbuf[j + 4] = data[j];
            }
            return sendAndReceive(inbuf);
        }


        // allows you to send a message that contains a command code and more than one length
        public SAAStatus I2C_Read_Generic(int numBytesToWrite, byte[] dataWrite, byte lastWriteByte, int numBytesToRead,
            ref byte[] dataRead)
        {
            if (numBytesToWrite < 2 || numBytesToWrite > 60) return SAAStatus.InvalidLength;
            if (numBytesToRead < 1 || numBytesToRead > 62) return SAAStatus.InvalidLength;

            byte[] inBuf = new byte[65];
            // Byte 1 holds the write count and the write bytes start at index 2. Index 62 holds
            // lastWriteByte and index 63 the read count, so 60 write bytes end at index 61, just
            // before them.
            inBuf[1] = Convert.ToByte(numBytesToWrite);
            int j = 0;
            for (j = 0; j <= (numBytesToWrite - 1); j++)
                inBuf[j + 2] = dataWrite[j];
            inBuf[62] = lastWriteByte;

            inBuf[63] = Convert.ToByte(numBytesToRead);
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;

            // dataRead is not allocated here and must already hold at least numBytesToRead bytes.
            for (j = 0; j < numBytesToRead; j++)
                dataRead[j] = Rx_Buffer[j + 3];
            return SAAStatus.Success;
        }

        // allows you to send a message that contains a command code and more than one length
        public SAAStatus I2C_Write_Generic(int dataLen, params byte[] data)
        {
            // Takes two or more bytes, up to 62, which fill indexes 2..63 of the report.
            if (dataLen < 2 || dataLen > 62)
            {
                return SAAStatus.InvalidLength;
            }
            else
            {
                byte[] inbuf = new byte[65];
                inbuf[1] = Convert.ToByte(dataLen);
                for (int i = 0; i < dataLen; i++)
                    inbuf[i + 2] = data[i];
                return sendAndReceive(inbuf);
            }
        }


        public SAAStatus I2C_Read_Generic_No_Restart(byte address, int numBytesToRead, ref byte[] data)
        {
            if (address < 0 || address > 0xFF) return SAAStatus.InvalidAddress;
            if (numBytesToRead < 1 || numBytesToRead > 62) return SAAStatus.InvalidLength;

            byte[] inBuf = new byte[65];
            // The address byte is sent exactly as given, with no shift or read bit added. Byte 1
            // stays zero, so no write bytes precede the read.
            inBuf[62] = address;
            inBuf[63] = Convert.ToByte(numBytesToRead);
            SAAStatus answer = sendAndReceive(inBuf);
            if (answer != SAAStatus.Success) return answer;

            int j = 0;
            // data must be preallocated with room for numBytesToRead bytes; reply data starts at
            // byte 3.
            for (j = 0; j < numBytesToRead; j++)
                data[j] = Rx_Buffer[j + 3];
            return SAAStatus.Success;
        }

        private void Device_DeviceChange(object sender, HidDevice.DeviceChangeEventArgs e)
        {
            // Changes other than attach and detach are ignored.
            switch (e.Change)
            {
                case HidDevice.ChangeID.Attached:
                    // The HID handle is rebuilt from the old path before listeners hear of the
                    // reattach, so they can use the driver at once.
                    Recreate();
                    OnAdapterReattached();
                    break;
                case HidDevice.ChangeID.Detached:
                    OnAdapterDetached();
                    break;
            }
        }

        private void Create(HidDevice device)
        {
            // On recreate, the previous set is unhooked and disposed before the new one takes its
            // place.
            if (Device != null)
            {
                Device.DeviceChange -= Device_DeviceChange;
                Device.Dispose();
            }
            // The cast throws InvalidCastException unless device is a Win32DeviceSet.
            this.Device = (Win32DeviceSet)device;
            // Binds the first unallocated device in the set to slot 0, the slot every WriteRead
            // call uses.
            this.Device.AddDevice(0, Device.UnallocatedDevices[0]);
            Device.DeviceChange += Device_DeviceChange;
            if (device != null && !string.IsNullOrEmpty(device.Pathname))
            {
                string buf = device.Pathname;
                // Any parsing failure, such as a missing second '#', is swallowed, and
                // Serial_Number keeps its previous value.
                try
                {
                    // take the serial number from the device path
                    if (buf.Contains("pid") && buf.Contains("vid"))
                    {
                        // Takes the text between the first '#' after "pid" and the next '#'; a
                        // path ending "vid_0001&pid_0002#S01#x" gives S01.
                        int pid_index = buf.IndexOf("pid");
                        int serial_index = buf.IndexOf("#", pid_index) + 1;
                        int serial_index2 = buf.IndexOf("#", serial_index) - 1;
                        this.Serial_Number = buf.Substring(serial_index, serial_index2 - serial_index + 1);
                        Serial_Number = Serial_Number.Trim();
                    }
                }
                catch
                {
                }
            }
        }

        internal bool Recreate()
        {
            // Builds a fresh device from the current path and runs the full Create sequence. The
            // result is always true.
            Create(HidDeviceFactory.CreateDevice(Device.Pathname));
            return true;
        }

        private SAAStatus sendAndReceive(byte[] inBuf)
        {
            int try_count = 0;      // attempt counter
            int retry_count = 0;    // retry limit
            int retries = 0;        // total attempts = retries+1; 0 is no retries; 5 is typical retry count

            // Holds MyLock across the whole attempt loop. The nested lock in sendAndReceiveSimple
            // is taken by the same thread, so it does not block.
            lock (MyLock)
            {
                SAAStatus status;
                SAAStatus List_Response;

                try
                {
                    while (true)
                    {
                        try_count += 1;

                        // Byte 0 of every framed request is overwritten here from
                        // Adapter.Current_Request, so whatever the caller put there is ignored.
                        inBuf[0] = (byte)Adapter.Current_Request.SAA_Request;
                        status = sendAndReceiveSimple(inBuf);
                        List_Response = status;
                        if (status == SAAStatus.Success)
                        {
                            // A reply with another response code becomes DriverError. When the
                            // request expects an ack byte, a nonzero byte 2 becomes
                            // InvalidResponse.
                            if (Rx_Buffer[1] != (byte)Adapter.Current_Request.SAA_Response)
                                List_Response = SAAStatus.DriverError;
                            else if (Adapter.Current_Request.SAA_Response_Byte_1_Is_Ack_Nack && Rx_Buffer[2] != 0)
                                List_Response = SAAStatus.InvalidResponse;
                            else
                                List_Response = SAAStatus.Success;
                        }

                        // Returns unless the result failed, retries is positive and attempts
                        // remain. With retries at 0, each call makes exactly one attempt.
                        if (!(List_Response != SAAStatus.Success && retries > 0 && try_count < (retry_count + 1)))
                            return List_Response;
                    }
                }
                finally
                {
                }
            }
        }

        private SAAStatus sendAndReceiveSimple(byte[] inBuf)
        {
            lock (MyLock)
            {
                try
                {
                    // Only the first 64 bytes of inBuf form the report, so inBuf must have at
                    // least 64 entries.
                    byte[] buf = new byte[64];
                    int i = 0;
                    for (i = 0; i < buf.Length; i++)
                        buf[i] = inBuf[i];

                    try
                    {
                        byte[] outBuf = Device.WriteRead(0, buf, TIMEOUT);
                        // Reply bytes are shifted up by one into Rx_Buffer, leaving index 0
                        // unused. A failure in WriteRead leaves Rx_Buffer as it was.
                        for (i = 0; i < 64; i++)
                            Rx_Buffer[i + 1] = outBuf[i];
                        return SAAStatus.Success;
                    }
                    catch (TimeoutException)
                    {
                        // Timeouts map to Timeout without logging; any other exception is logged
                        // and mapped to DriverError.
                        return SAAStatus.Timeout;
                    }
                    catch (Exception ex)
                    {
                        Log.Error("HID error: {}", MiscUtils.Concat_Exceptions(ex));
                        return SAAStatus.DriverError;
                    }
                }
                finally
                {
                }
            }
        }

        protected void Trace_RxBuffer()
        {
            // Dumps all 65 bytes of Rx_Buffer, including the unused index 0, as dash-separated
            // uppercase hex.
            System.Diagnostics.Trace.WriteLine("SMBusAdapter rxbuffer=" + BitUtils.Format_Hex(HexFormat.DashUpper, Rx_Buffer));
        }

        protected virtual void OnFirmwareDownloadProgress(int address, int length)
        {
            // Copied to a local so the null check and the call see the same delegate.
            EventHandler<FirmwareDownloadProgressEventArgs> handler = FirmwareDownloadProgress;
            if (handler != null)
            {
                FirmwareDownloadProgressEventArgs e = new FirmwareDownloadProgressEventArgs(address, length);

                // Recomputes the same rounded-up percentage as the event arguments and fires only
                // for 1 to 98. Address 0 gives 0 and address 8128 of 8192 gives 100, so neither is
                // raised.
                double pct = (address * 100d) / length;
                int c = (int)Math.Ceiling(pct);
                if (c > 0 && c < 99) SMBusAdapter.Fire_Event<FirmwareDownloadProgressEventArgs>(this, handler, e);
            }
        }

        protected virtual void OnFirmwareVerifyProgress(int address, int length)
        {
            EventHandler<FirmwareVerifyProgressEventArgs> handler = FirmwareVerifyProgress;
            if (handler != null)
            {
                FirmwareVerifyProgressEventArgs e = new FirmwareVerifyProgressEventArgs(address, length);

                double pct = (address * 100d) / length;
                // Same 1-to-98 filter as the download progress, computed against the image length.
                int c = (int)Math.Ceiling(pct);
                if (c > 0 && c < 99) SMBusAdapter.Fire_Event<FirmwareVerifyProgressEventArgs>(this, handler, e);
            }
        }

        private byte[] Read_Firmware_Image(Stream stream)
        {
            BinaryReader _Reader = null;
            try
            {
                _Reader = new BinaryReader(stream);

                // Images larger than the 8192-byte EEPROM are refused. The file's bytes are taken
                // as they are, with no format parsing.
                if (stream.Length > USB_Adapter_Memory_Size)
                {
                    throw new Exception("firmware hex file too large; expected 8*1024 or less bytes in file");
                }

                byte[] data = new byte[stream.Length];
                int _i = 0;
                // Reads one byte at a time until the position reaches the stream length.
                while (_Reader.BaseStream.Position != stream.Length)
                {
                    data[_i] = _Reader.ReadByte();
                    _i += 1;
                }
                return data;
            }
            catch (Exception ex)
            {
                // Every failure, including the size check above, is rewrapped with this message.
                throw new Exception("error reading or parsing SAA firmware image ", ex);
            }
            finally
            {
                // Closes both the reader and the stream whether or not reading succeeded.
                if (_Reader != null) _Reader.Close();
                if (stream != null) stream.Close();
            }
        }

        private void OnAdapterReattached()
        {
            EventHandler handler = AdapterReattached;
            // Raised with the driver as sender and empty arguments, on the thread that delivered
            // the device change.
            if (handler != null) handler(this, new EventArgs());
        }

        private void OnAdapterDetached()
        {
            EventHandler handler = AdapterDetached;
            if (handler != null) handler(this, new EventArgs());
        }
        #endregion
    }
}
