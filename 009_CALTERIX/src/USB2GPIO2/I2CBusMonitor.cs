using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace CALTERIX.USB2GPIO2
{
    internal class I2CBusMonitor
    {
        public static Thread thr;

        #region Imports

        [DllImport("USB2GPIOv2.dll", EntryPoint = "I2CBusMon_GetFIFOInfo")]
        public static extern int I2CBusMon_GetFIFOInfo(
            int handle,
            ref int nBytesAvailable,
            ref int nBytesactuallyReceived,
            ref int nDataBufSize
        );

        [DllImport("USB2GPIOv2.dll", EntryPoint = "I2CBusMon_ReadI2CMonitordata")]
        public static extern int I2CBusMon_ReadI2CMonitordata(
            int handle,
            int nBytesToRead,
            ref int nBytesRead,
            IntPtr pReadData
        );

        #endregion

        /// <summary>
        /// Polls the monitor FIFO for the life of the thread and appends each captured chunk to
        /// I2CMonData.txt in the working directory; the loop only ends when the thread is aborted.
        /// </summary>
        public void ReadI2CPacket()
        {
            int read = 0;

            int avail = 0;
            int actuallyRead = 0;
            int bufSize = 0;
            while (true)
            {
                //Get I2C Monitor FIFO data
                avail = 0;
                actuallyRead = 0;
                bufSize = 0;
                // The counters are reset before each call so values from the last pass are not
                // reused.
                int I2CMonstatus = I2CBusMon_GetFIFOInfo(Communication.handle,
                                                                                ref avail,
                                                                                ref actuallyRead,
                                                                                ref bufSize);
                // A nonzero status sends the loop straight to the next call with no sleep, so a
                // failing driver causes busy polling.
                if (I2CMonstatus == 0)
                {
                    if (avail > 0)
                    {
                        read = 0;
                        // The buffer is sized to exactly the bytes the FIFO reports, and the
                        // driver is asked for no more than that.
                        IntPtr readData = Marshal.AllocHGlobal(avail);
                        int I2CMonreadStatus = I2CBusMon_ReadI2CMonitordata(
                                                                                        Communication.handle,
                                                                                        avail, ref read,
                                                                                        readData
                                                                          );
                        if (I2CMonreadStatus == 0)
                        {
                            byte[] byteArray = new byte[read];
                            Marshal.Copy(readData, byteArray, 0, read);
                            // The captured bytes are decoded as UTF-8 text before being appended.
                            File.AppendAllText("I2CMonData.txt", Encoding.UTF8.GetString(byteArray));
                        }

                        Marshal.FreeHGlobal(readData);
                        // A short pause after data arrives keeps reads close together; the longer
                        // 100 ms pause applies when the FIFO is empty.
                        Thread.Sleep(10);
                    }
                    else
                    {
                        Thread.Sleep(100);
                    }
                }
            }
        }
    }
}
