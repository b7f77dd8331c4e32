/*
 * Wraps a COM programmer server, found through the ProgID "GenProg.Document", in a managed class
 * that exposes the same IGenProg dispatch interface. The PP_GUICOM_WRAPPER constructor creates the
 * server with CoCreateInstance, casts it to IGenProg and registers a CallBack object so the server
 * can report status. Those reports pass through CallBack.OnStatusUpdate into the wrapper's
 * OnStatusUpdateEvent. Every forwarding method first checks the shared ppGUI field and returns -1,
 * or does nothing, when no server exists. StopPP ends the session by forwarding the stop and then
 * unregistering the callback and releasing the COM references, so later calls return -1.
 */
using System;

using System.Runtime.InteropServices;

namespace PSoC_Programmer
{
    //
    // Allow PP COM server to send callbacks to this class
    //

    class CallBack : IProgrammerEvents
    {
        /// <summary>
        /// Back reference to the wrapper that created this sink; the server's callbacks are relayed
        /// to it, so this object only forwards and keeps no state of its own.
        /// </summary>
        PP_GUICOM_WRAPPER refPP;

        public CallBack(PP_GUICOM_WRAPPER pp)
        {
            refPP = pp;
        }

        public void OnStatusUpdate(int code, string param)
        {
            // Runs on whatever thread the COM server uses to call back, and raises the wrapper's
            // event on that same thread.
            refPP.OnStatusUpdate(code, param);
        }
    };

    /// <summary>
    /// ComVisible with fixed Guids so the enum types keep a stable identity for COM clients; the
    /// numeric values are what crosses the interface.
    /// </summary>
    [ComVisible(true)]
    [Guid("4EDC43F3-C0A3-4c46-A4EE-E921CBEA287D")]
    public enum CyTransferMode
    {
        JTAG = 0,
        /// <summary>
        /// No explicit value, so it follows JTAG and equals 1.
        /// </summary>
        SWD,
        SWD_SWV = 2,
        I2C = 3,
        ISSP = 4,
        IDLE = 5
    };

    [ComVisible(true)]
    [Guid("BAEC209A-2E7F-4362-80DD-F0936CD6B821")]
    public enum enumProgramMode
    {
        PowerCycle = 0,
        XRES = 1,
        PowerDetect = 2
    };

    [ComVisible(true)]
    [Guid("CA410712-1C4B-4fa5-9E09-482761C8DA2E")]
    public enum enumSwitch
    {
        OFF = 0,
        ON

    };

    [ComVisible(true)]
    [Guid("DB3CACF0-7D23-469c-A666-91216C7B6CB1")]
    public enum enumVccSource
    {
        INT = 0,
        EXT = 1
    };

    /// <summary>
    /// These are codes passed unchanged to the server, not voltages; VTARG_5_0 has a smaller code
    /// than VTARG_1_8, so compare against members and never order by value.
    /// </summary>
    [ComVisible(true)]
    [Guid("EC08FBC1-5822-4e9e-B0BE-4D31FB035D06")]
    public enum CyVTargVoltage
    {
        VTARG_OFF = 0x00,
        VTARG_1_8 = 0x0E,
        VTARG_2_5 = 0x0D,
        VTARG_3_3 = 0x0B,
        VTARG_5_0 = 0x07
    };

    /// <summary>
    /// Codes rather than frequencies and not ordered by speed: FREQ_12_0 is 0x84, above FREQ_24_0
    /// at 0x04, so never derive a speed from the number.
    /// </summary>
    [ComVisible(true)]
    [Guid("65AA7794-FE8D-4f70-99FF-731023F85BD4")]
    public enum CyJtagClock
    {
        FREQ_48_0 = 0x00,
        FREQ_24_0 = 0x04,
        FREQ_16_0 = 0x10,
        FREQ_12_0 = 0x84,
        FREQ_08_0 = 0x90,
        FREQ_06_0 = 0x60,
        FREQ_03_2 = 0x18,
        FREQ_03_0 = 0xE0,
        FREQ_01_6 = 0x98,
        FREQ_01_5 = 0xC0,
        FREQ_RESET = 0xFC
    };

