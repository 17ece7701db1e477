/*
 * Holds one SMBus or I2C transaction, or a timed pause, as data and runs it against an
 * SMBusAdapter. A command is built with its adapter, target address, request ID, command code and
 * payload. Execute then switches on the ID, calls the matching adapter method and keeps any bytes
 * read back in Read_Data. ID_Display, ToString and USB2GPIO_ID derive text and a byte code from
 * the same ID, and Clone copies a command so the copy has its own payload buffer.
 * SMBusI2CCommandList groups commands in a serializable list.
 */
namespace CALTERIX.SAA
{
  using System;
  using System.Threading;

  [Serializable()]
  public class SMBusI2CCommand
  {
    /// <summary>
    /// Target device address, passed as the first argument of every adapter call that Execute
    /// makes.
    /// </summary>
    public byte Address;
    
    /// <summary>
    /// Command code sent along with the address; ReceiveByte is the only handled request that does
    /// not pass it to the adapter.
    /// </summary>
    public byte Code;

    /// <summary>
    /// Length of Data, or 0 when Data is null; ToString shows it as the byte count for I2C reads.
    /// </summary>
    public int Num_Bytes { get { if (Data != null) 
                                   return Data.Length; 
                                 else 
                                   return 0; 
                               } 
                         }

    /// <summary>
    /// Decides which adapter call Execute makes and what text ToString and ID_Display produce.
    /// </summary>
    public SMBusAdapter.SAARequestID ID;

    /// <summary>
    /// Pause length in milliseconds; Execute and ToString read it only when ID is NotACommand.
    /// </summary>
    public int Delay_Time;

    /// <summary>
    /// Payload for writes; for I2CRead its length sets how many bytes are read. Execute checks a
    /// minimum length per request type before it sends anything.
    /// </summary>
    public byte[]    Data;

    /// <summary>
    /// Shared by reference with clones; Execute needs it to be non-null and online for every
    /// request except a pause.
    /// </summary>
    public SMBusAdapter Adapter;

    /// <summary>
    /// True for the request IDs tested below; ToString uses it to leave the payload out of the text
    /// for these reads.
    /// </summary>
    public bool Is_Read_Command { get 
                                  { 
                                    return (ID == SMBusAdapter.SAARequestID.Read32      || 
                                            ID == SMBusAdapter.SAARequestID.Read64      || 
                                            ID == SMBusAdapter.SAARequestID.Read64      || 
                                            ID == SMBusAdapter.SAARequestID.ReadWord    ||
                                            ID == SMBusAdapter.SAARequestID.BlockRead   ||
                                            ID == SMBusAdapter.SAARequestID.ReceiveByte ||
                                            ID == SMBusAdapter.SAARequestID.I2CRead     ||
                                            ID == SMBusAdapter.SAARequestID.I2CReadGeneric);
                                  }
                        }

    /// <summary>
    /// Filled by Execute on read-type requests. If the adapter returns a null result, the contents
    /// from an earlier run are kept. ReadWord and BlockRead store the result's Bytes value
    /// directly, while BlockProcessCall copies it.
    /// </summary>
    private byte[] _Read_Data;
    public  byte[]  Read_Data { get { return _Read_Data; } }

    /// <summary>
    /// Display name given at construction; when it is empty, ID_Display derives a name from ID.
    /// </summary>
    private string  _ID_Display = "";

    /// <summary>
    /// Byte code chosen per write request; any ID not listed gets the same code as WriteByte.
    /// </summary>
    public  byte USB2GPIO_ID { 
                              get {
                                    switch (ID)
                                    {
                                      case SMBusAdapter.SAARequestID.WriteByte:  return 0x0A;
                                      case SMBusAdapter.SAARequestID.WriteWord:  return 0x0C;
                                      case SMBusAdapter.SAARequestID.BlockWrite: return 0x12;
                                      default: return 0x0A;
                                    }
                                  }
                           }

    /// <summary>
    /// Used by Clone, which sets the fields afterwards; Adapter stays null and ID keeps its default
    /// enum value.
    /// </summary>
    public SMBusI2CCommand() { }
    /// <summary>
    /// Builds a bus command. display may be left empty so that ID_Display falls back to a name
    /// taken from id. Data is stored by reference, so later changes to the caller's array show up
    /// in this command.
    /// </summary>
    public SMBusI2CCommand( SMBusAdapter adapter,
                            byte                  addr, 
                            SMBusAdapter.SAARequestID           id, 
                            byte                  code, 
                            byte[]    data,
                            string                display="")
    {
      Adapter     = adapter;
      Address     = addr;
      ID          = id;
      Code        = code;
      Data        = data;
      _ID_Display = display;
    }

    /// <summary>
    /// Builds a pause. No adapter is needed, because Execute skips the adapter check for
    /// NotACommand.
    /// </summary>
    public SMBusI2CCommand(int delay_time)
    {
      _ID_Display = "Pause";
      Delay_Time  = delay_time;
      ID          = SMBusAdapter.SAARequestID.NotACommand;
    }

