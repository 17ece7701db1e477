using System;
using System.Collections.Generic;
using System.Linq;
using CALTERIX;
using CALTERIX.SAA;
using CALTERIX.USB2GPIO2;
using Hid.Simulation;
using Xunit;

// The adapters, the board stand-in and the simulated HID devices are process-wide.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CALTERIX.SAA.Tests
{
    /// <summary>
    /// SMBusAdapter, TIBusAdapters, SMBusI2CCommand and the offline adapters over the USB-TO-GPIO2
    /// board stand-in (stubs/usb2gpio) found through the HID stand-in (stubs/Hid).
    /// </summary>
    public class SMBusAdapterTests : IDisposable
    {
        const byte Dev = 0x58;

        /// <summary>
        /// Discovers afresh and returns the adapter picked.
        /// </summary>
        internal static SMBusAdapter Discover(Func<SMBusAdapter, bool> pick)
        {
            // DriverLoader names its temp folder after the entry assembly, which the test host
            // lacks; the stand-in binds from next to CALTERIX.dll.
            DriverLoader.Loaded = true;
            SMBusAdapter.Exceptions_On_Error = false;
            SMBusAdapter.Discover();
            return SMBusAdapter.Adapters.Single(pick);
        }

        readonly SMBusAdapter Board = Discover(a => a.Driver_USB2GPIO != null);

        public void Dispose()
        {
            SimulatedHidDevice.USB2GPIO_Board.Attach();
            SimulatedHidDevice.SAA_Adapter.Attach();
        }

        [Fact]
        public void Discover_numbers_the_adapters_and_selects_the_default()
        {
            Assert.Equal(2, SMBusAdapter.Num_Adapters);
            Assert.Equal(new[] { 1, 2 }, SMBusAdapter.Adapters.Select(a => a.Number));
            Assert.Equal(new Version(1, 2, 3), Board.Version);
            Assert.Contains("USB-TO-GPIO2", Board.ToString());
            SMBusAdapter.Default_Adapter_Num = Board.Number;
            Assert.Same(Board, SMBusAdapter.Adapter);
            SMBusAdapter.Default_Adapter_Num = 9;
            Assert.Same(SMBusAdapter.Adapters[0], SMBusAdapter.Adapter);
            SMBusAdapter.Default_Adapter_Num = 1;
        }

        [Fact]
        public void SMBus_writes_read_back_from_the_board()
        {
            Assert.Equal(SAAStatus.Success, Board.Write_Byte(Dev, 0x01, "A5"));
            Assert.Equal(0xA5, Board.Read_Byte(Dev, 0x01).Byte);
            Assert.Equal(SAAStatus.Success, Board.Write_Word(Dev, 0x21, "1234"));
            var word = Board.Read_Word(Dev, 0x21);
            Assert.Equal(0x1234, word.Word.To_Uint16());
            Assert.Equal("ACK 0x1234", word.ToString());
            Assert.Equal(SAAStatus.Success, Board.Write_Block(Dev, 0x9A, "0x414243"));
            Assert.Equal(new byte[] { 0x41, 0x42, 0x43 }, Board.Read_Block(Dev, 0x9A).Bytes);
            Assert.Equal(SAAStatus.Success, Board.Send_Byte(Dev, 0x9A));
            Assert.Equal(0x41, Board.Receive_Byte(Dev).Byte);
            Assert.Equal(0xBEEF, Board.Process_Call(Dev, 0x22, 0xBE, 0xEF).Word.To_Uint16());
            Assert.Equal(new byte[] { 1, 2 }, Board.Block_Write_Block_Read_Process_Call(Dev, 0x30, new byte[] { 1, 2 }).Bytes);
        }

        [Fact]
        public void I2C_writes_read_back_from_the_board()
        {
            Assert.Equal(SAAStatus.Success, Board.I2C_Write(Dev, 0x40, 0x11, 0x22, 0x33));
            Assert.Equal(new byte[] { 0x11, 0x22 }, Board.I2C_Read(Dev, 0x40, 2).Bytes);
        }

        [Fact]
        public void Settings_reach_the_board()
        {
            Assert.Equal(SAAStatus.Success, Board.Set_Pull_Ups(SMBusAdapter.ResistorMask.Clock, SMBusAdapter.ResistorValue.Ohm333R));
            Assert.Equal(SAAStatus.Success, Board.Set_Pull_Ups(SMBusAdapter.ResistorMask.Alert, SMBusAdapter.ResistorValue.Ohm22k));
            var pullups = Board.Get_Pull_Ups();
            Assert.Equal(SMBusAdapter.ResistorValue.Ohm333R, pullups.Clock);
            Assert.Equal(SMBusAdapter.ResistorValue.Ohm22k, pullups.Alert);
            Assert.Equal(SAAStatus.Success, Board.Set_Bus_Speed(SMBusAdapter.BusSpeed.Speed1000KHz));
            Assert.Equal(SAAStatus.Success, Board.Set_PEC_Enabled(true));
            Assert.Equal(SAAStatus.Success, Board.Set_Clock_TimeOut(35));
            Assert.Equal(SAAStatus.Success, Board.Set_Board_Name("Bench 7"));
            Assert.Equal(SAAStatus.Success, Board.Save_Setting_To_NVM());
            SMBusAdapter.Discover();
            var again = SMBusAdapter.Adapters.Single(a => a.Driver_USB2GPIO != null);
            Assert.Equal(SMBusAdapter.BusSpeed.Speed1000KHz, again.Get_Bus_Speed());
            Assert.True(again.PEC_Enabled());
            Assert.Equal(SMBusAdapter.BusMode.Serial, again.Get_Bus_Mode());
            Assert.Equal(SAAStatus.SAAFirmwareDoesNotSupportParallelMode, again.Set_Bus_Mode(SMBusAdapter.BusMode.Parallel));
            again.Set_PEC_Enabled(false);
        }

        [Fact]
        public void Control_and_alert_lines_report_levels_and_changes()
        {
            var changes = new List<string>();
            EventHandler<SMBusAdapter.ControlLineUpdatedEventArgs> control = (s, e) => changes.Add(e.Msg);
            EventHandler<SMBusAdapter.SMBusAlertLineUpdatedEventArgs> alert = (s, e) => changes.Add(e.Msg);
            SMBusAdapter.ControlLineUpdated += control;
            SMBusAdapter.SMBusAlertLineUpdated += alert;
            try
            {
                Assert.Equal(SAAStatus.Success, Board.Set_Control(3, true));
                Assert.Equal(LogicLevel.High, Board.Get_Control(3).Level);
                Assert.Equal(LogicLevel.High, Board.Get_SMBus_Alert().Level);
                Board.Write_Byte(Dev, 0x78, 0x40);   // STATUS_BYTE set: the device asserts SMBALERT#
                Assert.Equal(LogicLevel.Low, Board.Get_SMBus_Alert().Level);
                Board.Write_Byte(Dev, 0x78, 0x00);
                Board.Set_Control(3, false);
            }
            finally
            {
                SMBusAdapter.ControlLineUpdated -= control;
                SMBusAdapter.SMBusAlertLineUpdated -= alert;
            }
            Assert.Equal(new[] { "CONTROL3 now High", "SMBALERT# now High", "SMBALERT# now Low", "CONTROL3 now Low" }, changes);
        }

        [Fact]
        public void Statistics_and_request_events_follow_each_request()
        {
            var events = new List<SMBusAdapter.RequestCompleteEventArgs>();
            EventHandler<SMBusAdapter.RequestCompleteEventArgs> handler = (s, e) => events.Add(e);
            SMBusAdapter.RequestComplete += handler;
            try
            {
                Board.Clear_Statistics();
                Board.Write_Word(Dev, 0x10, 0x12, 0x34);
                Board.Read_Word(Dev, 0x10);
                Board.Read_Byte(0x80, 0x10);
            }
            finally { SMBusAdapter.RequestComplete -= handler; }
            Assert.Equal(1, Board.Statistics.numWriteWord);
            Assert.Equal(1, Board.Statistics.numReadWord);
            Assert.Equal(0, Board.Statistics.numReadByte);
            Assert.Equal(new[] { SMBusAdapter.SAARequestID.WriteWord, SMBusAdapter.SAARequestID.ReadWord, SMBusAdapter.SAARequestID.ReadByte }, events.Select(e => e.Request).ToArray());
            Assert.Equal(Dev, events[1].SMBus_Address);
            Assert.Equal("ReadWord (Address 88d, Cmd 0x10): ACK 0x1234", events[1].Message);
            Assert.Equal(SAAStatus.InvalidAddress, events[2].Status);
        }

        [Fact]
        public void Errors_come_back_as_status_warning_or_exception()
        {
            var warnings = new List<string>();
            EventHandler<SMBusAdapter.WarningEventArgs> handler = (s, e) => warnings.Add(e.Message);
            SMBusAdapter.Warning += handler;
            try
            {
                Assert.Equal(SAAStatus.InvalidAddress, Board.Write_Byte(0x90, 0x01, 0x00));
                // The board refuses blocks over 255 bytes and clock timeouts below zero.
                Assert.Equal("NACK", SAA.Status(Board.Write_Block(Dev, 0x01, new byte[300])));
                Assert.Equal(SAAStatus.InvalidResponse, Board.Set_Clock_TimeOut(-1));
                Assert.Equal(SAAStatus.InvalidResponse, Board.Set_Board_Name("a name of more than twenty bytes"));
                SMBusAdapter.Exceptions_On_Error = true;
                var ex = Assert.Throws<SMBusAdapter.RequestException>(() => Board.Read_Byte(0xFF, 0x00, out byte b));
                Assert.Equal(SAAStatus.InvalidAddress, ex.Status);
            }
            finally { SMBusAdapter.Warning -= handler; }
            Assert.Equal(5, warnings.Count);
            Assert.Equal("WriteByte (Address 144d, Cmd 0x01, 0x00) error: BAD SMBUS ADDRESS", warnings[0]);
        }

        [Fact]
        public void Unplugging_detaches_the_adapter_until_it_is_plugged_in_again()
        {
            var usb = new List<string>();
            EventHandler<SMBusAdapter.USBDetachedEventArgs> detached = (s, e) => usb.Add(e.Msg);
            EventHandler<SMBusAdapter.USBReattachedEventArgs> reattached = (s, e) => usb.Add(e.Msg);
            SMBusAdapter.USBDetached += detached;
            SMBusAdapter.USBReattached += reattached;
            try
            {
                Board.Write_Byte(Dev, 0x02, 0x77);
                SimulatedHidDevice.USB2GPIO_Board.Detach();
                Assert.False(Board.Is_Attached);
                Assert.Equal(SAAStatus.AdapterDetached, Board.Read_Byte(Dev, 0x02).SAA_Status);
                Assert.Equal(SAAStatus.AdapterDetached, Board.Get_Control().SAA_Status);
                Assert.ThrowsAny<Exception>(() => SMBusAdapter.Measure_Remoting_Client_Speed(Board, 1));
                Assert.False(SMBusAdapter.Exceptions_On_Error);
                SimulatedHidDevice.USB2GPIO_Board.Attach();
                Assert.Equal(0x77, Board.Read_Byte(Dev, 0x02).Byte);
            }
            finally
            {
                SMBusAdapter.USBDetached -= detached;
                SMBusAdapter.USBReattached -= reattached;
            }
            Assert.Equal(new[] { "USB SAA detached", "USB SAA re-attached" }, usb);
        }

        [Fact]
        public void Without_adapters_nothing_is_found_and_the_facade_refuses()
        {
            SimulatedHidDevice.USB2GPIO_Board.Detach();
            SimulatedHidDevice.SAA_Adapter.Detach();
            Assert.Equal(0, SMBusAdapter.Discover());
            Assert.Null(SMBusAdapter.Adapter);
            using (var facade = new TIBusAdapters())
            {
                var ex = Assert.Throws<TIException>(() => facade.Read_Byte(1, Dev, 0));
                Assert.Contains("adapter #1 was not found", ex.Message);
                Assert.Throws<Exception>(() => facade.Read_Byte(0, Dev, 0));
            }
        }

        [Fact]
        public void TIBusAdapters_runs_requests_by_adapter_number_and_raises_its_events()
        {
            var messages = new List<string>();
            using (var facade = new TIBusAdapters())
            {
                facade.RequestComplete += e => messages.Add(e.Adapter_Number + " " + e.Message);
                facade.ControlLineUpdated += e => messages.Add(e.Message);
                Assert.Equal(2, facade.Discover());
                new TIBusAdapters().Dispose();
                Assert.Equal(2, facade.Num_Adapters);
                var n = SMBusAdapter.Adapters.Single(a => a.Driver_USB2GPIO != null).Number;
                Assert.True(facade.Write_Word(n, Dev, 0x23, "BEEF").Success);
                Assert.Equal("ACK 0xBEEF", facade.Read_Word(n, Dev, 0x23).ToString());
                Assert.True(facade.Write_Block(n, Dev, 0x24, new byte[] { 9, 8, 7 }).Success);
                Assert.Equal(3, facade.Read_Block(n, Dev, 0x24).Block.Length);
                Assert.True(facade.Set_Control(n, 1, LogicLevel.High).Success);
                Assert.Equal(LogicLevel.High, facade.Get_Control(n, 1).Level);
                Assert.Equal("BAD DATA LENGTH", facade.Status_String(SAAStatus.InvalidLength));
            }
            Assert.Contains("USB #2 CONTROL1 now High", messages);
            Assert.Contains("2 ReadWord (Address 88d, Cmd 0x23): ACK 0xBEEF", messages);
            Board.Set_Control(1, false);
        }

        [Fact]
        public void Scripted_commands_run_print_and_clone()
        {
            var script = new SMBusI2CCommandList
            {
                new SMBusI2CCommand(Board, Dev, SMBusAdapter.SAARequestID.WriteWord, 0x31, new byte[] { 0xCA, 0xFE }),
                new SMBusI2CCommand(20),
                new SMBusI2CCommand(Board, Dev, SMBusAdapter.SAARequestID.ReadWord, 0x31, null),
                new SMBusI2CCommand(Board, Dev, SMBusAdapter.SAARequestID.I2CWrite, 0x32, new byte[] { 5, 6 }),
                new SMBusI2CCommand(Board, Dev, SMBusAdapter.SAARequestID.I2CRead, 0x32, new byte[2]),
            };
            var started = DateTime.Now;
            Assert.All(script, c => Assert.Equal(SAAStatus.Success, c.Execute()));
            Assert.True((DateTime.Now - started).TotalMilliseconds >= 20);
            Assert.Equal(new byte[] { 0xCA, 0xFE }, script[2].Read_Data);
            Assert.Equal(new byte[] { 5, 6 }, script[4].Read_Data);
            Assert.Equal("Address = 58h; WriteWord; Code = 31h; 0xCAFE", script[0].ToString());
            Assert.Equal("Pause 20 ms", script[1].ToString());
            Assert.Equal("Address = 58h; I2CRead; Code = 32h; Num Bytes = 2;", script[4].ToString());
            var clone = script[0].Clone();
            clone.Data[0] = 0;
            Assert.Equal(0xCA, script[0].Data[0]);
            Assert.Throws<Exception>(() => new SMBusI2CCommand(null, Dev, SMBusAdapter.SAARequestID.ReadByte, 0, null).Execute());
        }

        [Fact]
        public void Driver_plug_ins_are_found_in_an_assembly()
        {
            // CALTERIX also holds the factory interface itself, which is no plug-in.
            var found = SMBusAdapter.Find_And_Register_Driver(typeof(SMBusAdapter).Assembly);
            found.ForEach(f => SMBusAdapter.Driver_Factories.Remove(f));
            Assert.Contains(found, f => f is SAADriverFactory);
        }

        [Fact]
        public void Offline_adapters_answer_without_hardware()
        {
            var offline = new SMBusOfflineAdapter();
            Assert.True(offline.Is_Offline);
            Assert.False(offline.Is_Attached);
            Assert.Equal(SAAStatus.SimulatedError, offline.Write_Byte(Dev, 1, 2));
            var word = offline.Read_Word(Dev, 1);
            Assert.Equal(SAAStatus.SimulatedError, word.SAA_Status);
            Assert.Equal(new byte[2], word.Bytes);
            Assert.Empty(offline.Read_Block(Dev, 1).Bytes);
            Assert.Null(offline.Get_Control());
            Assert.Equal(new byte[3], ((ISMBusAdapter)offline).I2C_Read(Dev, 1, 3, out var data) == SAAStatus.SimulatedError ? data : null);

            var offline2 = new SMBusOfflineAdapter2();
            var seen = new List<SMBusAdapter.RequestCompleteEventArgs>();
            offline2.RequestComplete += (s, e) => seen.Add(e);
            Assert.True(offline2.Is_Attached);
            Assert.Equal(SAAStatus.Success, offline2.Write_Word(Dev, 0x21, 0x12, 0x34));
            Assert.Equal(SAAStatus.Success, offline2.Write_Block(Dev, 0x22, 2, new byte[] { 1, 2, 3 }));
            Assert.Equal(SAAStatus.Skipped, offline2.I2C_Write(Dev, 0x23, 1, null));
            Assert.Equal(SAAStatus.SimulatedError, offline2.Read_Byte(Dev, 0x21).SAA_Status);
            Assert.Equal(new[] { SMBusAdapter.SAARequestID.WriteWord, SMBusAdapter.SAARequestID.BlockWrite }, seen.Select(e => e.Request).ToArray());
            Assert.Equal(new byte[] { 0x34, 0x12 }, seen[0].SMBus_Data);
            Assert.Equal(new byte[] { 1, 2 }, seen[1].SMBus_Data);
            Assert.Equal(new Version(1, 0, 10), offline2.Version);
        }
    }
}