    /// <summary>
    /// Dispatch-only interface, so the server binds each call by its DispId. Renumbering or reusing
    /// an id would send calls to the wrong server method. Ids 1 to 15 hold the Auto calls, 256 and
    /// up hold settings, and 512 and up control the session.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("DE8AAC67-C243-4E20-8432-FDC539F359C1")]
    public interface IGenProg
    {
        /// <summary>
        /// UnmanagedType.Error marshals the Int32 return as an HRESULT.
        /// </summary>
        [DispId(1)][return: MarshalAs(UnmanagedType.Error)] 
        Int32 AutoSetPortName(String portName);

        [DispId(2)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoSetDeviceFamily(String familyName);

        [DispId(3)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoShowGUI();

        [DispId(4)][return: MarshalAs(UnmanagedType.Error)]
        Int32 SetHexFilePath(String hexFilePath);

        [DispId(5)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoSetDevice(String deviceName);

        [DispId(6)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoAcquire(Int16 mode);

        [DispId(7)][return: MarshalAs(UnmanagedType.Error)]
        Int32 GetLastError(out String strError);

        [DispId(8)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoSetVoltage(Int16 nVoltage);

        [DispId(9)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoProgram();

        [DispId(10)][return: MarshalAs(UnmanagedType.Error)]
        Int32 IsBusy();

        [DispId(11)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoVerify();

        /// <summary>
        /// Unlike its neighbours, this return carries no Error marshalling and comes back as a
        /// plain 16-bit value.
        /// </summary>
        [DispId(12)]
        Int16 AutoGetCheckSum();

        [DispId(13)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoRead(String readFilePath);

        [DispId(14)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoRun();

        [DispId(15)][return: MarshalAs(UnmanagedType.Error)]
        Int32 AutoHideGUI();

        [DispId(256)]
        Int32 SetProtocol(CyTransferMode protocol);

        [DispId(257)]
        Int32 GetProtocol(out CyTransferMode protocol);

        [DispId(258)]
        Int32 SetProgramMode(enumProgramMode mode);

        [DispId(259)]
        Int32 GetProgramMode(out enumProgramMode mode);

        [DispId(260)]
        Int32 SetPower(enumVccSource mode, CyVTargVoltage voltage);

        [DispId(261)]
        Int32 GetPower(out enumVccSource mode, out CyVTargVoltage voltage);

        [DispId(262)]
        Int32 SetClockSpeed(CyJtagClock speed);

        [DispId(263)]
        Int32 GetClockSpeed(out CyJtagClock speed);

        [DispId(264)]
        Int32 SetVerification(enumSwitch mode);

        [DispId(265)]
        Int32 GetVerification(out enumSwitch mode);

        [DispId(266)]
        Int32 SetOverride(enumSwitch mode);

        [DispId(267)]
        Int32 GetOverride(out enumSwitch mode);

        [DispId(268)]
        Int32 SetAutoDetection(enumSwitch mode);

        [DispId(269)]
        Int32 GetAutoDetection(out enumSwitch mode);

        [DispId(270)]
        Int32 SetMp3Handle(Int64 mp3Handle);

        [DispId(271)]
        Int32 SetProcessID(Int32 processID);

        [DispId(272)]
        Int32 SetHexFile(String hexFile);

        [DispId(273)]
        Int32 ClosePort();

        [DispId(274)]
        Int32 SetJtagChainConfig(Int32 selectedDevice, UInt16[] Ir, UInt16[] Dr);

        [DispId(512)]
        Int32 StartProgram(String portName);

        [DispId(513)]
        Int32 Abort();

        [DispId(514)]
        Int32 StopPP();

        /// <summary>
        /// Hands the server an event sink; UnAdvise, with no argument, drops the registration.
        /// </summary>
        [DispId(515)] void Advise([MarshalAs(UnmanagedType.Interface)] Object events);
        [DispId(516)] void UnAdvise();
        [DispId(517)] Int32 _StartSelfTerminator(Int32 clientProcessID);
    }

    // IProgrammerEvents
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("8D364FDE-EC82-4fed-9D0E-609B40C8D704")]
    public interface IProgrammerEvents
    {
        /// <summary>
        /// Implemented by CallBack; code and param are forwarded as received, with no meaning
        /// applied here.
        /// </summary>
        void OnStatusUpdate(Int32 code, String param);
    }

    /// <summary>
    /// Holds the P/Invoke used to create the server directly by CLSID with an explicit server
    /// context.
    /// </summary>
    public class Ole32Methods
    {
        [DllImport("ole32.Dll")]
        public static extern int CoCreateInstance(
            ref Guid clsid,
            [MarshalAs(UnmanagedType.IUnknown)] object inner,
            CLSCTX dwClsContext,
            ref Guid uuid,
            [MarshalAs(UnmanagedType.IUnknown)] out object rReturnedComObject);

        /// <summary>
        /// Flag values combine by OR: CLSCTX_SERVER is 0x1|0x4|0x10 = 0x15 and CLSCTX_ALL adds 0x2
        /// for 0x17.
        /// </summary>
        [Flags]
        public enum CLSCTX : uint
        {
            CLSCTX_INPROC_SERVER = 0x1,
            CLSCTX_INPROC_HANDLER = 0x2,
            CLSCTX_LOCAL_SERVER = 0x4,
            CLSCTX_INPROC_SERVER16 = 0x8,
            CLSCTX_REMOTE_SERVER = 0x10,
            CLSCTX_INPROC_HANDLER16 = 0x20,
            CLSCTX_RESERVED1 = 0x40,
            CLSCTX_RESERVED2 = 0x80,
            CLSCTX_RESERVED3 = 0x100,
            CLSCTX_RESERVED4 = 0x200,
            CLSCTX_NO_CODE_DOWNLOAD = 0x400,
            CLSCTX_RESERVED5 = 0x800,
            CLSCTX_NO_CUSTOM_MARSHAL = 0x1000,
            CLSCTX_ENABLE_CODE_DOWNLOAD = 0x2000,
            CLSCTX_NO_FAILURE_LOG = 0x4000,
            CLSCTX_DISABLE_AAA = 0x8000,
            CLSCTX_ENABLE_AAA = 0x10000,
            CLSCTX_FROM_DEFAULT_CONTEXT = 0x20000,
            CLSCTX_INPROC = CLSCTX_INPROC_SERVER | CLSCTX_INPROC_HANDLER,
            CLSCTX_SERVER = CLSCTX_INPROC_SERVER | CLSCTX_LOCAL_SERVER | CLSCTX_REMOTE_SERVER,
            CLSCTX_ALL = CLSCTX_SERVER | CLSCTX_INPROC_HANDLER
        }
    }

	/// <summary>
	/// Managed implementation of IGenProg that forwards each call to the COM server it holds. Its
	/// own members keep the same names and signatures, so callers can treat it as the server
	/// itself.
	/// </summary>
	public class PP_GUICOM_WRAPPER : IGenProg
	{
        public PP_GUICOM_WRAPPER()
		{
			// The bool from CreateServer is not checked; if creation fails, ppGUI stays null and
			// each method returns -1 instead of throwing.
			CreateServer();
        }

  		//
		// Server creation
		//
        bool CreateCOMObject()
        {
            // Returns null when the ProgID is not registered, which makes creation fail without
            // calling into ole32.
            Type t = Type.GetTypeFromProgID("GenProg.Document");
            // Cleared first so a failed attempt never leaves an earlier object in the field.
            rReturnedComObject = null;
            if (t == null)
                return false;
            // Copies the CLSID registered for the ProgID so it can be passed by ref to
            // CoCreateInstance.
            Guid CLSID_GenProg = new Guid(t.GUID.ToByteArray());
            // IID of IUnknown; the object is requested in its most basic form and narrowed to
            // IGenProg later by a cast.
            Guid IID_unk = new Guid("00000000-0000-0000-C000-000000000046");

            // Allows either an in-process or a local server, giving 0x1|0x4 = 0x5 as the context.
            int hr = Ole32Methods.CoCreateInstance(
                ref CLSID_GenProg,
                null,
                Ole32Methods.CLSCTX.CLSCTX_INPROC_SERVER | Ole32Methods.CLSCTX.CLSCTX_LOCAL_SERVER,
                ref IID_unk,
                out rReturnedComObject);

            // Only an HRESULT of exactly 0 counts as success; any other value, positive or
            // negative, returns false.
            return (hr == 0) ? true : false;

        }
        bool CreateServer()
        {
            if (!CreateCOMObject())
                return false;

            // The as-cast queries the COM object for IGenProg and gives null instead of throwing
            // when the interface is not available.
            ppGUI = rReturnedComObject as IGenProg;
            if (ppGUI == null)
                return false;

            // The sink is kept in a field so it stays referenced for as long as the wrapper
            // exists.
            m_pCallBack = new CallBack(this);
            // Must follow the assignment of ppGUI, because Advise returns early while ppGUI is
            // null.
            Advise(m_pCallBack);
            return true;
        }

        void ReleaseServer()
        {
            // Runs before ppGUI is cleared; after that UnAdvise would return without reaching the
            // server.
            UnAdvise();

            // Releases the typed reference and the original object separately, since each was
            // obtained on its own.
            if(ppGUI != null)
                Marshal.ReleaseComObject(ppGUI);
            if (rReturnedComObject != null)
                Marshal.ReleaseComObject(rReturnedComObject);
            ppGUI = null;
            rReturnedComObject = null;

            // GetTotalMemory(true) forces a garbage collection before returning, so released
            // wrappers are collected now rather than later.
            GC.GetTotalMemory(true);
        }

        /// <summary>
        /// Raw object from CoCreateInstance, kept alongside ppGUI so ReleaseServer can release it.
        /// </summary>
        object rReturnedComObject;
		/// <summary>
		/// Null before creation succeeds and after ReleaseServer; every wrapper method tests it
		/// first.
		/// </summary>
		IGenProg ppGUI;
		CallBack m_pCallBack;

		// Declare a delegate type
		public delegate void OnStatusUpdateDelegate(Int32 code, String param);

		// Declare a public event of delegate type
		public event OnStatusUpdateDelegate OnStatusUpdateEvent;
		/// <summary>
		/// Called by CallBack. With no subscribers the event is null and the update is dropped.
		/// </summary>
		internal void OnStatusUpdate(Int32 code, String param)
		{
            if (OnStatusUpdateEvent != null)
                OnStatusUpdateEvent(code, param);
		}


        // IGenProg method wrappers
        public Int32 AutoSetPortName(String portName)
        {
            // -1 is this wrapper's own result for "no server", returned without any COM call.
            if (ppGUI == null)
                return -1;
			
			return ppGUI.AutoSetPortName(portName);
        }

        public Int32 AutoSetDeviceFamily(String familyName)
        {
            if (ppGUI == null)
                return -1;
            
            return ppGUI.AutoSetDeviceFamily(familyName);
        }

        public Int32 AutoShowGUI()
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoShowGUI();
        }

        public Int32 SetHexFilePath(String hexFilePath)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetHexFilePath(hexFilePath);
        }

        public Int32 AutoSetDevice(String deviceName)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoSetDevice(deviceName);
        }

        public Int32 AutoAcquire(Int16 mode)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoAcquire(mode);
        }

        public Int32 GetLastError(out String strError)
        {
			// Out parameters must be assigned on every path, so strError is set to null in case
			// the early -1 return is taken.
			strError = null;
            if (ppGUI == null)
                return -1;

            return ppGUI.GetLastError(out strError);
        }

        public Int32 AutoSetVoltage(Int16 nVoltage)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoSetVoltage(nVoltage);
        }

        public Int32 AutoProgram()
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoProgram();

        }

        public Int32 IsBusy()
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.IsBusy();
        }

        public Int32 AutoVerify()
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoVerify();
        }