    /// <summary>
    /// An explicit display name wins. Otherwise NotACommand shows as Pause, I2CWriteGeneric as
    /// I2CWrite, and any other ID by its enum name.
    /// </summary>
    public string ID_Display { get { if (!String.IsNullOrEmpty(_ID_Display)) return _ID_Display;
                                     switch (ID)
                                     {
                                       case SMBusAdapter.SAARequestID.NotACommand:      return "Pause";
                                       case SMBusAdapter.SAARequestID.I2CWriteGeneric:  return "I2CWrite";
                                       default:                                         return ID.ToString(); 
                                     }
                                   }
                             }

    /// <summary>
    /// Runs the command once and returns the adapter's status. The result stays SAAStatus.None when
    /// the matched case makes no call, when SendByte finds the adapter not attached, or when a read
    /// returns a null result.
    /// </summary>
    public SAAStatus Execute()
    {
      SAAStatus result = SAAStatus.None;
      // Checked before the switch, so a bus request with no online adapter fails with an exception
      // instead of a status; a pause passes whatever the adapter is.
      if ((Adapter == null || Adapter.Is_Offline) && ID != SMBusAdapter.SAARequestID.NotACommand) 
        throw new Exception("No adapter found or adapter is disconnected");

      switch (ID)
      {
        case   SMBusAdapter.SAARequestID.NotACommand:
                                                         // Blocks the calling thread for Delay_Time ms. 0
                                                         // only gives up the rest of the time slice, and a
                                                         // negative value other than -1 makes Thread.Sleep
                                                         // throw.
                                                         Thread.Sleep(Delay_Time);
                                                         result = SAAStatus.Success;
        break;

        case    SMBusAdapter.SAARequestID.SendByte:
                                                         // Sends only when the adapter reports itself
                                                         // attached; otherwise the result stays None and
                                                         // nothing is thrown.
                                                         if (Adapter != null && Adapter.Is_Attached) 
                                                           result = Adapter.Send_Byte(Address,Code);
        break;

        case    SMBusAdapter.SAARequestID.WriteByte:  
                                                         // Needs at least one byte; only Data[0] is sent and
                                                         // any further bytes are ignored.
                                                         if (Data == null || Data.Length < 1) 
                                                           throw new Exception("WriteByte: data is null");
                                                         result = Adapter.Write_Byte(Address,
                                                                                     Code, 
                                                                                     Data[0]);
        break;

        case   SMBusAdapter.SAARequestID.WriteWord:  
                                                         // Needs at least two bytes. Data[0] and Data[1] go
                                                         // to Write_Word in that order, and bytes past the
                                                         // second are ignored.
                                                         if (Data == null || Data.Length < 2) 
                                                           throw new Exception("WriteWord: data is not in the correct format, expect 2 bytes of data");
                                                         result = Adapter.Write_Word(Address,
                                                                                     Code, 
                                                                                     Data[0], 
                                                                                     Data[1]);
        break;

        case    SMBusAdapter.SAARequestID.BlockWrite:  
                                                         // Sends the whole Data array; an empty array is
                                                         // rejected here.
                                                         if (Data == null || Data.Length < 1) 
                                                           throw new Exception("WriteBlock: data is null");
                                                         result = Adapter.Write_Block   (Address,
                                                                                         Code, 
                                                                                         Data);
        break;

        case   SMBusAdapter.SAARequestID.BlockProcessCall:  
                                                         if (Data == null || Data.Length < 1) 
                                                           throw new Exception("BlockProcessCall: data is null");
                                                         BlockEncodedResult bbrpc_result = Adapter.Block_Write_Block_Read_Process_Call(Address,
                                                                                                                                       Code, 
                                                                                                                                       Data);
                                                         // A null result leaves the status at None and keeps
                                                         // Read_Data from an earlier run.
                                                         if (bbrpc_result != null)
                                                         {
                                                           result = bbrpc_result.SAA_Status;
                                                           if (bbrpc_result.Data != null && bbrpc_result.Data.Bytes != null)
                                                           {
                                                             // Copies into a fresh array so Read_Data does not
                                                             // share the result's buffer.
                                                             _Read_Data = new byte[bbrpc_result.Data.Bytes.Length];
                                                             Buffer.BlockCopy(bbrpc_result.Data.Bytes,0,_Read_Data,0,bbrpc_result.Data.Bytes.Length);
                                                           }
                                                         }
        break;

        case    SMBusAdapter.SAARequestID.ReceiveByte:  
                                                         // Receive_Byte takes only the address; the single
                                                         // byte returned becomes a one-element Read_Data.
                                                         ByteEncodedResult receive_byte_result = Adapter.Receive_Byte(Address);
                                                         if (receive_byte_result != null)
                                                         {
                                                           result = receive_byte_result.SAA_Status;
                                                           _Read_Data = new byte[] {receive_byte_result.Byte};
                                                         }
        break;

        case    SMBusAdapter.SAARequestID.ReadByte:  
                                                         ByteEncodedResult read_result_byte = Adapter.Read_Byte(Address, Code);
                                                         if (read_result_byte != null)
                                                         {
                                                           result = read_result_byte.SAA_Status;
                                                           _Read_Data = new byte[] {read_result_byte.Byte};
                                                         }
        break;

        case   SMBusAdapter.SAARequestID.ReadWord:  
                                                         WordEncodedResult read_result_word = Adapter.Read_Word(Address, Code);
                                                         if (read_result_word != null)
                                                         {
                                                           result = read_result_word.SAA_Status;
                                                           _Read_Data = read_result_word.Bytes;
                                                         }
        break;

        case    SMBusAdapter.SAARequestID.BlockRead:  
                                                         BlockEncodedResult read_result = Adapter.Read_Block(Address, Code);
                                                         if (read_result != null)
                                                         {
                                                           result = read_result.SAA_Status;
                                                           _Read_Data = read_result.Bytes;
                                                         }
        break;

        case   SMBusAdapter.SAARequestID.I2CWrite:  
                                                         // Unlike the SMBus writes above, Data is passed on
                                                         // without a null or length check.
                                                         result = Adapter.I2C_Write  (Address,
                                                                                      Code, 
                                                                                      Data);
        break;

        case   SMBusAdapter.SAARequestID.I2CRead:  
                                                         // The byte count is Data.Length, or 1 when Data is
                                                         // null; for example, Data = new byte[4] asks for
                                                         // four bytes. The adapter writes the bytes it reads
                                                         // straight into _Read_Data through the out argument.
                                                         result = Adapter.I2C_Read   (Address,
                                                                                      Code, 
                                                                                      (Data!=null)?Data.Length:1,
                                                                                      out _Read_Data);
        break;

        // stub out other commands
        case    SMBusAdapter.SAARequestID.ProcessCall:
        break;
        case    SMBusAdapter.SAARequestID.GroupCommand:
        break;
        case    SMBusAdapter.SAARequestID.SetControl:
        break;
        case    SMBusAdapter.SAARequestID.SetReset:
        break;
        case    SMBusAdapter.SAARequestID.SetWriteProtect:
        break;
        case    SMBusAdapter.SAARequestID.PollPmbusSignalLines:
        break;
        case    SMBusAdapter.SAARequestID.PollSMBusAlertLine:
        break;
        case    SMBusAdapter.SAARequestID.SetPecMode:
        break;
        case    SMBusAdapter.SAARequestID.BlockWrite96:
        break;
        case    SMBusAdapter.SAARequestID.BlockRead96:
        break;
      }
      // IDs with no case, such as I2CWriteGeneric or I2CReadGeneric, reach this point with None.
      return result;
    }

