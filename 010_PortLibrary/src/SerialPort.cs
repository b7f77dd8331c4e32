using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Collections.Specialized;

namespace PortLibrary
{
	public delegate void DeviceChangedHandler (String portName);

	public class SerialPort
	{
		#region Declaration(s)

		protected const int S_OK                    = 0;
		protected const int E_FAIL                  = -1;

		internal const uint ERROR_FILE_NOT_FOUND    = 0x2;
		internal const uint ERROR_ACCESS_DENIED     = 0x5;
		internal const uint ERROR_IO_PENDING        = 997; // dderror.h
		internal const int INVALID_HANDLE_VALUE     = -1;
		internal const uint FILE_FLAG_OVERLAPPED    = 0x40000000;
		internal const uint CREATE_ALWAYS           = 2;
		internal const uint OPEN_EXISTING           = 3;

		internal const uint GENERIC_READ            = 0x80000000;// generic read access
		internal const uint GENERIC_WRITE           = 0x40000000;// generic write access
		internal const uint READ_WRITE              = GENERIC_READ | GENERIC_WRITE;

		internal const uint PURGE_TXABORT           = 0x00000001;// kill the pending/current writes to the comm port
		internal const uint PURGE_RXABORT           = 0x00000002;// kill the pending/current reads to the comm port
		internal const uint PURGE_TXCLEAR           = 0x00000004;// kill the transmit queue if there 
		internal const uint PURGE_RXCLEAR           = 0x00000008;// kill the typeahead buffer if there

		private IntPtr m_portHandle;
		private string m_portName;
		private string m_LastError;
		private ComPortChangeEvents m_msgRS232;

		#endregion
		#region DLL function(s)

		// The CreateFile function creates or opens a file, directory, physical disk, volume, console buffer, tape drive, communications resource, mailslot, or named pipe.
		// Here we use this function to open the port by its name.
		[DllImport("kernel32.dll", SetLastError = true)]
		static extern IntPtr CreateFile(string lpFileName,
		                                uint dwDesiredAccess,
		                                uint dwShareMode, // Sharing Mode | Exclusive Access is 0x00000000
		                                IntPtr lpSecurityAttributes, // Security Descriptor
		                                uint dwCreationDisposition, // How to create
		                                uint dwFlagsAndAttributes, // File attributes
		                                IntPtr hTemplateFile); // Handle to template file with GENERIC_READ rights.

		// The CloseHandle function closes an open object handle.
		[DllImport("kernel32.dll", CallingConvention = CallingConvention.StdCall)]
		static extern bool CloseHandle(IntPtr hObject);

		// Read data from port.
		[DllImport("kernel32.dll", SetLastError = true)]
		static extern bool ReadFile(IntPtr hFile, [Out] byte[] lpBuffer,
		                            uint nNumberOfBytesToRead, out uint nNumberOfBytesRead,
		                            IntPtr lpOverlapped);

		// Write data to port.
		[DllImport("kernel32.dll", SetLastError = true)]
		static extern bool WriteFile (IntPtr fFile, byte[] lpBuffer,
		                              uint nNumberOfBytesToWrite, out uint lpNumberOfBytesWritten,
		                              IntPtr lpOverlapped);

		// Cancel all pending input and output (I/O) operations.
		[DllImport("kernel32.dll")]
		static extern bool CancelIo (IntPtr hFile);

		// Discards all characters from the output or input buffer of a specified communications resource.
		// It can also terminate pending read or write operations on the resource.
		[DllImport("kernel32.dll")]
		static extern bool PurgeComm (IntPtr hFile, uint flags);

		// Retrieves the current control settings for a specified communications device.
		[DllImport("kernel32.dll")]
		static extern bool GetCommState (IntPtr hFile, [In, Out] ref DCB lpDCB);

		// Configures a communications device according to the specifications in a device-control block (a DCB structure).
		// The function reinitializes all hardware and control settings, but it does not empty output or input queues.
		[DllImport("kernel32.dll")]
		static extern bool SetCommState (IntPtr hFile, [In] ref DCB lpDCB);