        public Int16 AutoGetCheckSum()
        {
            if (ppGUI == null)
                return -1;

            // With no server this returns -1 as an Int16.
            return ppGUI.AutoGetCheckSum();
       }

        public Int32 AutoRead(String readFilePath)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoRead(readFilePath);
        }

        public Int32 AutoRun()
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoRun();
       }

        public Int32 AutoHideGUI()
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.AutoHideGUI();
        }

        public Int32 SetProtocol(CyTransferMode protocol)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetProtocol(protocol);
        }

        public Int32 GetProtocol(out CyTransferMode protocol)
        {
            // Default returned with -1 when there is no server; otherwise the server's value
            // replaces it.
            protocol = CyTransferMode.I2C;
            if (ppGUI == null)
                return -1;

            return ppGUI.GetProtocol(out protocol);
        }

        public Int32 SetProgramMode(enumProgramMode mode)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetProgramMode(mode);
        }

        public Int32 GetProgramMode(out enumProgramMode mode)
        {
            mode = enumProgramMode.PowerCycle;
            if (ppGUI == null)
                return -1;

            return ppGUI.GetProgramMode(out mode);
        }


        public Int32 SetPower(enumVccSource mode, CyVTargVoltage voltage)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetPower(mode, voltage);
        }

        public Int32 GetPower(out enumVccSource mode, out CyVTargVoltage voltage)
        {
            // With no server, callers get -1 together with EXT and VTARG_1_8; check the return
            // before trusting either out value.
            mode = enumVccSource.EXT;
            voltage = CyVTargVoltage.VTARG_1_8;
            if (ppGUI == null)
                return -1;

            return ppGUI.GetPower(out mode, out voltage);
        }

        public Int32 SetClockSpeed(CyJtagClock speed)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetClockSpeed(speed);
        }

        public Int32 GetClockSpeed(out CyJtagClock speed)
        {
            // Fallback value for the no-server case only; the server overwrites it on a real call.
            speed = CyJtagClock.FREQ_01_5;
            if (ppGUI == null)
                return -1;

            return ppGUI.GetClockSpeed(out speed);
        }

        public Int32 SetVerification(enumSwitch mode)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetVerification(mode);
        }

        public Int32 GetVerification(out enumSwitch mode)
        {
            // Each Get of an on/off setting reports OFF when no server exists, the same as a real
            // OFF, so the -1 return is the only signal of a missing server.
            mode = enumSwitch.OFF;
            if (ppGUI == null)
                return -1;

            return ppGUI.GetVerification(out mode);
        }

        public Int32 SetOverride(enumSwitch mode)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetOverride(mode);
        }

        public Int32 GetOverride(out enumSwitch mode)
        {
            mode = enumSwitch.OFF;
            if (ppGUI == null)
                return -1;

            return ppGUI.GetOverride(out mode);
        }

        public Int32 SetAutoDetection(enumSwitch mode)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetAutoDetection(mode);
        }

        public Int32 GetAutoDetection(out enumSwitch mode)
        {
            mode = enumSwitch.OFF;
            if (ppGUI == null)
                return -1;

            return ppGUI.GetAutoDetection(out mode);
        }

        public Int32 SetMp3Handle(Int64 mp3Handle)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetMp3Handle(mp3Handle);
        }

		public Int32 SetProcessID(Int32 processID)
		{
			if (ppGUI == null)
				return -1;
	
			return ppGUI.SetProcessID(processID);
		}
	
        public Int32 SetHexFile(String hexFile)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.SetHexFile(hexFile);
        }

        public Int32 ClosePort()
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.ClosePort();
        }

        public Int32 SetJtagChainConfig(Int32 selectedDevice, UInt16[] Ir, UInt16[] Dr)
        {
            if (ppGUI == null)
                return -1;

            // The arrays are passed as given; their lengths and the meaning of selectedDevice are
            // left to the server.
            return ppGUI.SetJtagChainConfig(selectedDevice, Ir, Dr);
        }

        public Int32 StartProgram(String portName)
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.StartProgram(portName);
        }

        public Int32 Abort()
        {
            if (ppGUI == null)
                return -1;

            return ppGUI.Abort();
        }

        public Int32 StopPP()
        {
            if (ppGUI == null)
                return -1;

            // The server's result is saved before ReleaseServer, so it is returned even though the
            // connection is torn down right after.
            Int32 ret = ppGUI.StopPP();
            // Only the constructor calls CreateServer, so after this every method returns -1 and a
            // new wrapper is needed for further work.
            ReleaseServer();

            return ret;
        }


		// IPP methods
	    public void Advise([MarshalAs(UnmanagedType.Interface)] Object events)
        {
            if (ppGUI == null)
		        return;			

			// An object that does not implement IProgrammerEvents reaches the server as null.
			ppGUI.Advise(events as IProgrammerEvents);
        }

        public void UnAdvise()
        {
            // Does nothing when there is no server, which lets ReleaseServer call it without a
            // check.
            if (ppGUI == null)
		        return ;

			ppGUI.UnAdvise();
        }

        public Int32 _StartSelfTerminator(Int32 clientProcessID)
        {
            if (ppGUI == null)
                return -1;

            // Forwards the client process id unchanged; any handling of it happens inside the
            // server.
            return ppGUI._StartSelfTerminator(clientProcessID);
        }
    }
}