    /// <summary>
    /// Builds a one-line summary. Pauses show name and delay, I2C reads add the byte count, other
    /// reads leave out the payload, and writes append Data in hex.
    /// </summary>
    public override string ToString()
    {
      string ret = "";
      if (ID == SMBusAdapter.SAARequestID.NotACommand)
      {
        ret = StringUtils.Format("{} {} ms", 
                                              ID_Display, 
                                              Delay_Time);
      }
      else
      {
        if (ID == SMBusAdapter.SAARequestID.I2CRead || ID == SMBusAdapter.SAARequestID.I2CReadGeneric)
        {
          ret = StringUtils.Format("Address = {:X2}h; {}; Code = {:X2}h; Num Bytes = {};", 
                                                Address, 
                                                ID_Display, 
                                                Code, 
                                                Num_Bytes);
        }
        else if (Is_Read_Command)
        {
          ret = StringUtils.Format("Address = {:X2}h; {}; Code = {:X2}h;", 
                                                Address, 
                                                ID_Display, 
                                                Code);
        }
        else 
        {
          ret =  StringUtils.Format("Address = {:X2}h; {}; Code = {:X2}h; ", 
                                                Address, 
                                                ID_Display, 
                                                Code);
          // With null Data the text ends after the code.
          if (Data != null) ret += BitUtils.Format_Hex(Data);
        }
      }
      return ret;
    }

    /// <summary>
    /// Data gets its own buffer, but Adapter is shared and Read_Data is not carried over.
    /// </summary>
    public SMBusI2CCommand Clone()
    {
      SMBusI2CCommand clone = new SMBusI2CCommand();
      clone.Address         = Address;
      clone.Code            = Code;
      clone.ID              = ID;
      clone.Delay_Time      = Delay_Time;
      clone.Adapter         = Adapter;
      // Copies the resolved ID_Display rather than the raw field, so the name is frozen. A
      // ReadWord command built without a display name gives a clone that stores ReadWord, and the
      // clone keeps showing ReadWord even if its ID is later changed.
      clone._ID_Display     = ID_Display;

      if (Data == null)
        clone.Data = null;
      else
      {
        clone.Data = new byte[Data.Length];
        Buffer.BlockCopy(Data,0,clone.Data,0,Data.Length);
      }
      return clone;
    }
  }

  /// <summary>
  /// Serializable list of commands that adds nothing to its base except a constructor.
  /// </summary>
  [Serializable()]
  public class SMBusI2CCommandList : TIList<SMBusI2CCommand>
  {
    public SMBusI2CCommandList() : base()
    {
    }
  }
}
