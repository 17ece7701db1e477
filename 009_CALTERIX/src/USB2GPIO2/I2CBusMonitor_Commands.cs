using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace CALTERIX.USB2GPIO2
{
    class I2CBusMonitor_Commands : Communication
    {
        #region Imports

        [DllImport("kernel32.dll")]
        private static extern IntPtr LoadLibrary(string dllToLoad);

        [DllImport("USB2GPIOv2.dll", EntryPoint = "I2CBusMon_StartI2CBusMonitor")]
        public static extern int I2CBusMon_StartI2CBusMonitor(int handle,
                                                              int minBytesAvailableForPC,
                                                              int timeoutForDataTransferToPC);

        [DllImport("USB2GPIOv2.dll", EntryPoint = "I2CBusMon_StopI2CBusMonitor")]
        public static extern int I2CBusMon_StopI2CBusMonitor(int handle);

        #endregion

        /// <summary>
        /// Loads the native driver before the first call into USB2GPIOv2.dll, just as
        /// BurstI2C_Commands does.
        /// </summary>
        static I2CBusMonitor_Commands()
        {
            if (!DriverLoader.Loaded)
            {
                if (!DriverLoader.Load())
                {
                    throw new Exception("Unable to load driver");
                }
            }
        }

        /// <summary>
        /// StartI2CBusMonitor
        /// </summary>
        /// <param name="minBytesAvailableForPC"></param>
        /// <param name="timeoutForDataTransferToPC"></param>
        public static void StartI2CBusMonitor(int minBytesAvailableForPC,
                                                int timeoutForDataTransferToPC)
        {
            var return_result = I2CBusMon_StartI2CBusMonitor(handle,
                                                            minBytesAvailableForPC,
                                                            timeoutForDataTransferToPC);
            if (return_result == 0)
            {
                //Command was successful
                Console.WriteLine("Start I2C Bus Monitor Success!");
                //Start a Thread to continuously poll FIFO, Read and Write  to file
                I2CBusMonitor.thr = new Thread(new I2CBusMonitor().ReadI2CPacket);
                I2CBusMonitor.thr.Start();
                Console.WriteLine("Starting I2C Bus Monitor Read Thread Success!");
                Console.WriteLine("Read Thread will continuously poll DLL for data availability and log it into a file...");
            }
            else
            {
                //Command failed
                Console.WriteLine("Error Starting I2C Bus Monitor!");
                GetErrorStatus(return_result);
            }
        }

        /// <summary>
        /// StopI2CBusMonitor
        /// </summary>
        public static void StopI2CBusMonitor()
        {
            var return_result = I2CBusMon_StopI2CBusMonitor(handle);
            if (return_result == 0)
            {
                //Command was successful
                Console.WriteLine("Stop I2C Bus Monitor Success!");
            }
            else
            {
                //Command failed
                Console.WriteLine("Error Stopping I2C Bus Monitor!");
                GetErrorStatus(return_result);
            }
            //Stop Thread
            I2CBusMonitor.thr.Abort();
            Console.WriteLine("Stopping I2C Bus Monitor Read Thread Success!");
        }
    }
}