		// The function fills a DCB structure with the device-control information specified in a device-control string.
		[DllImport("kernel32.dll")]
		static extern bool BuildCommDCB (string lpDef, ref DCB lpDCB);

		// Sets the time-out parameters for all read and write operations on a specified communications device.
		[DllImport("kernel32.dll")]
		static extern bool SetCommTimeouts (IntPtr hFile, [In] ref COMMTIMEOUTS lpCommTimeouts);

		// Retrieves the time-out parameters for all read and write operations on a specified communications device.
		[DllImport("kernel32.dll")]
		static extern bool GetCommTimeouts(IntPtr hFile, [In, Out] ref COMMTIMEOUTS lpCommTimeouts);

		// The ClearCommError function retrieves information about a communications error and reports the current status of a communications device.
		[DllImport("kernel32.dll")]
		static extern bool ClearCommError (IntPtr hFile, out uint lpErrors, out COMMSTAT cs);
		#endregion
		#region Constructor(s)
		public SerialPort ()
		{
			m_portHandle = IntPtr.Zero;
			m_portName = "";
			m_LastError = "";
			// The watcher is started in the constructor, and port arrival and removal events are
			// forwarded to this instance's subscribers.
			m_msgRS232 = new ComPortChangeEvents ();
			m_msgRS232.DeviceArrived += new DeviceChangedHandler (m_msgRS232_DeviceArrived);
			m_msgRS232.DeviceRemoved += new DeviceChangedHandler (m_msgRS232_DeviceRemoved);
			m_msgRS232.Start ();
		}

		~SerialPort ()
		{
			// The finalizer stops the watcher and closes a handle still held.
			m_msgRS232.Stop ();
			m_msgRS232 = null;
			if (m_portHandle != IntPtr.Zero)
			{
				ClosePort ();
			}
		}
		#endregion
		#region Internal function(s)
		private bool SUCCEEDED (int hr)
		{
			// The status codes here are S_OK = 0 for success and E_FAIL = -1 for failure, so any
			// non-negative value counts as success.
			return hr >= S_OK;
		}

		private bool Open (string portName, bool overlapped, out string strError)
		{
			strError = "";
			// A handle still held is closed before a new one replaces m_portHandle, also when the
			// device has gone and IsOpen reads the port as closed.
			if (m_portHandle != IntPtr.Zero)
			{
				ClosePort ();
			}

			if (overlapped == true)
			{
				// Sharing mode 0 asks for exclusive access. If another process holds the port,
				// CreateFile fails with access denied.
				m_portHandle = CreateFile(portName, READ_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_OVERLAPPED, IntPtr.Zero);
			}
			else
			{
				m_portHandle = CreateFile (portName, READ_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero);
			}
			if (m_portHandle == (IntPtr)INVALID_HANDLE_VALUE)
			{
				int lastError = Marshal.GetLastWin32Error ();
				if (lastError == ERROR_ACCESS_DENIED)
				{
					// 5
					// Port is already open.
					strError = "Access Denied. It can be used by another application.";
					return false;
				}
				else if (lastError == ERROR_FILE_NOT_FOUND)
				{
					// 2
					strError = "Port is Unavailable Or Invalid.";
					return false;
				}
				else
				{
					strError = "CreateFile() for COM port failed. " + lastError;
					return false;
				}
			}

			// The name is stored only after a successful open. IsOpen depends on it to probe the
			// port again.
			m_portName = portName;
			return true;
		}

		private int Read (out byte[] buf, uint nToRead, out uint nRead, IntPtr olMem)
		{
			// The buffer is sized to the requested count. When fewer bytes arrive, nRead holds the
			// real count and the extra bytes stay zero.
			buf = new byte[nToRead];
			// Read 'nToRead' bytes.
			if (ReadFile (m_portHandle, buf , nToRead, out nRead, olMem) == false)
			{
				string error = (Marshal.GetLastWin32Error ().ToString ());
				m_LastError = "Failed to read data from COM port. Win Error code = " + error;
				return E_FAIL;
			}
			return S_OK;
		}

