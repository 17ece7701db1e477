/*
 * Runs an interactive console menu that connects to a USB2GPIO board through Communication and
 * then passes typed requests on to SMBus_Commands, PMBus_Commands, Script_Commands, I2C_Commands,
 * BurstI2C_Commands and I2CBusMonitor_Commands. Control moves through three levels: a start menu
 * that only connects or exits, a command-type menu that repeats while Status is true, and one
 * submenu loop at a time, chosen by setting one of the flags Mssgloop1 to Mssgloop7. Each submenu
 * repeats until its own back option clears its flag, and control then returns to the command-type
 * menu. Addresses, command codes and data are typed as hex digits after a printed "0x", while
 * counts, sizes, timeouts and menu choices are typed in decimal. Typed text goes through
 * int.Parse, long.Parse or Convert.ToByte with no try/catch around it, so malformed input raises
 * an exception out of Main.
 */
using System;

namespace CALTERIX.USB2GPIO2
{

    /// <summary>
    /// Holds only the static entry point. All state lives in locals of Main, so the menus keep
    /// nothing between program runs.
    /// </summary>
    class Program
    {
        /// <summary>
        /// Drives the whole session and ignores args. Each menu prints a prompt, reads one line and
        /// switches on the exact text, so " 1" or "01" does not match "1" and falls to the default
        /// branch.
        /// </summary>
        public static void Main(string[] args)
        {
            // True only while Connectdevice has reported a working connection. It keeps the
            // command-type loop running, and option 8 of that loop clears it after disconnecting.
            bool Status = false;
            // Keeps the start menu running. Only the Exit choice clears it.
            bool Mssgloop = true;
            // One flag per submenu. The command-type switch sets at most one of them per pass, and
            // each submenu loop clears its own flag on its back option, so when control returns to
            // the command-type menu all seven are false again.
            bool Mssgloop1 = false, Mssgloop2 = false, Mssgloop3 = false, Mssgloop4 = false, Mssgloop5 = false, Mssgloop6 = false, Mssgloop7 = false;

            // Outer loop. When a connection is opened, the inner Status loop takes over inside
            // this same pass, and control comes back here only after the connection is closed.
            while (Mssgloop)
            {
                Console.WriteLine("\nPlease select the number and press enter to perform the operation \n");
                Console.WriteLine("1. Show Connected USB2GPIO Boards\n2. Exit\n");  
                // Console.ReadLine returns null once standard input is closed. A null string
                // matches no case in this switch, so it lands in the default branch.
                string command = Console.ReadLine();
                switch (command)
                {
                    // connect device
                    case "1":
                        Console.WriteLine("1. Show Connected USB2GPIO Boards ");
                        // A nonzero result from FindPAMBoards is treated as "no board found". The
                        // break leaves the switch with Status unchanged, so the Status loop below
                        // is skipped whenever no connection was open yet.
                        if (Communication.FindPAMBoards() != 0) 
                        {
                            Console.WriteLine("\nPlease Connect the USB2GPIO Board\n");
                            break;
                        }
                        // The board index is read with no prompt of its own, right after
                        // FindPAMBoards returns.
                        string devIndex = Console.ReadLine();
                        int iRet = 0;
                        // TryParse sets iRet to 0 when the text is not a whole number, so an empty
                        // or mistyped index still asks Connectdevice for board 0 rather than
                        // throwing.
                        int.TryParse(devIndex, out iRet);
                        // Connectdevice's boolean result decides whether the command-type loop
                        // below starts in this same pass of the outer loop.
                        Status = Communication.Connectdevice(iRet);
                        break;
                    // exit - quit the menu
                    case "2":
                        Console.WriteLine("2. Exit\n");
                        Console.WriteLine("Please hit Enter to exit");
                        // ReadKey returns on any key, not only Enter, so the program ends after a
                        // single keypress.
                        Console.ReadKey();
                        Mssgloop = false;
                        // continue jumps straight to the outer while test, which is now false.
                        // This skips the Status loop and leaves Main.
                        continue;
                    // command not found
                    default:
                        Console.WriteLine("Please Enter a Valid Choice");
                        break;

                }

                // after successful communication
                while (Status)
                {
                    // Command-type menu. It runs only while Status is true, so reaching it
                    // requires a successful Connectdevice call in the case above.
                    Console.WriteLine("Please select the type of Commands\n");
                    Console.WriteLine("1.System Commands\n2.SMBus Commands\n3.PMBus Commands\n4.Script Commands\n5.I2C Commands\n6.Burst I2C Commands\n7.I2C Bus Monitor Commands\n8.Close Connection\n");
                    string command1 = Console.ReadLine();
                    // These are declared once at this level so that every submenu loop below can
                    // assign and reuse them. Each case assigns them before use, so no value
                    // carries over from one command to the next.
                    string sl_addr, cmd, no_of_bytes, block_data;
                    byte[] sl_buff;
                    // Choices 1 to 7 only raise a flag. The matching loop further down then runs
                    // because the loops are tested in order and only the raised flag is true. For
                    // example, choosing 5 passes over loops 1 to 4 and enters loop 5.
                    switch (command1)
                    {
                        case "1":
                            Mssgloop1 = true;
                            break;
                        case "2":
                            Mssgloop2 = true;
                            break;

                        case "3":
                            Mssgloop3 = true;
                            break;
                        case "4": Console.WriteLine("4. Script Commands");
                            Mssgloop4 = true;
                            break;
                        case "5": Console.WriteLine("5. I2C Commands");
                            Mssgloop5 = true;
                            break;
                        case "6": Console.WriteLine("6. Burst I2C Commands");
                            Mssgloop6 = true;
                            break;
                        case "7": Console.WriteLine("7. I2C Bus Monitor Commands");
                            Mssgloop7 = true;
                            break;
                        case "8": Console.WriteLine("8. Close Connection");
                            // After this call, Status is cleared. All submenu flags are still
                            // false, so every submenu loop is skipped, the Status loop ends, and
                            // the start menu is shown again.
                            Communication.DisconnectDevice();
                            Console.WriteLine("Device Closed Successfully");
                            Status = false;
                            break;
                        default:
                            Console.WriteLine("Please Enter a Valid Choice");
                            break;
                    }
                    // loop 1: system commands
                    while (Mssgloop1)
                    {
                        // System submenu. It repeats until option 13 clears Mssgloop1, and then
                        // falls through the remaining loops back to the command-type menu.
                        Console.WriteLine("\nPlease select the number and press enter to perform the operation \n");
                        Console.WriteLine("1.Get DLL Version \n2.Get Firmware Id \n3.Set Board Name \n4.Get Board Name \n5.Jump to DFU Mode\n6.Enable PAMB BSL\n7.Erase Flash\n8.Set Pull up Resistor Configuration\n9.Get Pull up Resistor Configuration\n10.Save Configurations to Flash\n11.Get Configurations from Flash\n12.Log Enable \n13.Back to Commands Menu \n");
                        // command1 is reused for the submenu choice. The command-type switch has
                        // already consumed its earlier value, so overwriting it here does not
                        // affect the flag that was set.
                        command1 = Console.ReadLine();
                        switch (command1)
                        {
                            case "1":
                                Console.WriteLine("1. Get DLL Version\n");
                                Communication.GetDLLVersion();
                                break;
                            case "2":
                                Console.WriteLine("2. Get Firmware Id\n");
                                Communication.GetFirmwareId();
                                break;
                            case "3":
                                Console.WriteLine("3.Set Board Name\n");
                                Console.WriteLine("Please enter the new Board Name...");
                                // The board name is passed exactly as typed, including an empty
                                // line. Any length or character limits are left to SetBoardName.
                                Communication.SetBoardName(Console.ReadLine());
                                break;
                            case "4":
                                Console.WriteLine("4.Get Board Name\n");
                                Communication.GetBoardName();
                                break;
                            case "5":
                                Console.WriteLine("5.Jump to DFU Mode\n");
                                // The menu text says DFU mode, and the call made is SetBSLMode.
                                Communication.SetBSLMode();
                                break;
                            case "6":
                                Console.WriteLine("6.Enable PAMB BSL\n");
                                Communication.EnablePAMBBSL();
                                break;
                            case "7":
                                Console.WriteLine("7.Erase Flash\n");
                                Console.WriteLine("Please enter the erase key...");
                                Console.Write("0x");
                                // The erase key is read as hex digits, without the "0x" that is
                                // already printed. For example, typing A5 gives 165. The value is
                                // stored in pullupResistorMask and passed to EraseFlash.
                                int pullupResistorMask = int.Parse(Console.ReadLine(), System.Globalization.NumberStyles.HexNumber);
                                Communication.EraseFlash(pullupResistorMask);
                                break;
                            case "8":
                                Console.WriteLine("8.Set Pull up Resistor Configuration\n");
                                Console.WriteLine("Please enter the pull up resistor mask value...");
                                Console.Write("0x");
                                string maskValue = Console.ReadLine();
                                Console.WriteLine("Please enter the pull up resistor value...");
                                Console.Write("0x");
                                string resistorValue = Console.ReadLine();
                                // Both strings are read first and then parsed as hex in the call,
                                // so a bad resistor value throws only after both prompts have been
                                // answered. For example, a mask of 3 and a value of 1 pass 3 and
                                // 1.
                                Communication.SetPullupResistorConfig(int.Parse(maskValue, System.Globalization.NumberStyles.HexNumber), int.Parse(resistorValue, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "9":
                                Console.WriteLine("9.Get Pull up Resistor Configuration\n");
                                Console.WriteLine("Please enter the pull up resistor mask value...");
                                Console.Write("0x");
                                // This local has its own name so that it does not clash with
                                // pullupResistorMask. Both are declared in the same switch block,
                                // whose scope covers all of its cases.
                                int pullupResistorMask1 = int.Parse(Console.ReadLine(), System.Globalization.NumberStyles.HexNumber);
                                
                                int retconfi;
                                // GetPullupResistorConfig fills retconfi through the out
                                // parameter. An out argument needs no prior assignment, which is
                                // why retconfi is only declared.
                                Communication.GetPullupResistorConfig(pullupResistorMask1, out retconfi);
                                break;
                            case "10":
                                Console.WriteLine("10.Save Configurations to Flash\n");
                                Communication.SaveConfigurationsToFlash();
                                break;
                            case "11":
                                Console.WriteLine("11.Get Configurations from Flash\n");
                                Communication.GetConfigfromFlash();
                                break;
                            case "12":
                                Console.WriteLine("12.Log Enable\n");
                                Console.WriteLine("Please enter the choice...");
                                Console.Write("1.Disable\n2.Enable\n");
                                // The choice is parsed in decimal and passed as is: 1 for disable
                                // and 2 for enable, as the prompt lists. Other numbers reach
                                // LogEnable unchanged.
                                Communication.LogEnable(int.Parse(Console.ReadLine()));
                                break;
                            case "13":
                                Console.WriteLine("13.Back to Commands menu\n");
                                Mssgloop1 = false;
                                break;
                            default:
                                Console.WriteLine("Please Enter a Valid Choice");
                                break;
                        }
                    }
                    // loop 2: SMBus commands
                    while (Mssgloop2)
                    {
                        // SMBus submenu. Option 25 is its only exit, and it returns to the
                        // command-type menu.
                        Console.WriteLine("\nPlease select the number and press enter to perform the operation \n");
                        Console.WriteLine("1.Get PEC Status\n2.Enable PEC \n3.Disable PEC \n4.Set Clock Timeout \n5.Get Clock Timeout \n6.Set Bus Speed \n7.Get Bus Speed \n8.Send Byte \n9.Receive Address Byte \n10.Read Word \n11.Write Word \n12.Read Byte \n13.Write Byte \n14.Read 32 \n15.Write 32 \n16.Read 64 \n17.Write 64 \n18.Read Block \n19.Write Block \n20.Process Call\n21.Process Call Block \n22.Quick Command\n23.Get I2C bus state\n24.Simulate clock low strteching\n25.Back to Commands Menu \n");
                        command1 = Console.ReadLine();
                        // These are declared fresh on each pass because they serve only as out
                        // targets for the read calls below. Out arguments need no initial value.
                        int retpec, retclock, retbyte;
                        switch (command1)
                        {
                            case "1":
                                Console.WriteLine("1.Get PEC Status\n");
                                SMBus_Commands.SMBusGetPecStatus();
                                break;
                            case "2":
                                Console.WriteLine("2.Enable PEC\n");
                                SMBus_Commands.SMBusPecEnable();
                                break;
                            case "3":
                                Console.WriteLine("3.Disable PEC\n");
                                SMBus_Commands.SMBusPecDisable();
                                break;
                             case "4":
                                Console.WriteLine("4.Set Clock Timeout\n");
                                Console.WriteLine("Please enter the clock timeout in ms...");
                                // The timeout is decimal milliseconds, for example 25 for 25 ms.
                                // No range check is made here.
                                SMBus_Commands.SMBusSetClockTimeOut(int.Parse(Console.ReadLine()));
                                break;
                            case "5":
                                Console.WriteLine("5.Get Clock low timeout\n");
                                SMBus_Commands.SMBusGetClockLowTimeout();
                                break;
                            case "6":
                                Console.WriteLine("6.Set Bus Speed\n");
                                Console.WriteLine("Please enter the bus speed...\n1. 100 KBPS\n2. 400 KBPS\n3. 1 MBPS");
                                // The typed digit, 1, 2 or 3, is passed as the speed selector.
                                // This loop does not turn it into a clock rate.
                                SMBus_Commands.SMBusSetBUSSpeed(int.Parse(Console.ReadLine()));
                                break;
                            case "7":
                                Console.WriteLine("7.Get Bus Speed\n");
                                // The current speed comes back through retclock, and Main does not
                                // convert it further.
                                SMBus_Commands.SMBusGetBusSpeed(out retclock);
                                break;
                            case "8":
                                Console.WriteLine("8.Send Byte\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr =Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                // NumberStyles.HexNumber accepts hex digits with surrounding
                                // spaces but no "0x" prefix, which is why the prompt prints "0x"
                                // and the user types only digits. For example, 50 becomes 80.
                                // Typing "0x50" throws a FormatException.
                                SMBus_Commands.SMBusSendCommandByte(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "9":
                                Console.WriteLine("9.Receive Byte\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                 sl_addr = Console.ReadLine();
                                // Only the slave address is sent. There is no command byte for
                                // this transfer.
                                SMBus_Commands.SMBusReceiveAddressByte(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "10":
                                Console.WriteLine("10.Read Word\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                // The word read comes back through retpec, which is declared at
                                // the top of this loop body.
                                SMBus_Commands.SMBusReadWord(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber),out retpec);
                                break;
                            case "11":
                                Console.WriteLine("11.Write Word\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                string data16 =Console.ReadLine();
                                // The data word is parsed as a 32-bit hex int. For example, FFFF
                                // gives 65535. Any width limit to 16 bits is left to
                                // SMBusWriteDataWord.
                                SMBus_Commands.SMBusWriteDataWord(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(data16, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "12":
                                Console.WriteLine("12.Read Byte\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                SMBus_Commands.SMBusReadDataByte(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber),out retbyte);
                                break;
                            case "13":
                                Console.WriteLine("13.Write Byte\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                string data8 = Console.ReadLine();
                                // For example, an address of 40, a command of 01 and data of 7F
                                // send 64, 1 and 127.
                                SMBus_Commands.SMBusWriteDataByte(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(data8, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "14":
                                Console.WriteLine("14.Read 32\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();                               
                                SMBus_Commands.SMBusRead32(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "15":
                                Console.WriteLine("15.Write 32\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                string data32 = Console.ReadLine();
                                // Hex parsing into int treats the text as a two's-complement bit
                                // pattern. For example, 80000000 becomes int.MinValue and FFFFFFFF
                                // becomes -1. Nine or more significant digits throw an
                                // OverflowException.
                                SMBus_Commands.SMBusWrite32(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(data32, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "16":
                                Console.WriteLine("16.Read 64\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                SMBus_Commands.SMBusRead64(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "17":
                                Console.WriteLine("17.Write 64\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                string data64 = Console.ReadLine();
                                // The data is parsed with long.Parse, so up to 16 hex digits fit.
                                // For example, FFFFFFFFFFFFFFFF parses to -1 as a 64-bit pattern.
                                SMBus_Commands.SMBusWrite64(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), long.Parse(data64, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "18":
                                Console.WriteLine("18.Read Block\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                // The block that is read comes back through sl_buff. sl_buff is
                                // declared at the command-type level and is shared with the I2C
                                // reads.
                                SMBus_Commands.SMBusReadBlock(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber),out sl_buff);
                                break;
                            case "19":
                                Console.WriteLine("19.Write Block\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the Number of Bytes...");
                                no_of_bytes = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                block_data = Console.ReadLine();
                                // The number of bytes is decimal, while the block data stays a hex
                                // string. The text itself goes to SMBusWriteBlock with no
                                // conversion in this method.
                                SMBus_Commands.SMBusWriteBlock(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), block_data, int.Parse(no_of_bytes));
                                break;
                            case "20":
                                Console.WriteLine("20.Process Call\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                string data_write = Console.ReadLine();
                                // The address, command and data word are all hex. This mirrors
                                // Write Word but goes through SMBusProcessCall.
                                SMBus_Commands.SMBusProcessCall(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(data_write, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "21":
                                Console.WriteLine("21.Process Call Block\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the Number of Bytes...");
                                no_of_bytes = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                string data = Console.ReadLine();
                                // data is declared only inside this switch. It does not clash with
                                // the data variable in the PMBus group command, because that one
                                // is inside its own braces in a different switch.
                                SMBus_Commands.SMBusProcessCallBlock(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), data,int.Parse(no_of_bytes));
                                break;
                            case "22":
                                Console.WriteLine("22.Quick Command\n");
                                Console.WriteLine("Please enter the slave address\n");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the choice...");
                                Console.Write("1.Write\n2.Read\n");
                                string rw = Console.ReadLine();
                                // The read/write choice is decimal, 1 for Write and 2 for Read,
                                // and it is passed unchanged.
                                SMBus_Commands.SMBusQuickCommand(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber),int.Parse(rw));
                                break;
                            case "23":
                                Console.WriteLine("23.Get I2C bus state\n");
                                SMBus_Commands.SMBusGetBusstate();
                                break;
                            case "24":
                                Console.WriteLine("24.Simulate clock low strteching\n");
                                Console.WriteLine("Please enter the Clock low stretch time in microseconds\n");
                                // The stretch time is decimal microseconds. No limit is enforced
                                // here.
                                SMBus_Commands.SMBusSimulateClocklowstretch(int.Parse(Console.ReadLine()));
                                break;
                            case "25":
                                Console.WriteLine("25.Back to Commands menu\n");
                                // Clearing the flag ends this loop. Loops 3 to 7 are then skipped,
                                // because their flags are false, and the command-type menu prompts
                                // again.
                                Mssgloop2 = false;
                                break;
                            default:
                                Console.WriteLine("Please Enter a Valid Choice");
                                break;
                        }
                    }
                    // loop 3: PMBus commands
                    while (Mssgloop3)
                    {
                        // PMBus submenu. Option 16 is its only exit.
                        Console.WriteLine("\nPlease select the number and press enter to perform the operation \n");
                        Console.WriteLine("1.Extended Read Byte \n2.Extended Write Byte\n3.Extended Read Word \n4.Extended Write Word\n5.Set Control Line\n6.Get Control Line\n7.Group Command\n8.Enable Alert Interrupt\n9.Disable Alert Interrupt\n10.Alert Interrupt enable Status\n11.Get Alert Pin status \n12.Get All ARA addresses\n13.Get ARA addresses\n14.Zone Read Byte\n15.Zone Read Word\n16.Back to Commands Menu \n");
                        command1 = Console.ReadLine();
                        switch (command1)
                        {
                            case "1":
                                Console.WriteLine("1.Extended Read Byte\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the extended command...");
                                Console.Write("0x");
                                string extended_comm = Console.ReadLine();
                                int data_rd;
                                // extended_comm and data_rd are declared in this case. They stay
                                // in scope for the whole switch block, so later cases assign and
                                // reuse them without declaring them again.
                                PMBus_Commands.PMBusExtendedReadDataByte(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(extended_comm, System.Globalization.NumberStyles.HexNumber),out data_rd);
                                break;
                            case "2":
                                Console.WriteLine("2.Extended Write Byte\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the extended command...");
                                Console.Write("0x");
                                // This assigns the extended_comm declared in case 1. C# allows
                                // that here because the assignment comes before the variable is
                                // used in this case.
                                extended_comm = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                string data8 = Console.ReadLine();
                                PMBus_Commands.PMBusExtendedWriteDataByte(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(extended_comm, System.Globalization.NumberStyles.HexNumber), int.Parse(data8, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "3":
                                Console.WriteLine("3.Extended Read Word\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the extended command...");
                                Console.Write("0x");
                                extended_comm = Console.ReadLine();
                                // The word read comes back through data_rd, the same out variable
                                // that the byte read uses.
                                PMBus_Commands.PMBusExtendedReadWord(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(extended_comm, System.Globalization.NumberStyles.HexNumber),out data_rd);
                                break;
                            case "4":
                                Console.WriteLine("4.Extended Write Word\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the extended command...");
                                Console.Write("0x");
                                extended_comm = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                string data16 = Console.ReadLine();
                                PMBus_Commands.PMBusExtendedWriteDataWord(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(extended_comm, System.Globalization.NumberStyles.HexNumber), int.Parse(data16, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "5":
                                Console.WriteLine("5.Set Control Line\n");
                                Console.WriteLine("Please enter the Control Line mask value...");
                                // No "0x" is printed for the mask or the value, but both are still
                                // parsed as hex. For example, typing 10 means 16.
                                string ControlLineMask = Console.ReadLine();
                                Console.WriteLine("Please enter the control Line value...");
                                string controlLine = Console.ReadLine();
                                PMBus_Commands.PMBusSetControlLine(int.Parse(ControlLineMask, System.Globalization.NumberStyles.HexNumber), int.Parse(controlLine, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "6":
                                Console.WriteLine("6.Get Control Line\n");
                                Console.WriteLine("Please enter the Control Line mask value...");
                                // This reuses ControlLineMask from case 5, since the switch block
                                // shares one scope. The current line state comes back through
                                // controlLine1.
                                ControlLineMask = Console.ReadLine();
                                int controlLine1;
                                PMBus_Commands.PMBusGetControlLine(int.Parse(ControlLineMask, System.Globalization.NumberStyles.HexNumber), out controlLine1);
                                break;
                            case "7":
                                {
                                    // Builds one flat byte message: the command count first, then
                                    // for each command its kind byte, slave address and command
                                    // code, a length byte only for block writes, and then the data
                                    // bytes. k is both the next write position and the final
                                    // length passed on.
                                    byte[] buffer = new byte[2048];
                                    int k = 0;
                                    Console.WriteLine("7.Group Command\n");
                                    Console.WriteLine("Please Enter the Number of commands");
                                    string commandcount = Console.ReadLine();
                                    // The count is parsed as decimal into a single byte, so values
                                    // from 0 to 255 fit and larger values throw an
                                    // OverflowException. A count of 0 sends only this byte, with k
                                    // equal to 1.
                                    buffer[k] = Convert.ToByte(commandcount);
                                    k++;
                                    // The count text is parsed again on every loop test. It is the
                                    // same number that was stored in buffer[0], so the loop runs
                                    // exactly that many times.
                                    for (int i = 0; i < int.Parse(commandcount); i++)
                                    {
                                        Console.WriteLine("Please Select the Command:\n1.WriteByte\n2.WriteWord\n3.Write32\n4.Write64\n5.WriteBlock\n");
                                        string commandid;
                                        commandid = Console.ReadLine();
                                        // Each choice stores a fixed kind byte. There is no
                                        // default branch, so any other entry leaves this slot at 0
                                        // from the array's initial value, and k still advances
                                        // past it.
                                        switch (commandid)
                                        {
                                            case "1":
                                                buffer[k] = Convert.ToByte("0A", 16);
                                                break;
                                            case "2":
                                                buffer[k] = Convert.ToByte("0C", 16);
                                                break;
                                            case "3":
                                                buffer[k] = Convert.ToByte("0E", 16);
                                                break;
                                            case "4":
                                                buffer[k] = Convert.ToByte("10", 16);
                                                break;
                                            case "5":
                                                buffer[k] = Convert.ToByte("12", 16);
                                                break;
                                        }
                                        k++;
                                        Console.WriteLine("Please enter the Slave address");
                                        Console.Write("0x");
                                        sl_addr = Console.ReadLine();
                                        // Convert.ToByte with base 16 limits the address to 00
                                        // through FF. A larger value throws an OverflowException,
                                        // and text that is not hex throws a FormatException.
                                        buffer[k] = Convert.ToByte(sl_addr, 16);
                                        k++;
                                        Console.WriteLine("Please enter the Command ID...");
                                        Console.Write("0x");
                                        cmd = Console.ReadLine();
                                        buffer[k] = Convert.ToByte(cmd, 16);
                                        k++;
                                        Console.WriteLine("Please Enter the Write Data");
                                        Console.Write("0x:");
                                        string data = Console.ReadLine();
                                        // The array is created only for its Length, which is half
                                        // the number of typed hex characters. For example, "1234"
                                        // gives 2, the byte count for a block write.
                                        byte[] intArray = new byte[data.Length / 2];
                                        // Only block writes, choice 5, carry an explicit length
                                        // byte. The other kinds are followed directly by their
                                        // data bytes.
                                        if (commandid == "5")
                                        {
                                            buffer[k] = Convert.ToByte(intArray.Length);
                                            k++;
                                        }
                                        // Hex pairs are copied from the end of the text back to
                                        // the start, so the lowest-order byte goes first. For
                                        // example, "1234" stores 0x34 and then 0x12. With an odd
                                        // length such as "123", only "23" is taken, because j
                                        // steps from 1 to -1.
                                        for (int j = data.Length - 2; j >= 0; j -= 2)
                                        {
                                            buffer[k] = Convert.ToByte(data.Substring(j, 2), 16);
                                            k++;
                                        }
                                    }
                                    // Only the first k bytes hold data. For example, one WriteByte
                                    // to address 40 with command 01 and data AB gives 01 0A 40 01
                                    // AB and k = 5. More than 2048 bytes in total throws an
                                    // IndexOutOfRangeException.
                                    PMBus_Commands.PMBusGroupCommand(buffer, k);
                                    break;
                                }
                            case "8":
                                Console.WriteLine("8.Enable Alert Interrupt\n");
                                PMBus_Commands.PMBusEnableAlert();
                                break;
                            case "9":
                                Console.WriteLine("9.Disable Alert Interrupt\n");
                                PMBus_Commands.PMBusDisableAlert();
                                break;
                            case "10":
                                Console.WriteLine("10.Get Interrupt enable Status\n");
                                // Takes no input. Whatever PMBusIsAlertEnabled reports is left to
                                // that call.
                                PMBus_Commands.PMBusIsAlertEnabled();
                                break;
                            case "11":
                                Console.WriteLine("11.Get Alert Pin Status\n");
                                int AlertPinRetVal;
                                // The pin level comes back through AlertPinRetVal, which is
                                // declared inside this case.
                                PMBus_Commands.PMBusAlertPinStatus(out AlertPinRetVal);
                                break;
                            case "12":
                                Console.WriteLine("12.Get All Alert Response\n");
                                PMBus_Commands.PMBusGetAllARA();
                                break;
                            case "13":
                                Console.WriteLine("13.Get Alert Response\n");
                                // This queries a single alert response, while option 12 asks for
                                // all of them. Neither call takes input here.
                                PMBus_Commands.PMBusGetARA();
                                break;
                            case "14":
                                Console.WriteLine("14.Zone Read Byte\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command control word...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the command Id or Status mask...");
                                Console.Write("0x");
                                extended_comm = Console.ReadLine();
                                // All three values are hex. The third one is either a command id
                                // or a status mask, as the prompt says, and is passed as one int.
                                PMBus_Commands.PMBusZoneReadByte(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(extended_comm, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "15":
                                Console.WriteLine("15.Zone Read Word\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the command control word...");
                                Console.Write("0x");
                                cmd = Console.ReadLine();
                                Console.WriteLine("Please enter the command Id or Status mask...");
                                Console.Write("0x");
                                extended_comm = Console.ReadLine();
                                PMBus_Commands.PMBusZoneReadWord(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(cmd, System.Globalization.NumberStyles.HexNumber), int.Parse(extended_comm, System.Globalization.NumberStyles.HexNumber));
                                break;
                            case "16":
                                Console.WriteLine("16.Back to Commands menu\n");
                                // The only exit from the PMBus loop. Control then skips loops 4 to
                                // 7, whose flags are false.
                                Mssgloop3 = false;
                                break;
                            default:
                                Console.WriteLine("Please Enter a Valid Choice");
                                break;
                        }
                    }
                    // loop 4: Script commands
                    while (Mssgloop4)
                    {
                        // Script submenu. Option 17 is its only exit, and unmatched input prints a
                        // different invalid-option message than the earlier menus.
                        Console.WriteLine("\nPlease select the number and press enter to perform the operation \n");
                        Console.WriteLine("1.Script Write \n2.Get Script Name\n3.Script Status \n4.Script Start \n5.Script Stop\n6.Script Resume\n7.Script Resume from Next Frame\n8.Script Read Transfer/Script Memory\n9.Initiate Read Receive FIFO\n10.Read Number of Bytes in Read Buffer of Receive FIFO\n11.Script Read Receive FIFO Buffer Data\n12.Initialize Read Buffer index for Reading Receive FIFO\n13.Set Maximum Read Buffer Size for Receive FIFO Data\n14.Reset Script Buffer\n15.Set Script Buffer size\n16.Get Script Buffer size\n17.Back to Commands menu\n");
                        command1 = Console.ReadLine();
                        switch (command1)
                        {
                            case "1":
                                Console.WriteLine("1. Script Write\n");
                                Console.WriteLine("Please enter the Script Name...");
                                string ScriptName=Console.ReadLine();
                                Console.WriteLine("Please enter the memory Type\n1.Script Memory \n2.Transfer Memory \n3.Receive FIFO \n");
                                string memorytype=Console.ReadLine();
                                Console.WriteLine("Please enter the memory Off set");
                                string memoryOffset=Console.ReadLine();
                                Console.WriteLine("Please enter the file path of script file");
                                string filepath=Console.ReadLine();
                                // The memory type (1 to 3), the offset and the name or path
                                // strings are passed as typed. Reading the script file at filepath
                                // is left to ScriptBufferWrite.
                                Script_Commands.ScriptBufferWrite(ScriptName,int.Parse(memorytype), int.Parse(memoryOffset),filepath);
                                break;
                            case "2":
                                Console.WriteLine("2.Get Script Name\n");
                                Script_Commands.GetScriptName();
                                break;
                            case "3":
                                Console.WriteLine("3.Script Status\n");
                                Script_Commands.ScriptGetScriptExecStatus();
                                break;
                            case "4":
                                Console.WriteLine("4.Script Start\n");
                                Script_Commands.ScriptStartScriptExec();
                                break;
                            case "5":
                                Console.WriteLine("5.Script Stop\n");
                                Script_Commands.ScriptStopScriptExec();
                                break;
                            case "6":
                                Console.WriteLine("6.Script Resume\n");
                                Script_Commands.ScriptResumeScriptExec();
                                break;
                            case "7":
                                Console.WriteLine("7.Script Resume from Next Frame\n");
                                Script_Commands.ScriptResumeScriptExecFromNextFrame();
                                break;
                            case "8":
                                Console.WriteLine("8. Script Read Transfer/Script Memory\n");
                                Console.WriteLine("Please enter the memory Type\n1.Script Memory \n2.Transfer Memory \n");
                                // memorytype, memoryOffset and no_of_bytes are reused from earlier
                                // declarations, because this switch shares one scope. This prompt
                                // offers only types 1 and 2.
                                memorytype = Console.ReadLine();
                                Console.WriteLine("Please enter the memory Off set");
                                memoryOffset = Console.ReadLine();
                                Console.WriteLine("Please enter Number of Bytes to Read");
                                no_of_bytes = Console.ReadLine();
                                Console.WriteLine("Please enter the Read timeout value in ms");
                                string timeout=Console.ReadLine();
                                // Four decimal values are passed in order: memory type, offset,
                                // byte count and timeout in milliseconds.
                                Script_Commands.ScriptReadBuffer(int.Parse(memorytype), int.Parse(memoryOffset), int.Parse(no_of_bytes),int.Parse(timeout));
                                break;
                            case "9":
                                Console.WriteLine("9. Initiate Read Receive FIFO\n");
                                Console.WriteLine("Please enter Number of Bytes to Read");
                                no_of_bytes = Console.ReadLine();
                                // The byte count is decimal. The data itself is fetched later with
                                // options 10 and 11, which read from the receive FIFO read buffer.
                                Script_Commands.ScriptInitiateReadReceiveFIFO(int.Parse(no_of_bytes));
                                break;
                            case "10":
                                Console.WriteLine("10. Read Number of Bytes in Read Buffer of Receive FIFO\n");
                                Script_Commands.ScriptGetNumberOfBytesInReceiveFIFOReadBuffer();
                                break;
                            case "11":
                                Console.WriteLine("11. Script Read Receive FIFO Buffer Data\n");
                                Console.WriteLine("Please enter Number of Bytes to Read");
                                no_of_bytes = Console.ReadLine();
                                Script_Commands.ScriptGetDataReadFromReceiveFIFO(int.Parse(no_of_bytes));
                                break;
                            case "12":
                                Console.WriteLine("12. Initialize Read Buffer index for Reading Receive FIFO\n");
                                Script_Commands.ScriptClearReceiveFIFOReadBuffer();
                                break;
                            case "13":
                                Console.WriteLine("13. Set Maximum Read Buffer Size for Receive FIFO Data\n");
                                Console.WriteLine("Please enter Number of Bytes for Read Receive FIFO Buffer");
                                no_of_bytes = Console.ReadLine();
                                // Sets the size that option 11 reads from. The count is decimal
                                // bytes with no bound checked here.
                                Script_Commands.ScriptSetMaxSizeReceiveFIFOReadBuffer(int.Parse(no_of_bytes));
                                break;
                            case "14":
                                Console.WriteLine("14. Reset Script Buffer\n");
                                Console.WriteLine("Please enter the memory Type\n1.Script Memory \n2.Transfer Memory \n3.RX FIFO Memory \n4.All Memory \n");
                                memorytype = Console.ReadLine();
                                // Type 4 asks for all memories to be reset, as the prompt lists.
                                // The number is passed unchanged.
                                Script_Commands.ScriptResetBuffer(int.Parse(memorytype));
                                break;
                            case "15":
                                Console.WriteLine("15. Set Script Buffer size\n");
                                Console.WriteLine("Please enter Script memory size in bytes");
                                string SSize = Console.ReadLine();
                                Console.WriteLine("Please enter Transfer memory size in bytes");
                                string TSize = Console.ReadLine();
                                Console.WriteLine("Please enter Receive memory size in bytes");
                                string RSize = Console.ReadLine();                                
                                // The three sizes are decimal byte counts, passed in the order
                                // script, transfer, receive.
                                Script_Commands.ScriptSetBufferSize(int.Parse(SSize), int.Parse(TSize),int.Parse(RSize));
                                break;
                            case "16":
                                Console.WriteLine("16. Get Script Buffer size\n");
                                Script_Commands.ScriptGetBufferSize();
                                break;
                            case "17":
                                Console.WriteLine("17.Back to Commands menu\n");
                                Mssgloop4 = false;
                                break;
                            default:
                                Console.WriteLine("Please enter a valid option");
                                break;

                        }
                    }
                    // loop 5: I2C commands
                    while (Mssgloop5)
                    {
                        // Plain I2C submenu. Option 4 returns to the command-type menu.
                        Console.WriteLine("\nPlease select the number and press enter to perform the operation \n");
                        Console.WriteLine("1.I2C Write\n2.I2C Read\n3.I2C Write Read\n4.Back to Commands menu\n");
                        command1 = Console.ReadLine();
                        switch (command1)
                        {
                            case "1":
                                Console.WriteLine("1.I2C Write\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr= Console.ReadLine();
                                Console.WriteLine("Please enter the Number of Bytes...");
                                no_of_bytes= Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                block_data= Console.ReadLine();
                                // Unlike the SMBus block write, the hex text is turned into a byte
                                // array by BitUtils.Parse_Hex_Bytes before the call. The typed
                                // decimal count travels alongside it.
                                I2C_Commands.I2CWrite(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), BitUtils.Parse_Hex_Bytes(block_data, false, false), int.Parse(no_of_bytes));
                                break;
                            case "2":
                                Console.WriteLine("2.I2C Read\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the Number of Read Bytes...");
                                // The count is decimal, as in the other menus, so no "0x" prompt
                                // is printed. For example, typing 10 reads ten bytes.
                                no_of_bytes = Console.ReadLine();
                                // The bytes read come back through sl_buff, the array shared with
                                // the SMBus block read.
                                I2C_Commands.I2CRead(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(no_of_bytes),out sl_buff);
                                break;
                            case "3":
                                Console.WriteLine("3.I2C Write Read\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the Number of Write Bytes...");
                                no_of_bytes = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                block_data = Console.ReadLine();                                
                                Console.WriteLine("Please enter the Number Of Read Bytes...");
                                string no_of_r_bytes = Console.ReadLine();
                                // The write bytes are converted as in option 1. The write count
                                // and the read count are separate decimal entries, and the read
                                // data comes back through sl_buff.
                                I2C_Commands.I2CWriteRead(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), BitUtils.Parse_Hex_Bytes(block_data, false, false), int.Parse(no_of_bytes), int.Parse(no_of_r_bytes),out sl_buff);
                                break;
                            case "4":
                                Console.WriteLine("4.Back to Commands menu\n");
                                Mssgloop5 = false;
                                break;
                            default:
                                Console.WriteLine("Please enter a valid option");
                                break;
                        }
                    }
                    // loop 6: Burst I2C command
                    while (Mssgloop6)
                    {
                        // Burst I2C submenu. Option 4 returns to the command-type menu.
                        Console.WriteLine("\nPlease select the number and press enter to perform the operation \n");
                        Console.WriteLine("1.Burst I2C Write\n2.Burst I2C Read\n3.Burst I2C Write Read\n4.Back to Commands menu\n");
                        command1 = Console.ReadLine();
                        switch (command1)
                        {
                            case "1":
                                Console.WriteLine("1.Burst I2C Write\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the Number of Bytes...");
                                no_of_bytes = Console.ReadLine();
                                Console.WriteLine("Please enter the Transfer Chunk...");
                                string transferchunk = Console.ReadLine();
                                Console.WriteLine("Please enter the Inter Transfer Delay in us...(2 bytes)");
                                string delay_us = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                block_data = Console.ReadLine();
                                // The chunk size and delay are decimal, and the data stays a hex
                                // string that goes to BurstI2CWrite as typed. The 2-byte limit in
                                // the prompt (0 to 65535) is not checked here.
                                BurstI2C_Commands.BurstI2CWrite(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(transferchunk), int.Parse(delay_us), block_data, int.Parse(no_of_bytes));
                                break;
                            case "2":
                                Console.WriteLine("2.Burst I2C Read\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the Receive Chunk...");
                                string recchunk = Console.ReadLine();
                                Console.WriteLine("Please enter the Receive Iteration Count...");
                                string recite = Console.ReadLine();
                                Console.WriteLine("Please enter the Inter Transfer Delay in us...(2 bytes)");
                                // This reuses delay_us from case 1 and declares recchunk and
                                // recite here. Case 3 then reuses all of them from the same switch
                                // scope.
                                delay_us = Console.ReadLine();
                                BurstI2C_Commands.BurstI2CRead(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(recchunk), int.Parse(recite), int.Parse(delay_us));
                                break;
                            case "3":
                                Console.WriteLine("3.Burst I2C Write Read\n");
                                Console.WriteLine("Please enter the slave address...");
                                Console.Write("0x");
                                sl_addr = Console.ReadLine();
                                Console.WriteLine("Please enter the Number of Write Bytes...");
                                no_of_bytes = Console.ReadLine();
                                Console.WriteLine("Please enter the data...");
                                Console.Write("0x");
                                block_data = Console.ReadLine();
                                Console.WriteLine("Please enter the Transfer Chunk...");
                                transferchunk = Console.ReadLine();
                                Console.WriteLine("Please enter the Receive Chunk...");
                                recchunk = Console.ReadLine();
                                Console.WriteLine("Please enter the Receive Iteration Count...");
                                recite = Console.ReadLine();
                                Console.WriteLine("Please enter the Inter Transfer Delay in us...(2 bytes)");
                                delay_us = Console.ReadLine();
                                // The argument order differs from the prompt order: address,
                                // transfer chunk, receive chunk, iteration count and delay come
                                // first, and the hex data string and its byte count come last.
                                BurstI2C_Commands.BurstI2CWriteRead(int.Parse(sl_addr, System.Globalization.NumberStyles.HexNumber), int.Parse(transferchunk),int.Parse(recchunk), int.Parse(recite),int.Parse(delay_us), block_data, int.Parse(no_of_bytes));
                                break;
                            case "4":
                                Console.WriteLine("4.Back to Commands menu\n");
                                Mssgloop6 = false;
                                break;
                            default:
                                Console.WriteLine("Please enter a valid option");
                                break;
                        }
                    }
                    // loop 7: I2C bus monitor commands
                    while (Mssgloop7)
                    {
                        // Bus monitor submenu. Starting and stopping are separate choices, and
                        // option 3 returns to the command-type menu.
                        Console.WriteLine("\nPlease select the number and press enter to perform the operation \n");
                        Console.WriteLine("1.Start I2C Bus Monitor\n2.Stop I2C Bus Monitor\n3.Back to Commands menu\n");
                        command1 = Console.ReadLine();
                        switch (command1)
                        {
                            case "1":
                                Console.WriteLine("1.Start I2C Bus Monitor");
                                Console.WriteLine("Please enter the Minimum Data available in firmware to be transferred to PC in bytes...");
                                string bytes_available = Console.ReadLine();
                                Console.WriteLine("Please enter the timeout after which data will be transferred to PC in micro seconds...");
                                string timeout_us = Console.ReadLine();
                                // Both values are decimal: a minimum byte count and a timeout in
                                // microseconds.
                                I2CBusMonitor_Commands.StartI2CBusMonitor(int.Parse(bytes_available), int.Parse(timeout_us));
                                break;
                                
                            case "2":
                                Console.WriteLine("2.Stop I2C Bus Monitor\n");
                                // Takes no input. It is the counterpart of option 1.
                                I2CBusMonitor_Commands.StopI2CBusMonitor();
                                break;
                            case "3":
                                Console.WriteLine("3.Back to Commands menu\n");
                                // The last submenu flag. After it is cleared, the Status loop
                                // prompts for a command type again unless option 8 has closed the
                                // connection.
                                Mssgloop7 = false;
                                break;
                            default:
                                Console.WriteLine("Please enter a valid option");
                                break;
                        }
                    }
                }
            }
        }
    }
}
