/*
 * Exposes the process-wide SMBusAdapter layer to COM clients through an instance class that keeps
 * almost no adapter state of its own. Each public method picks an adapter by its 1-based number
 * through Adapter() and forwards the call. Status-only returns are wrapped in AdapterResult, while
 * read results pass straight through. The constructor hooks the static SMBusAdapter events and
 * re-raises them as COM-visible argument objects. Dispose unhooks them and, through a static
 * live-instance count, calls Undiscover only for the last instance. Because the adapter list, the
 * error mode and the locks all sit on SMBusAdapter, every instance reads and changes the same
 * state.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;


namespace CALTERIX.SAA {
	/// <summary>
	/// <para>This is a COM interface.  See 
	/// <see cref="ITIBusAdapters"/>
	/// for specifics.</para>
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("29014398-8143-4e1e-ADB0-85B6C07F7162")]
	[ComVisible(true)]
	[ComSourceInterfaces(typeof(ITIBusAdaptersEvents))]
	public class TIBusAdapters : ITIBusAdapters, IDisposable {
		#region Events

			#region Public Events

				#region USBDetached

					/// <summary>
					/// Events use a single-argument delegate instead of sender plus args. Every
					/// argument class below derives from AdapterEventArgs and carries the number of
					/// the adapter the event came from.
					/// </summary>
					public delegate void USBDetachedEventHandler(USBDetachedEventArgs e);

					[ComVisible(true)]
					[Guid("b7d23d9e-b317-4d20-b65c-db8bddcb3ca3")]
					[ClassInterface(ClassInterfaceType.AutoDual)]
					public class USBDetachedEventArgs : AdapterEventArgs {


						/// <summary>
						/// Example: adapter number 3 gives "USB #3 serial adapter detached".
						/// </summary>
						public string Message {
							get {
								return "USB #" + Adapter_Number.ToString() + " serial adapter detached";
							}
						}


						/// <summary>
						/// Also takes the raising TIBusAdapters, so that instance's GUID travels
						/// with the event in Adapters_GUID.
						/// </summary>
						public USBDetachedEventArgs(TIBusAdapters adapters, SMBusAdapter.USBDetachedEventArgs e) : base() {
							_Adapter_Number = e.Adapter.Number;
							base.Adapters_GUID = adapters.GUID;
						}
					}

					public event USBDetachedEventHandler USBDetached;

				#endregion


				#region USBReattached

					public delegate void USBReattachedEventHandler(USBReattachedEventArgs e);

					[ComVisible(true)]
					[Guid("e118f4fa-b0f0-4c7e-abe4-eef6fc31ac7a")]
					[ClassInterface(ClassInterfaceType.AutoDual)]
					public class USBReattachedEventArgs : AdapterEventArgs {


						public string Message {
							get {
								return "USB #" + Adapter_Number.ToString() + " serial adapter re-attached";
							}
						}


						public USBReattachedEventArgs(SMBusAdapter.USBReattachedEventArgs e) {
							_Adapter_Number = e.Adapter.Number;
						}
					}

					public event USBReattachedEventHandler USBReattached;

				#endregion


				#region ControlLineUpdated

					public delegate void ControlLineUpdatedEventHandler(ControlLineUpdatedEventArgs e);

					[ComVisible(true)]
					[Guid("b75a00a4-64b1-40a3-ada0-743b0e943f5c")]
					[ClassInterface(ClassInterfaceType.AutoDual)]
					public class ControlLineUpdatedEventArgs : SignalLineUpdatedEventArgs {

						/// <summary>
						/// Copied as-is from the underlying event's line number in the constructor.
						/// </summary>
						public int Line;


						public string Message {
							get {
								return "USB #" + Adapter_Number.ToString() + " CONTROL" + Line.ToString() + " now " + Value.ToString();
							}
						}


						public ControlLineUpdatedEventArgs(SMBusAdapter.ControlLineUpdatedEventArgs e) : base() {
							_Adapter_Number = e.Adapter.Number;
							Line = e.Line;
							Value = e.Value;
						}
					}

					public event ControlLineUpdatedEventHandler ControlLineUpdated;

				#endregion


				#region SMBusAlertLineUpdated

					public delegate void SMBusAlertLineUpdatedEventHandler(SMBusAlertLineUpdatedEventArgs e);

					[ComVisible(true)]
					[Guid("d2ef6401-3bc3-4413-98f4-37a780d0a61a")]
					[ClassInterface(ClassInterfaceType.AutoDual)]
					public class SMBusAlertLineUpdatedEventArgs : SignalLineUpdatedEventArgs {


						public string Message {
							get {
								return "USB #" + Adapter_Number.ToString() + " SMBALERT# now " + Value.ToString();
							}
						}


						public SMBusAlertLineUpdatedEventArgs(SMBusAdapter.SMBusAlertLineUpdatedEventArgs e) : base() {
							_Adapter_Number = e.Adapter.Number;
							Value = e.Value;
						}
					}

					public event SMBusAlertLineUpdatedEventHandler SMBusAlertLineUpdated;

				#endregion


				#region Warning

					public delegate void WarningEventHandler(WarningEventArgs e);

					[ComVisible(true)]
					[Guid("4deec993-34b8-40fe-bb4a-b23fc34e337b")]
					[ClassInterface(ClassInterfaceType.AutoDual)]
					public class WarningEventArgs : AdapterEventArgs {

						/// <summary>
						/// Both fields are copied once in the constructor and are exposed to
						/// clients only through getters.
						/// </summary>
						private string _Message;
						private SMBusAdapter.WarningType _Warning_Type;


						public string Message {
							get {
								return _Message;
							}
						}


						public SMBusAdapter.WarningType Warning_Type {
							get {
								return _Warning_Type;
							}
						}


						public WarningEventArgs(SMBusAdapter.WarningEventArgs e) : base() {
							_Warning_Type = e.Warning_Type;
							_Message = e.Message;
							_Adapter_Number = e.Adapter.Number;
						}
					}

					public event WarningEventHandler Warning;

				#endregion


				#region RequestComplete

					public delegate void RequestCompleteEventHandler(RequestCompleteEventArgs e);

					[ComVisible(true)]
					[Guid("8a49e3e0-afea-4641-9d9d-9b306c3586b5")]
					[ClassInterface(ClassInterfaceType.AutoDual)]
					public class RequestCompleteEventArgs : AdapterEventArgs {

						/// <summary>
						/// A snapshot of the underlying request result, filled once in the
						/// constructor and exposed only through getters.
						/// </summary>
						private SMBusAdapter.SAARequestID _Request;
						private bool _Is_SAA_Settings_Request;
						private byte _SMBus_Address;
						private byte _SMBus_Command;
						private byte[] _SMBus_Data;
						private SAAStatus _Status;
						private bool _Is_Success;
						private string _Received;
						private string _Status_String;
						private string _Message;


						public SMBusAdapter.SAARequestID Request {
							get {
								return _Request;
							}
						}


						public bool Is_SAA_Settings_Request {
							get {
								return _Is_SAA_Settings_Request;
							}
						}


						public byte SMBus_Address {
							get {
								return _SMBus_Address;
							}
						}


						public byte SMBus_Command {
							get {
								return _SMBus_Command;
							}
						}


						public byte[] SMBus_Data {
							get {
								return _SMBus_Data;
							}
						}


						public SAAStatus Status {
							get {
								return _Status;
							}
						}


						public bool Is_Success {
							get {
								return _Is_Success;
							}
						}


						public string Received {
							get {
								return _Received;
							}
						}


						public string Status_String {
							get {
								return _Status_String;
							}
						}


						public string Message {
							get {
								return _Message;
							}
						}


						public RequestCompleteEventArgs(SMBusAdapter.RequestCompleteEventArgs e) {
							_Is_SAA_Settings_Request = e.Is_SAA_Settings_Request;
							_Is_Success = e.Is_Success;
							_Status_String = e.Status_String;
							_Message = e.Message;
							_Received = e.Received;
							_Request = e.Request;
							// The source address and command are nullable. Absent values are
							// reported as 0xFF, so COM clients always get a plain byte.
							_SMBus_Address = e.SMBus_Address ?? 0xFF;
							_SMBus_Command = e.SMBus_Command ?? 0xFF;
							// Only the array reference is stored, not a clone, so these args and
							// the underlying event share the same bytes.
							_SMBus_Data = e.SMBus_Data;
							_Status = e.Status;
							_Status_String = e.Status_String;
							_Adapter_Number = e.Adapter.Number;
						}
					}

					public event RequestCompleteEventHandler RequestComplete;

				#endregion

			#endregion

		#endregion
		#region Properties

			/// <summary>
			/// Reads the static adapter list on SMBusAdapter, which every instance shares.
			/// </summary>
			public int Num_Adapters {
				get {
					return SMBusAdapter.Adapters.Count;
				}
			}


			/// <summary>
			/// A fresh value per instance, set in the constructor and never changed afterward. It
			/// is handed to detach events.
			/// </summary>
			private string _GUID;

			/// <summary>
			/// Static, so it counts live instances across the process. It is changed only through
			/// Interlocked, so constructors and Dispose running on different threads keep it exact.
			/// </summary>
			private static int _Live_Instances;
			/// <summary>
			/// Guards Dispose, so an instance lowers the live count at most once.
			/// </summary>
			private bool _Disposed;

			public string GUID {
				get {
					return _GUID;
				}
			}


			/// <summary>
			/// A static setting on SMBusAdapter: setting it through any instance changes it for all
			/// of them.
			/// </summary>
			public bool Exceptions_On_Error {
				get {
					return SMBusAdapter.Exceptions_On_Error;
				}

				set {
					SMBusAdapter.Exceptions_On_Error = value;
				}
			}

		#endregion
		#region Constructors

			/// <summary>
			/// Gives the instance its GUID, counts it as live, then attaches its handlers to the
			/// static SMBusAdapter events. Those static events hold a reference to this object
			/// until Dispose removes the handlers, so an undisposed instance stays reachable.
			/// </summary>
			public TIBusAdapters() : base() {
				_GUID = Guid.NewGuid().ToString();
				Interlocked.Increment(ref _Live_Instances);

				SMBusAdapter.ControlLineUpdated += SMBusAdapter_ControlLineUpdated;
				SMBusAdapter.RequestComplete += SMBusAdapter_RequestComplete;
				SMBusAdapter.Warning += SMBusAdapter_Warning;
				SMBusAdapter.USBDetached += SMBusAdapter_USBDetached;
				SMBusAdapter.USBReattached += SMBusAdapter_USBReattached;
				SMBusAdapter.SMBusAlertLineUpdated += SMBusAdapter_SMBusAlertLineUpdated;
			}

		#endregion
		#region Event Proxies

			/// <summary>
			/// Each proxy wraps the SMBusAdapter argument in a COM-visible copy. When no one is
			/// subscribed, the null-conditional call is skipped and its argument is never
			/// evaluated, so no wrapper is built.
			/// </summary>
			private void SMBusAdapter_RequestComplete(Object sender, SMBusAdapter.RequestCompleteEventArgs e) {
				RequestComplete?.Invoke(new RequestCompleteEventArgs(e));
			}


			private void SMBusAdapter_ControlLineUpdated(Object sender, SMBusAdapter.ControlLineUpdatedEventArgs e) {
				ControlLineUpdated?.Invoke(new ControlLineUpdatedEventArgs(e));
			}


			private void SMBusAdapter_USBReattached(Object sender, SMBusAdapter.USBReattachedEventArgs e) {
				USBReattached?.Invoke(new USBReattachedEventArgs(e));
			}


			private void SMBusAdapter_USBDetached(Object sender, SMBusAdapter.USBDetachedEventArgs e) {
				// Passes this, so the detach args can carry this instance's GUID.
				USBDetached?.Invoke(new USBDetachedEventArgs(this, e));
			}


			private void SMBusAdapter_Warning(Object sender, SMBusAdapter.WarningEventArgs e) {
				Warning?.Invoke(new WarningEventArgs(e));
			}


			private void SMBusAdapter_SMBusAlertLineUpdated(Object sender, SMBusAdapter.SMBusAlertLineUpdatedEventArgs e) {
				SMBusAlertLineUpdated?.Invoke(new SMBusAlertLineUpdatedEventArgs(e));
			}

		#endregion
		#region Private Methods

			/// <summary>
			/// Maps the 1-based number COM clients use onto the 0-based static list. For example,
			/// with 3 adapters, 1 returns Adapters[0] and 3 returns Adapters[2], while 0 or 4
			/// throws before any adapter method runs.
			/// </summary>
			private SMBusAdapter Adapter(int adapter_num) {

				if (adapter_num <= 0) {
					throw new Exception("adapter numering starts at 1");
				}

				if (adapter_num > Num_Adapters) {
					throw new TIException("adapter #{} was not found; Discover() found {} adapters on this PC", adapter_num, Num_Adapters);
				}

				return SMBusAdapter.Adapters[adapter_num - 1];
			}

		#endregion
		#region Publics

			#region Public Methods

				/// <summary>
				/// Goes straight to the static SMBusAdapter and returns its count unchanged. No
				/// state on this instance is involved.
				/// </summary>
				public int Discover() {
					return SMBusAdapter.Discover();
				}


				public bool Is_Attached(int adapter_num) {
					return Adapter(adapter_num).Is_Attached;
				}

				public Version Version(int adapter_num) {
					return Adapter(adapter_num).Version;
				}


				/// <summary>
				/// The non-nullable code converts implicitly to SAAStatus?, so the null branch of
				/// SAA.Status never applies on this path.
				/// </summary>
				public string Status_String(SAAStatus status_code) {
					return CALTERIX.SAA.SAA.Status(status_code);
				}


				/// <summary>
				/// Read results come back from the adapter object unchanged. The write methods
				/// below instead wrap the returned status in a new AdapterResult.
				/// </summary>
				public IReadByteResult Read_Byte(int adapter_num, byte addr, byte cmd_code) {
					return Adapter(adapter_num).Read_Byte(addr, cmd_code);
				}


				public IReadWordResult Read_Word(int adapter_num, byte addr, byte cmd_code) {
					return Adapter(adapter_num).Read_Word(addr, cmd_code);
				}


				public IReceiveByteResult Receive_Byte(int adapter_num, byte addr) {
					return Adapter(adapter_num).Receive_Byte(addr);
				}


				public IReadBlockResult Read_Block(int adapter_num, byte addr, byte cmd_code) {
					return Adapter(adapter_num).Read_Block(addr, cmd_code);
				}


				public IAdapterResult Send_Byte(int adapter_num, byte addr, byte cmd_code) {
					return new AdapterResult(Adapter(adapter_num).Send_Byte(addr, cmd_code));
				}


				public IAdapterResult Write_Byte(int adapter_num, byte addr, byte cmd_code, byte data_byte) {
					return new AdapterResult(Adapter(adapter_num).Write_Byte(addr, cmd_code, data_byte));
				}


				public IAdapterResult Write_Word(int adapter_num, byte addr, byte cmd_code, byte hi_byte, byte lo_byte) {
					return new AdapterResult(Adapter(adapter_num).Write_Word(addr, cmd_code, hi_byte, lo_byte));
				}


				/// <summary>
				/// The Write_Block overloads take a length plus an array, an array alone, or hex
				/// text. Each one only forwards, leaving parsing and length handling to
				/// SMBusAdapter.
				/// </summary>
				public IAdapterResult Write_Block(int adapter_num, byte addr, byte cmd_code, int len, byte[] data) {
					return new AdapterResult(Adapter(adapter_num).Write_Block(addr, cmd_code, len, data));
				}


				public IAdapterResult Write_Block(int adapter_num, byte addr, byte cmd_code, byte[] data) {
					return new AdapterResult(Adapter(adapter_num).Write_Block(addr, cmd_code, data));
				}


				public IAdapterResult Write_Block(int adapter_num, byte addr, byte cmd_code, string hex_bytes) {
					return new AdapterResult(Adapter(adapter_num).Write_Block(addr, cmd_code, hex_bytes));
				}

				public IAdapterResult Write_Byte(int adapter_num, byte addr, byte cmd_code, string hex_byte) {
					return new AdapterResult(Adapter(adapter_num).Write_Byte(addr, cmd_code, hex_byte));
				}


				public IAdapterResult Write_Word(int adapter_num, byte addr, byte cmd_code, string hex_word) {
					return new AdapterResult(Adapter(adapter_num).Write_Word(addr, cmd_code, hex_word));
				}


				public IAdapterResult Write_Word(int adapter_num, byte addr, byte cmd_code, byte[] word) {
					return new AdapterResult(Adapter(adapter_num).Write_Word(addr, cmd_code, word));
				}


				public IReadWordResult Process_Call(int adapter_num, byte addr, byte cmd_code, byte write_hi, byte write_lo) {
					return Adapter(adapter_num).Process_Call(addr, cmd_code, write_hi, write_lo);
				}


				public IReadBlockResult I2C_Read(int adapter_num, byte addr, byte command, int len) {
					return Adapter(adapter_num).I2C_Read(addr, command, len);
				}


				public IReadBlockResult I2C_Read_Generic(int adapter_num, int num_bytes_to_write, byte[] data_to_write, byte last_write_byte, int num_bytes_to_read) {
					return Adapter(adapter_num).I2C_Read_Generic(num_bytes_to_write, data_to_write, last_write_byte, num_bytes_to_read);
				}


				public IReadBlockResult I2C_Read_Generic_No_Restart(int adapter_num, byte address, int num_bytes_to_read) {
					return Adapter(adapter_num).I2C_Read_Generic_No_Restart(address, num_bytes_to_read);
				}


				public IAdapterResult I2C_Write(int adapter_num, byte addr, byte command, byte[] data) {
					return new AdapterResult(Adapter(adapter_num).I2C_Write(addr, command, data));
				}


				/// <summary>
				/// Note: See overloads, in the case of COM's Excel, this looks
				///       like Write_Block()
				/// </summary>
				/// <param name="adapter_num"></param>
				/// <param name="addr"></param>
				/// <param name="command"></param>
				/// <param name="len"></param>
				/// <param name="data"></param>
				/// <returns></returns>
				public IAdapterResult I2C_Write(int adapter_num, byte addr, byte command, int len, byte[] data) {
					return new AdapterResult(Adapter(adapter_num).I2C_Write(addr, command, len, data));
				}


				/// <summary>
				/// Note: See overloads, in the case of COM's Excel, this looks
				///       like Send_Byte()
				/// </summary>
				/// <param name="adapter_num"></param>
				/// <param name="data"></param>
				/// <returns></returns>
				public IAdapterResult I2C_Write_Generic(int adapter_num, params byte[] data) {
					// The params form lets .NET callers list bytes directly. COM clients reach it
					// through the explicit ref member further down.
					return new AdapterResult(Adapter(adapter_num).I2C_Write_Generic(data));
				}


				/// <summary>
				/// Note: See overloads, in the case of COM's Excel, this looks
				///       like Send_Byte()
				/// </summary>
				/// 
				/// <param name="hex_bytes">space separated list</param>
				/// <returns></returns>
				public IAdapterResult I2C_Write_Generic(int adapter_num, string hex_bytes) {
					return new AdapterResult(Adapter(adapter_num).I2C_Write_Generic(hex_bytes));
				}


				/// <summary>
				/// Note: See overloads, in the case of COM's Excel, this looks
				///       like Send_Byte()
				/// </summary>
				/// <param name="adapter_num"></param>
				/// <param name="data_len"></param>
				/// <param name="data"></param>
				/// <returns></returns>
				public IAdapterResult I2C_Write_Generic(int adapter_num, int data_len, params byte[] data) {
					return new AdapterResult(Adapter(adapter_num).I2C_Write_Generic(data_len, data));
				}


				public IReadByteResult GPIO_Read_Write(int adapter_num, byte readMask, byte writeData) {
					ByteEncodedResult r = new ByteEncodedResult();
					// The adapter writes the read byte by reference straight into r.Data.Byte, and
					// the status it returns goes into SAA_Status, so one result object carries
					// both.
					r.SAA_Status = Adapter(adapter_num).GPIO_Read_Write(readMask, writeData, ref r.Data.Byte);
					return r;
				}


				public IAdapterResult Set_Bus_Speed(int adapter_num, SMBusAdapter.BusSpeed speed) {
					return new AdapterResult(Adapter(adapter_num).Set_Bus_Speed(speed));
				}


				public IAdapterResult Set_PEC(int adapter_num, bool enabled) {
					// Only the method name differs here; the flag is passed to Set_PEC_Enabled
					// unchanged.
					return new AdapterResult(Adapter(adapter_num).Set_PEC_Enabled(enabled));
				}


				public ILogicLevelResult Get_SMBus_Alert(int adapter_num) {
					return Adapter(adapter_num).Get_SMBus_Alert();
				}


				public ILogicLevelResult Get_Control(int adapter_num, int control_line_number) {
					return Adapter(adapter_num).Get_Control(control_line_number);
				}


				public IAdapterResult Set_Control(int adapter_num, int control_line_number, LogicLevel logic_level) {
					return new AdapterResult(Adapter(adapter_num).Set_Control(control_line_number, logic_level));
				}


				public IAdapterResult Set_Pullups(int adapter_num, SMBusAdapter.PullupValues pullups) {
					return new AdapterResult(Adapter(adapter_num).Set_Pull_Ups(pullups));
				}


				/// <summary>
				/// Takes the three resistor values separately instead of one PullupValues. Both
				/// forms end in Set_Pull_Ups.
				/// </summary>
				public IAdapterResult Set_Pullups(int adapter_num, SMBusAdapter.ResistorValue data, SMBusAdapter.ResistorValue clock, SMBusAdapter.ResistorValue alert) {
					return new AdapterResult(Adapter(adapter_num).Set_Pull_Ups(data, clock, alert));
				}


				/// <summary>
				/// A static call, so its effect reaches every instance. Dispose also calls it when
				/// the live count reaches zero.
				/// </summary>
				public void Undiscover() {
					SMBusAdapter.Undiscover();
				}

			#endregion
			#region Implemented Interface
				/// <summary>
				/// The interface declares the array by ref. These explicit members pass it on by
				/// value to the public overloads. Nothing reassigns it, so the caller's reference
				/// stays as it was.
				/// </summary>
				IAdapterResult ITIBusAdapters.I2C_Write(int adapter_num, byte addr, byte command, ref byte[] data) {
					return I2C_Write(adapter_num, addr, command, data);
				}


				IAdapterResult ITIBusAdapters.I2C_Write(int adapter_num, byte addr, byte command, int len, ref byte[] data) {
					return I2C_Write(adapter_num, addr, command, len, data);
				}


				IAdapterResult ITIBusAdapters.I2C_Write_Generic(int adapter_num, ref byte[] data) {
					return I2C_Write_Generic(adapter_num, data);
				}


				IAdapterResult ITIBusAdapters.I2C_Write_Generic(int adapter_num, int data_len, ref byte[] data) {
					return I2C_Write_Generic(adapter_num, data_len, data);
				}


				[ComVisible(true)]
				[Guid("750ea049-3ca1-4185-a31d-06ee54f5db73")]
				[ClassInterface(ClassInterfaceType.AutoDual)]
				public class AdapterEventArgs {

					/// <summary>
					/// Set by each derived constructor from the source event's adapter, and read by
					/// clients through Adapter_Number.
					/// </summary>
					protected int _Adapter_Number; // base class for all EventArgs
					/// <summary>
					/// A public, writable field. USBDetachedEventArgs fills it from the raising
					/// instance's GUID.
					/// </summary>
					public string Adapters_GUID;

					public int Adapter_Number {
						get {
							return _Adapter_Number;
						}
					}
				}


				[ComVisible(true)]
				[Guid("3c11207d-f04d-4969-a513-ab24207c462a")]
				[ClassInterface(ClassInterfaceType.AutoDual)]
				public abstract class SignalLineUpdatedEventArgs : AdapterEventArgs {

					/// <summary>
					/// A public field set by the derived constructors. Is_Low and Is_High both
					/// compare against it.
					/// </summary>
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
				}

				

				/// <summary>
				/// Undiscover runs only when the last live instance is disposed; the handlers are
				/// then removed so the static events stop holding this
				/// instance.
				/// </summary>
				public void Dispose() {
					if (_Disposed) {
						return;
					}
					_Disposed = true;
					// Only the call that brings the shared count to zero runs Undiscover. For
					// example, with two live instances the first Dispose leaves 1 and skips it,
					// and the second reaches 0 and runs it.
					if (Interlocked.Decrement(ref _Live_Instances) == 0) {
						Undiscover();
					}
					// Removing the same method groups the constructor added releases the static
					// events' hold on this instance.
					SMBusAdapter.ControlLineUpdated -= SMBusAdapter_ControlLineUpdated;
					SMBusAdapter.RequestComplete -= SMBusAdapter_RequestComplete;
					SMBusAdapter.Warning -= SMBusAdapter_Warning;
					SMBusAdapter.USBDetached -= SMBusAdapter_USBDetached;
					SMBusAdapter.USBReattached -= SMBusAdapter_USBReattached;
					SMBusAdapter.SMBusAlertLineUpdated -= SMBusAdapter_SMBusAlertLineUpdated;
				}

				/// <summary>
				/// Lock and Release forward to static SMBusAdapter methods, so no per-instance
				/// state takes part.
				/// </summary>
				public void Lock(string lock_name) {
					SMBusAdapter.Lock(lock_name);
				}


				public void Release(string lock_name) {
					SMBusAdapter.Release(lock_name);
				}

			#endregion
		#endregion
	}
}