		private int GetNumOfBytesToRead (out uint numToRead)
		{
			COMMSTAT comStat;
			uint errorFlags = 0;
			numToRead = 0;
			// Get the number of characters to read
			if (ClearCommError (m_portHandle, out errorFlags, out comStat) == false)
			{
				m_LastError = "Cannot get number of bytes to read for COM port.";
				return E_FAIL;
			}
			// cbInQue is the count of bytes already received and waiting. It can be 0, which gives
			// an empty buffer from Read.
			numToRead = comStat.cbInQue;

			return S_OK;
		}
		#endregion
		#region Structure(s)/Enumeration(s)
		/// <summary>
		/// Used by the DCB structure members fParity and Parity to indicate the parity scheme to be used.
		/// </summary>
		public enum Parity : byte
		{
			/// <summary>
			/// No parity required.
			/// </summary>
			None = 0,
			/// <summary>
			/// Odd paritys
			/// </summary>
			Odd = 1,
			/// <summary>
			/// Even Parity
			/// </summary>
			Even = 2,
			/// <summary>
			/// Mark parity
			/// </summary>
			Mark = 3,
			/// <summary>
			/// Space parity
			/// </summary>
			Space = 4
		}

		/// <summary>
		/// The values follow the DCB StopBits encoding, so One is 0 and Two is 2. Casting a plain
		/// stop-bit count gives the wrong setting.
		/// </summary>
		public enum StopBits : byte
		{
			// Three of the stop bit options that the DCB structure may contain can be used only as constants (One, OneAndHalf, Two).
			// If you use them as variables, they will not contain on or two, because on is zero and two is 2.

			/// <summary>
			/// 1 stop bit
			/// </summary>
			One = 0,
			/// <summary>
			/// 1.5 stop bits
			/// </summary>
			OneAndHalf = 1,
			/// <summary>
			/// 2 stop bits
			/// </summary>
			Two = 2
		}
		/// <summary>
		/// The type used to specify the byte size.
		/// </summary>
		public enum ByteSize : byte
		{
			/// <summary>
			/// 5 bits per byte
			/// </summary>
			Five = 5,
			/// <summary>
			/// 6 bits per byte
			/// </summary>
			Six = 6,
			/// <summary>
			/// 7 bits per byte
			/// </summary>
			Seven = 7,
			/// <summary>
			/// 8 bits per byte
			/// </summary>
			Eight = 8,
			/// <summary>
			/// 9 bits per byte
			/// </summary>
			Nine = 9
		}
		/// <summary>
		/// The DCB block is used to store the device status. It has lots of members, some application-usable and some not.
		/// </summary>
		struct DCB
		{
			internal uint DCBLength;
			internal uint BaudRate;
			
			/// <summary>
			/// The flags must stay in this position, right after BaudRate, so that the struct
			/// layout matches what GetCommState, SetCommState and BuildCommDCB expect.
			/// </summary>
			BitVector32 Flags;
			
			ushort wReserved;
			internal ushort XonLim;
			internal ushort XoffLim;
			internal byte ByteSize;
			internal Parity Parity;
			internal StopBits StopBits;

			internal sbyte XonChar;
			internal sbyte XoffChar;
			internal sbyte ErrorChar;
			internal sbyte EofChar;
			internal sbyte EvtChar;
			ushort wReserved1;
			static readonly int fBinary;
			static readonly int fParity;
			static readonly int fOutxCtsFlow;
			static readonly int fOutxDsrFlow;
			static readonly BitVector32.Section fDtrControl;
			static readonly int fDsrSensitivity;
			static readonly int fTXContinueOnXoff;
			static readonly int fOutX;
			static readonly int fInX;
			static readonly int fErrorChar;
			static readonly int fNull;
			static readonly BitVector32.Section fRtsControl;
			static readonly int fAbortOnError;

			static DCB ()
			{
				fBinary = BitVector32.CreateMask ();
				fParity = BitVector32.CreateMask (fBinary);
				fOutxCtsFlow = BitVector32.CreateMask (fParity);
				fOutxDsrFlow = BitVector32.CreateMask (fOutxCtsFlow);

				// Two masks are skipped here because bits 4-5 hold the two-bit DtrControl field,
				// so fDsrSensitivity lands on bit 6.
				int nextBit = BitVector32.CreateMask (fOutxDsrFlow);
				nextBit = BitVector32.CreateMask (nextBit);

				fDsrSensitivity = BitVector32.CreateMask (nextBit);
				fTXContinueOnXoff = BitVector32.CreateMask (fDsrSensitivity);
				fOutX = BitVector32.CreateMask (fTXContinueOnXoff);
				fInX = BitVector32.CreateMask (fOutX);
				fErrorChar = BitVector32.CreateMask (fInX);
				fNull = BitVector32.CreateMask (fErrorChar);

				// Two more masks are skipped for the two-bit RtsControl field at bits 12-13, so
				// fAbortOnError lands on bit 14.
				nextBit = BitVector32.CreateMask (fNull);
				nextBit = BitVector32.CreateMask (nextBit);

				fAbortOnError = BitVector32.CreateMask (nextBit);

				// Four one-bit sections stand in for bits 0-3, so the two-bit fDtrControl section
				// that follows starts at bit 4.
				BitVector32.Section dtrSection = BitVector32.CreateSection(1);
                dtrSection = BitVector32.CreateSection (1, dtrSection);
                dtrSection = BitVector32.CreateSection (1, dtrSection);
                dtrSection = BitVector32.CreateSection (1, dtrSection);
				// A largest value of 2 also needs two bits, so DtrControl values 0 through 2 fit.
				fDtrControl = BitVector32.CreateSection (2, dtrSection);

				// Six one-bit sections after fDtrControl cover bits 6-11, so fRtsControl starts at
				// bit 12.
				BitVector32.Section rtsSection = BitVector32.CreateSection (1, fDtrControl);
				rtsSection = BitVector32.CreateSection (1, rtsSection);
				rtsSection = BitVector32.CreateSection (1, rtsSection);
				rtsSection = BitVector32.CreateSection (1, rtsSection);
				rtsSection = BitVector32.CreateSection (1, rtsSection);
				rtsSection = BitVector32.CreateSection (1, rtsSection);

				// CreateSection takes the largest value, so 3 gives a two-bit field holding
				// RtsControl values 0 through 3.
				fRtsControl = BitVector32.CreateSection (3, rtsSection);

				rtsSection = BitVector32.CreateSection(1, fRtsControl);
			}


			public bool Binary
			{
				get
				{
					return Flags[fBinary];
				}
				set
				{
					Flags[fBinary] = value;
				}
			}

			public bool CheckParity
			{
				get
				{
					return Flags[fParity];
				}
				set
				{
					Flags[fParity] = value;
				}
			}

			public bool OutxCtsFlow
			{
				get
				{
					return Flags[fOutxCtsFlow];
				}
				set
				{
					Flags[fOutxCtsFlow] = value;
				}
			}

			public bool OutxDsrFlow
			{
				get
				{
					return Flags[fOutxDsrFlow];
				}
				set
				{
					Flags[fOutxDsrFlow] = value;
				}
			}

			public DtrControl DtrControl
			{
				get
				{
					return (DtrControl)Flags[fDtrControl];
				}
				set
				{
					Flags[fDtrControl] = (int)value;
				}
			}

			public bool   DsrSensitivity
			{
				get
				{
					return Flags[fDsrSensitivity];
				}
				set
				{
					Flags[fDsrSensitivity] = value;
				}
			}

			public bool   TxContinueOnXoff
			{
				get
				{
					return Flags[fTXContinueOnXoff];
				}
				set
				{
					Flags[fTXContinueOnXoff] = value;
				}
			}

			public bool   OutX
			{
				get
				{
					return Flags[fOutX];
				}
				set
				{
					Flags[fOutX] = value;
				}
			}

			public bool   InX
			{
				get
				{
					return Flags[fInX];
				}
				set
				{
					Flags[fInX] = value;
				}
			}

			public bool   ReplaceErrorChar
			{
				get
				{
					return Flags[fErrorChar];
				}
				set
				{
					Flags[fErrorChar] = value;
				}
			}

			public bool   Null
			{
				get
				{
					return Flags[fNull];
				}
				set
				{
					Flags[fNull] = value;
				}
			}

			public RtsControl RtsControl
			{
				get
				{
					return (RtsControl)Flags[fRtsControl];
				}
				set
				{
					Flags[fRtsControl] = (int)value;
				}
			}

			public bool   AbortOnError
			{
				get
				{
					return Flags[fAbortOnError];
				}
				set
				{
					Flags[fAbortOnError] = value;
				}
			}
		}
		#endregion
		#region Enum(s)
		public enum LineSpeed
		{
			Baud_110 = 110,
			Baud_300 = 300,
			Baud_1200 = 1200,
			Baud_2400 = 2400,
			Baud_4800 = 4800,
			Baud_9600 = 9600,
			Baud_19200 = 19200,
			Baud_38400 = 38400,
			Baud_57600 = 57600,
			Baud_115200 = 115200,
			Baud_230400 = 230400,
			Baud_256000 = 256000,
			Baud_921600 = 921600
		}

		enum DtrControl
		{
			Disable = 0,
			Enable = 1,
			Handshake = 2
		}
		struct COMMSTAT
		{
			/// <summary>
			/// Cannot be packed into a separate DWORD
			/// </summary>
			internal uint bitfield;
			
			/// <summary>
			/// Number of bytes ready to read
			/// </summary>
			internal uint cbInQue;
			
			/// <summary>
			/// Number of bytes waiting to write
			/// </summary>
			internal uint cbOutQue;
		}

		enum RtsControl
		{
			Disable = 0,
			Enable = 1,
			Handshake = 2,
			Toggle = 3
		}

		struct COMMTIMEOUTS
		{
			/// <summary>
			/// Maximum time between read chars.
			/// </summary>
			internal uint readIntervalTimeout;
			
			/// <summary>
			/// Multiplier of characters
			/// </summary>
			internal uint readTotalTimeoutMultiplier;
			
			/// <summary>
			/// Constant in milliseconds
			/// </summary>
			internal uint readTotalTimeoutConstant;
			
			/// <summary>
			/// Multiplier of characters for write
			/// </summary>
			internal uint writeTotalTimeoutMultiplier;
			
			/// <summary>
			/// Constant in milliseconds
			/// </summary>
			internal uint writeTotalTimeoutConstant;
		}

		#endregion
		#region Event(s)

		/// <summary>
		/// This backing delegate is updated with a compare-exchange loop, so handlers can be added
		/// or removed from several threads without losing a concurrent change.
		/// </summary>
		private DeviceChangedHandler m_deviceArrived;

		public event DeviceChangedHandler DeviceArrived
		{
			add
			{
				DeviceChangedHandler oldHandler;
				DeviceChangedHandler newHandler;
				do{
					// A snapshot is taken and the swap retries if another thread replaced the
					// delegate in between.
					oldHandler = m_deviceArrived;
					newHandler = (DeviceChangedHandler) Delegate.Combine(oldHandler, value);
				}while(oldHandler != System.Threading.Interlocked.CompareExchange(ref m_deviceArrived, newHandler, oldHandler));
			}

			remove
			{
				DeviceChangedHandler oldHandler;
				DeviceChangedHandler newHandler;
				do{
					oldHandler = m_deviceArrived;
					newHandler = (DeviceChangedHandler) Delegate.Remove(oldHandler, value);
				}while(oldHandler != System.Threading.Interlocked.CompareExchange(ref m_deviceArrived, newHandler, oldHandler));
			}
		}

		private DeviceChangedHandler m_deviceRemoved;

		public event DeviceChangedHandler DeviceRemoved
		{
			add
			{
				DeviceChangedHandler oldHandler;
				DeviceChangedHandler newHandler;
				do{
					oldHandler = m_deviceRemoved;
					newHandler = (DeviceChangedHandler) Delegate.Combine(oldHandler, value);
				}while(oldHandler != System.Threading.Interlocked.CompareExchange(ref m_deviceRemoved, newHandler, oldHandler));
			}

			remove
			{
				DeviceChangedHandler oldHandler;
				DeviceChangedHandler newHandler;
				do{
					oldHandler = m_deviceRemoved;
					newHandler = (DeviceChangedHandler) Delegate.Remove(oldHandler, value);
				}while(oldHandler != System.Threading.Interlocked.CompareExchange(ref m_deviceRemoved, newHandler, oldHandler));
			}
		}


		private void m_msgRS232_DeviceArrived (string portName)
		{
			// Handlers are read once into a local copy, so a removal on another thread between the
			// null check and the call cannot leave a null delegate to invoke.
			DeviceChangedHandler handler = m_deviceArrived;
			if (handler != null)
			{
				handler (portName);
			}
		}

		private void m_msgRS232_DeviceRemoved (string portName)
		{
			DeviceChangedHandler handler = m_deviceRemoved;
			if (handler != null)
			{
				handler (portName);
			}
		}

		#endregion
		#region Public function(s)
		public string GetLastError()
		{
			return m_LastError;
		}
		/// <summary>
		/// Checks if port is open
		/// </summary>
		/// <returns>boolean</returns>
		public bool IsOpen ()
		{
			bool open = false;
			if (m_portHandle != IntPtr.Zero)
			{
				// Because the port is opened with no sharing, a second open fails with access
				// denied while this handle is live, which is read here as open. If the device has
				// gone, the failure is file not found, which is read as closed.
				IntPtr temp = CreateFile(m_portName,
				                READ_WRITE,
				                0, // Sharing Mode | Exclusive Access is 0x00000000
				                IntPtr.Zero, // Security Descriptor
				                OPEN_EXISTING, // How to create
				                0, // File attributes
				                IntPtr.Zero);
				if (temp == (IntPtr)INVALID_HANDLE_VALUE)
				{
					int lastError = Marshal.GetLastWin32Error ();
					if (lastError == ERROR_FILE_NOT_FOUND)
					{
						open = false;
					}
					else if (lastError == ERROR_ACCESS_DENIED)
					{
						// Any error code other than these two also leaves open false, so IsOpen
						// can report closed even while a handle is held.
						open = true;
					}
				}
				// Only a second open that succeeds gives a real handle to close here. On failure,
				// temp is the invalid handle value.
				CloseHandle (temp);
			}
			return open;
		}
		/// <summary>
		/// Set read timeout
		/// </summary>
		/// <param name="timeout">desired read timeout</param>
		/// <returns>status code</returns>
		public int SetReadTimeout (uint timeout)
		{
			if (IsOpen () == false)
			{
				m_LastError = "Failed to set timeout. Port is not opened.";
				return E_FAIL;
			}

			// Set the Read/Write Time Out
			//   see http://msdn.microsoft.com/library/default.asp?url=/library/en-us/dllproc/base/commtimeouts_str.asp

			/*
			The ReadIntervalTimeout member specifies the maximum time allowed to elapse before the arrival of the next byte on the communications line, in milliseconds. If the interval between the arrival of any two bytes exceeds this amount, the ReadFile operation is completed and any buffered data is returned. A value of zero indicates that interval time-outs are not used.
			 
			Read[Total]TimeoutMultiplier specifies the multiplier, in milliseconds, used to calculate the total time-out period for read operations. 
			ReadTotalTimeoutConstant specifies the constant, in milliseconds, used to calculate the total time-out period for read operations.
			For each read operation, this value is added to the product of the Read[Total]TimeoutMultiplier member and the requested number of bytes.
			
			Write[Total]TimeoutMultiplier specifies the multiplier, in milliseconds, used to calculate the total time-out period for write operations. 
			Write[Total]TimeoutConstant specifies the constant, in milliseconds, used to calculate the total time-out period for write operations.
			For each write operation, this value is added to the product of the Write[Total]TimeoutMultiplier member and the number of bytes to be written.
			 
			A value of zero for both the WriteTotalTimeoutMultiplier and WriteTotalTimeoutConstant members indicates that total time-outs are not used for write operations.
			*/

			// SetCommTimeouts -> http://msdn.microsoft.com/library/default.asp?url=/library/en-us/dllproc/base/setcommtimeouts.asp
			/*
            To disable a time-out, set the appropriate member to zero
			*/
			COMMTIMEOUTS timeouts = new COMMTIMEOUTS();
			// Only the interval timeout is set, and the total read and write timeouts are zero. A
			// read therefore ends once the gap between two bytes exceeds the timeout in
			// milliseconds. A timeout of 0 turns interval timeouts off.
			timeouts.readIntervalTimeout = timeout;
			timeouts.readTotalTimeoutMultiplier = timeouts.readTotalTimeoutConstant = 0;
			timeouts.writeTotalTimeoutMultiplier = timeouts.writeTotalTimeoutConstant = 0;
			if (SetCommTimeouts (m_portHandle, ref timeouts) == false)
			{
				m_LastError = "Failed to set timeout.";
				return E_FAIL;
			}


			return S_OK;
		}
		/// <summary>
		/// Set Serial Port Settings
		/// </summary>
		/// <param name="serSettings">Type of Serial Port Setting</param>
		/// <returns>status code</returns>
		public int SetSerialPortSerrings(SerialPortSettings serSettings)
		{
			if (IsOpen () == false)
			{
				m_LastError = "Failed to apply settings to port. Port is not opened.";
				return E_FAIL;
			}
			// DCB -> http://msdn.microsoft.com/library/default.asp?url=/library/en-us/devio/base/dcb_str.asp

			/*
			The DCB structure defines the control setting for a serial communications device.
			This structure is defined to be compatible with existing devices; 
			some members are irrelevant for devices that do not support particular features. 
			For example, devices that do not support Xon/Xoff protocol ignore the XoffChar and XonChar members.
			*/
			DCB dcb = new DCB();
			// DCBLength is set before BuildCommDCB so the structure size is known to the call.
			dcb.DCBLength = (uint) Marshal.SizeOf (dcb);
			// This string first fills in defaults for the fields this method leaves alone, such as
			// flow control. Baud, data bits, stop bits and parity are then overwritten below.
			if( BuildCommDCB ("baud=1200 parity=N data=8 stop=1", ref dcb) == false)
			{
				m_LastError = "Can not build DCB settings for current port. Please, check COM port settings.";
				return E_FAIL;
			}

			// The LineSpeed value is used directly as the baud rate.
			dcb.BaudRate = (uint)serSettings.baud;
			dcb.ByteSize = (byte)serSettings.dataBits;

			// Fill in the members of the DCB relevant to the kind of input and output we are doing.
			dcb.StopBits = serSettings.stopBit;
			dcb.Parity = serSettings.parity;
			// Set the new comm state, based on the new DCB.
			if (SetCommState (m_portHandle, ref dcb) == false)
			{
				m_LastError = "Can not apply settings for current port. Please, check COM port settings.";
				return E_FAIL;
			}
			return S_OK;
		}
		/// <summary>
		/// Open port for data transmittion.
		/// </summary>
		/// <param name="portName">Defines port to use</param>
		/// <returns>status code opened successfully (0 = success; -1 fail)</returns>
		public int OpenPort (string portName)
		{
			// This adds the device namespace prefix, so callers pass a bare name such as COM3 and
			// ports numbered above 9 can be opened.
			portName = "\\\\.\\" + portName;
			if (Open (portName, false, out m_LastError) == false)
			{
				// Port failed to open
				return E_FAIL;
			}
			
			return S_OK;
		}
		/// <summary>
		/// Get all available virtual ports
		/// </summary>
		/// <returns>string array of ports</returns>
		public static string[] GetPorts ()
		{
			return ComPortChangeEvents.GetPortNames ();
		}
		/// <summary>
		/// Close port
		/// </summary>
		public int ClosePort ()
		{
			uint nErrors = 0;
			COMMSTAT comStat;
			// This clears any pending comm error state before cancelling. Its result is not
			// checked.
			ClearCommError (m_portHandle, out nErrors, out comStat);
			// CancelIo fails once the device has gone; the handle is closed all the same.
			int result = S_OK;
			if (CancelIo (m_portHandle) == false) // Cancel any pending I/O
			{
				m_LastError = "Failed to cancel pending I/O.";
				result = E_FAIL;
			}

			if (CloseHandle (m_portHandle) == false)
			{
				m_LastError = "Failed to close port.";
				return E_FAIL;
			}
			//
			// Make sure we have a new handle - close 
			// method should close all opened ports.
			//
			m_portName = "";
			// Resetting the handle to zero makes IsOpen report closed without probing the port.
			m_portHandle = IntPtr.Zero;

			return result;
		}
		/// <summary>
		/// Discards all characters from the output or input buffer of a specified communications resource (port).
		/// </summary>
		public int Flush ()
        {
            if ( IsOpen() == false )
            {
				m_LastError = "Can not discard COM port I/O buffers. Port is not opened.";
				return E_FAIL;
            }

			if (PurgeComm (m_portHandle, (PURGE_TXABORT | PURGE_RXABORT | PURGE_TXCLEAR | PURGE_RXCLEAR)) == false)
			{
				m_LastError = "Can not discard COM port I/O buffers.";
				return E_FAIL;
			}
			return S_OK;
		}
		/// <summary>
		///  Read all bytes waiting in the input buffer
		/// </summary>
		/// <param name="buffer">Bytes that were read</param>
		/// <returns>status code</returns>
		public int Read (out byte[] buffer)
		{
			uint nGot = 0;
			uint nWanted = 0;
			int result = S_OK;
			buffer = null;
			try
			{
				if (IsOpen() == false)
				{
					m_LastError = "COM-port is not available! Please check connection.";
					return E_FAIL;
				}
				// We need to be able to support situations where SetComLimits was never called
				// Therefore we try to get track the size of the input buffer
				result = GetNumOfBytesToRead (out nWanted);
				if (SUCCEEDED(result) == false)
				{
					return result;
				}
				// nGot is not used after this call. Callers get a buffer of nWanted bytes, sized
				// to the queue count taken just before.
				result = Read(out buffer, nWanted, out nGot, IntPtr.Zero);
				if (SUCCEEDED(result) == false)
				{
					// E_FAIL
					return E_FAIL;
				}
			}
			catch
			{
				m_LastError = "Communication failed!";
				return E_FAIL;
			} 
			return result;
		}
		#endregion
	}

	#region Other structure(s)/enumeration(s)

	/// <summary>
	/// These are bit flag values and can be combined with a bitwise OR.
	/// </summary>
	public enum enum_Interfaces
	{
		I2C = 0x4,
		SPI = 0x10,
		RX8	= 0x20
	}
	
	public enum enum_CanPowerDevice
	{
		CAN_POWER_DEVICE	= 0x0001,
		CAN_READ_POWER		= 0x0002,
		CAN_MEASURE_POWER	= 0x0004,
		CAN_MEASURE_POWER_2 = 0x0008,
	}

	public enum enum_Voltages
	{
		VOLT_50V			= 0x0001,
		VOLT_33V			= 0x0002,
		VOLT_25V			= 0x0004,
		VOLT_18V			= 0x0008
	}

	/// <summary>
	/// Available SPI Bit Orders 
	/// </summary>
	public enum enum_SpiBitOrder
	{
		MSB		= 0,
		LSB		= 1
	}

	/// <summary>
	/// Available Serial clock Modes 
	/// </summary>
	public enum enum_SpiMode
	{
		Mode_00		= 0,
		Mode_01		= 1,
		Mode_02		= 2,
		Mode_03		= 3
	}

	/// <summary>
	/// Available USB-I2C Bit Rates 
	/// </summary>
	public enum enum_I2CSpeed
	{
		/// <summary>
		/// These codes are not in speed order, so use the names rather than comparing the values.
		/// </summary>
		CLK_100K	= 1,
		CLK_400K	= 2,
		CLK_50K		= 4,
		CLK_1000K   = 5
	}

	#endregion
}
