/*
 * Declares the managed view of a COM programming server's interface, so .NET code can drive the
 * server by casting a COM object to this type and calling through the runtime callable wrapper. On
 * each call the runtime converts inputs to COM types (strings to BSTR, objects to VARIANT), the
 * server runs, and outputs come back the same way in reverse. Most methods report a message
 * through a trailing strError string alongside an int result, and data blocks travel as
 * VARIANT-wrapped objects. Declaration order fixes each method's vtable slot and DispId fixes its
 * late-bound identifier, so members must keep the server's order; nothing here enforces a call
 * order.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace PP_COM_Wrapper;

/// <summary>
/// ComImport gives the interface no managed implementation. The Guid is the interface ID the
/// runtime asks for through QueryInterface when a COM object is cast to this type, and the cast
/// throws InvalidCastException if the object does not supply it. With no InterfaceType attribute
/// the interface is treated as dual, so the declared methods follow the IUnknown and IDispatch
/// slots, in declaration order.
/// </summary>
[System.Runtime.InteropServices.ComImport]
[System.Runtime.InteropServices.TypeLibType(4288)]
[System.Runtime.InteropServices.Guid("F0210235-145B-4FEF-858A-E88314D43B5E")]
public interface IPSoCProgrammerCOM_Object {
	/// <summary>
	/// Without PreserveSig the native HRESULT is hidden: a failing HRESULT is thrown as a matching
	/// .NET exception, often COMException, and the int returned here is the native method's final
	/// retval value, not the HRESULT. strError is an out BSTR that the marshaller converts to a
	/// .NET string and frees. The same pattern holds for every later method that returns int and
	/// ends in strError.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1)]
	int Acquire([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2)]
	int AcquireChip([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3)]
	int AcquireChipWithDelay([In] int delay,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The mode string is copied into a BSTR for the duration of the call and freed afterwards.
	/// Being passed [In], the caller's string is never changed, and a new value only comes back
	/// through GetAcquireMode's out parameter.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(4)]
	int SetAcquireMode([In] [MarshalAs(UnmanagedType.BStr)] string mode,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(5)]
	int GetAcquireMode([MarshalAs(UnmanagedType.BStr)] out string mode,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// UnmanagedType.Struct marshals the out object as a VARIANT, which the runtime turns into
	/// whatever managed type it holds: a SAFEARRAY becomes a .NET array, a BSTR becomes a string,
	/// and an empty VARIANT becomes null. Callers therefore null-check and cast the result
	/// themselves; the same applies to every later out object.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(6)]
	int GetPorts([MarshalAs(UnmanagedType.Struct)] out object ports,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(7)]
	int ReleaseChip([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(8)]
	int OpenPort([In] [MarshalAs(UnmanagedType.BStr)] string port,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// siliconID comes back as a VARIANT-wrapped object. GetDeviceMatchedList and
	/// GetDeviceListBySiliconID both declare their siliconID input as a VARIANT too, so the object
	/// received here can be handed straight to them without conversion on the managed side.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(9)]
	int GetSiliconId([MarshalAs(UnmanagedType.Struct)] out object siliconID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(10)]
	int ClosePort([MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// isOpen is returned as an int rather than a bool, so C# code has to compare it with zero; it
	/// cannot be cast to bool directly.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(11)]
	int IsPortOpen(out int isOpen,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Unlike most members it has no strError output, so the int result and any exception thrown
	/// for a failing HRESULT are the only report of what happened.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(12)]
	int _StartSelfTerminator([In] int clientProcessID);

	/// <summary>
	/// This returns the version text through an out parameter next to the int result, while Version
	/// further down returns its BSTR as the method's own return value.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(13)]
	int GetProgrammerVersion(
		[MarshalAs(UnmanagedType.BStr)] out string versionString,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(14)]
	int SetPowerVoltage([In] [MarshalAs(UnmanagedType.BStr)] string voltage,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(15)]
	int PowerOn([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(16)]
	int PowerOff([MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// GetPower1 and GetPower2 extend this call with one and two extra int voltage outputs under
	/// their own DispIds. All three keep power as the first output, so switching between them only
	/// adds trailing arguments.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(17)]
	int GetPower(out int power,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(18)]
	int GetProgrammerCapabilities(
		[MarshalAs(UnmanagedType.Struct)] out object caps,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// HEX_ReadFile declares the same parameter list under a different DispId. imageSize is an out
	/// int filled by the server, and strError still comes back when the call reports a problem.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(19)]
	int ReadHexFile([In] [MarshalAs(UnmanagedType.BStr)] string filename,
		out int imageSize,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// addr and size are plain ints and data returns as a VARIANT object. HEX_ReadData and the
	/// PSoC3_ReadHex and HEX_Read variants further down share this exact parameter shape.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(20)]
	int ReadHexData([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(21)]
	int ReadHexProtection([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The checksum is unsigned 16-bit here, but ReadHexChecksum_ and HEX_ReadChecksum return it as
	/// a signed short. The same bits 0xFFFF read as 65535 here and as -1 there, so compare values
	/// only after casting both to the same type, for example (ushort)value.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(22)]
	int ReadHexChecksum(out ushort checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(23)]
	int Calibrate([In] int calibrateIndex,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(24)]
	int EraseAll([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(25)]
	int ProtectAll([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(26)]
	int Protect([In] int bankID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(27)]
	int VerifyProtect([MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Three separate ints come back in one call together with strError; their order is blockSize,
	/// banks, blocksPerBank, and the compiler cannot catch swapped locals because all three share
	/// the int type.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(28)]
	int GetFlashCharacteristics(out int blockSize, out int banks,
		out int blocksPerBank,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The method name is lowercase and its out parameter shares the name checksum. CheckSum_
	/// declares the same block-based call with a signed short output instead of ushort.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(29)]
	int checksum([In] int blockID, out ushort checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Here the block comes before the bank, while ReadBlock1, WriteBlock1 and VerifyBlock1 take
	/// bank first. Every one of these arguments is an int, so a swapped pair still compiles and
	/// only misbehaves at run time.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(30)]
	int CheckSum1([In] int blockID, [In] int bank, out ushort checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(31)]
	int SetBank([In] int bank,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Three separate results come back: the int return value, the sscResult out value and
	/// strError. The "1" variant below adds a bank argument after blockID, in the same position as
	/// in CheckSum1.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(32)]
	int EraseBlock([In] int blockID, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(33)]
	int EraseBlock1([In] int blockID, [In] int bank, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(34)]
	int ReadBlock([In] int blockID,
		[MarshalAs(UnmanagedType.Struct)] out object data, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Unlike EraseBlock1 and CheckSum1, this variant takes bank before blockID. Both are ints, so
	/// the compiler cannot catch reversed arguments.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(35)]
	int ReadBlock1([In] int bank, [In] int blockID,
		[MarshalAs(UnmanagedType.Struct)] out object data, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The block is marshalled [In] as a VARIANT, so the runtime wraps whatever object is passed; a
	/// byte[] becomes a VARIANT holding a SAFEARRAY of unsigned bytes. Changes the server makes to
	/// it are not copied back to the caller.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(36)]
	int WriteBlock([In] int blockID,
		[In] [MarshalAs(UnmanagedType.Struct)] object block, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(37)]
	int WriteBlock1([In] int bank, [In] int blockID,
		[In] [MarshalAs(UnmanagedType.Struct)] object block, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Source and destination are given as two separate ints, hexBlockID and flashBlockID, so they
	/// can differ; the "1" variant below puts a bank argument between them.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(38)]
	int WriteBlockFromHex([In] int hexBlockID, [In] int flashBlockID,
		out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(39)]
	int WriteBlockFromHex1([In] int hexBlockID, [In] int bank,
		[In] int flashBlockID, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// XA is an extra int output returned beside the table object and sscResult, which gives
	/// callers four results to read after one call.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(40)]
	int TableRead([In] int tableID, out int XA,
		[MarshalAs(UnmanagedType.Struct)] out object table, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// verResult is a separate out int, so the int return value and the verification result have to
	/// be checked independently of each other.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(41)]
	int VerifyBlock([In] int blockID,
		[In] [MarshalAs(UnmanagedType.Struct)] object block, out int verResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(42)]
	int VerifyBlock1([In] int bank, [In] int blockID,
		[In] [MarshalAs(UnmanagedType.Struct)] object block, out int verResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(43)]
	int VerifyBlockFromHex([In] int hexBlockID, out int verResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The return attribute marshals the retval as a BSTR, so this string is the server's final out
	/// value; a failing HRESULT throws instead of returning, and there is no strError.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(44)]
	[return: MarshalAs(UnmanagedType.BStr)]
	string Version();

	/// <summary>
	/// ReadIO and WriteIO move VARIANT blocks described by an address and a size, whereas
	/// PSoC3_ReadIO and DAP_ReadIO transfer a single int per call.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(45)]
	int ReadIO([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(46)]
	int WriteIO([In] int addr,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(47)]
	int ReadRAM([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(48)]
	int WriteRAM([In] int addr,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(49)]
	int TestClock([In] int number,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// DispIds jump from 49 to 52 here with no gap method. Only declaration order decides vtable
	/// slots, and the numbers need not be contiguous; they only matter for late-bound calls.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(52)]
	int UpdateProgrammer([In] [MarshalAs(UnmanagedType.BStr)] string arguments,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// This variant adds an int cmd before the arguments string and returns blockNo as an extra out
	/// value under its own DispId.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(53)]
	int UpdateProgrammer1([In] int cmd,
		[In] [MarshalAs(UnmanagedType.BStr)] string arguments, out int blockNo,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(54)]
	int GetFamilyList([MarshalAs(UnmanagedType.Struct)] out object familyList,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(55)]
	int GetDeviceList(
		[In] [MarshalAs(UnmanagedType.BStr)] string family,
		[MarshalAs(UnmanagedType.Struct)] out object deviceList,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(56)]
	int ReadProtection([In] int bank,
		[MarshalAs(UnmanagedType.Struct)] out object block, out int sscResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Both file names are passed [In] as BSTRs; the only outputs are the int result and strError.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(57)]
	int RunFile([In] [MarshalAs(UnmanagedType.BStr)] string scriptFile,
		[In] [MarshalAs(UnmanagedType.BStr)] string reportFile,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(58)]
	int RunConsole([In] [MarshalAs(UnmanagedType.BStr)] string cmd,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// siliconID travels [In] as a VARIANT and deviceList returns as another VARIANT, so the input
	/// object is never replaced or updated by the call.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(59)]
	int GetDeviceMatchedList(
		[In] [MarshalAs(UnmanagedType.Struct)] object siliconID,
		[MarshalAs(UnmanagedType.Struct)] out object deviceList,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// This returns seven values through out parameters in one call; GetDeviceInfo1 returns a
	/// single CDeviceInfo instead, under its own DispId.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(60)]
	int GetDeviceInfo(
		[In] [MarshalAs(UnmanagedType.BStr)] string devNameDisp,
		[MarshalAs(UnmanagedType.BStr)] out string family, out int familyCode,
		out int pins, out int flashSize, out int acquireModes,
		[MarshalAs(UnmanagedType.Struct)] out object siliconIDs,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(61)]
	int WriteHexFile([In] [MarshalAs(UnmanagedType.BStr)] string filename,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(62)]
	int WriteHexData([In] int address,
		[In] [MarshalAs(UnmanagedType.Struct)] object block,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(63)]
	int WriteHexProtection([In] int address,
		[In] [MarshalAs(UnmanagedType.Struct)] object block,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(64)]
	int SetChipType([In] int familyID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// familyInfo is marshalled as a CFamilyInfo value according to that type's own declaration,
	/// not as a VARIANT like the object outputs.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(65)]
	int GetFamilyInfo(
		[In] [MarshalAs(UnmanagedType.BStr)] string familyName,
		out CFamilyInfo familyInfo,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(66)]
	int GetDeviceInfo1(
		[In] [MarshalAs(UnmanagedType.BStr)] string devNameDisp,
		out CDeviceInfo deviceInfo,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(67)]
	int GetPowerVoltage(
		[MarshalAs(UnmanagedType.BStr)] out string voltage,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(68)]
	int GetPower1(out int power, out int voltage,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The enum argument is passed as its underlying integer value, so any value cast to
	/// enumInterfaces reaches the server unchanged, even one that names no member.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(69)]
	int SetProtocol([In] enumInterfaces protocol,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(70)]
	int SetProtocolConnector([In] int connector,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// PSoC3_SetProtocolClock takes the same enumFrequencies argument under a different DispId.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(71)]
	int SetProtocolClock([In] enumFrequencies clock,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(72)]
	int GetProgrammerCapsByName(
		[In] [MarshalAs(UnmanagedType.BStr)] string portName,
		[MarshalAs(UnmanagedType.Struct)] out object caps,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(73)]
	int ProgrammerLedState([In] int ledNo, [In] int ledState,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(74)]
	int JTAG_EnumerateDevices([MarshalAs(UnmanagedType.Struct)] out object devices,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(75)]
	int SetAutoReset([In] int mode,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// voltage1 and voltage2 are both plain ints with no distinguishing type, so their order in the
	/// call decides which local receives which value.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(76)]
	int GetPower2(out int power, out int voltage1, out int voltage2,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// This is the signed 16-bit twin of checksum: the bits 0x8000 read as -32768 here but as 32768
	/// through the ushort version. CheckSum1_ pairs the same way with CheckSum1.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(77)]
	int CheckSum_([In] int blockID, out short checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(78)]
	int CheckSum1_([In] int blockID, [In] int bank, out short checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Same output as ReadHexChecksum but signed; HEX_ReadChecksum also returns a short, so only
	/// ReadHexChecksum yields the unsigned form.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(79)]
	int ReadHexChecksum_(out short checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(80)]
	int GetProgrammerRevID(out int revID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(81)]
	int ToggleReset([In] int polarity, [In] int duration,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// selectedDevice is a single unsigned byte, so values from 0 to 255 fit, and larger ints must
	/// be narrowed by the caller before the call.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(82)]
	int JTAG_SetChainConfig([In] byte selectedDevice,
		[In] [MarshalAs(UnmanagedType.Struct)] object Ir,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(83)]
	int JTAG_SetIR([In] int Ir,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// drIn goes [In] as a VARIANT while drOut arrives as a new VARIANT object; the input object is
	/// not updated in place. JTAG_ShiftIR has the same shape.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(84)]
	int JTAG_ShiftDR([In] int drSize,
		[In] [MarshalAs(UnmanagedType.Struct)] object drIn,
		[MarshalAs(UnmanagedType.Struct)] out object drOut,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(85)]
	int JTAG_ShiftIR([In] int irSize,
		[In] [MarshalAs(UnmanagedType.Struct)] object irIn,
		[MarshalAs(UnmanagedType.Struct)] out object irOut,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// ignoreRevisionID is a byte rather than a bool, so callers pass a number such as 0 or 1.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(90)]
	int GetDeviceListBySiliconID(
		[In] [MarshalAs(UnmanagedType.Struct)] object siliconID,
		[In] byte ignoreRevisionID,
		[MarshalAs(UnmanagedType.Struct)] out object deviceList,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(501)]
	int PSoC3_SetJtagChainConfig([In] byte selectedDevice,
		[In] [MarshalAs(UnmanagedType.Struct)] object IrDr,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(502)]
	int PSoC3_SetProtocolClock([In] enumFrequencies clock,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// ComAliasName only records the type library alias of the parameter's type; the enum still
	/// travels as its underlying integer value.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(503)]
	int PSoC3_GetSonosArrays(
		[In] [ComAliasName("PP_COM_Wrapper.enumSonosArrays")] enumSonosArrays arrayGroup,
		[MarshalAs(UnmanagedType.Struct)] out object arrays,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The outputs come back in the order rowSize, rowsPerArray, eccPresence. PSoC4_GetFlashInfo
	/// returns the first two in the reverse order.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(504)]
	int PSoC3_GetFlashArrayInfo([In] int arrayID, out int rowSize,
		out int rowsPerArray, out int eccPresence,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(505)]
	int PSoC3_WriteIO([In] int baseAddr, [In] int data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(506)]
	int PSoC3_ReadIO([In] int baseAddr, out int data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// PSoC3_PollIO1 below has the same parameter types, with the second argument named
	/// expectedMask instead of expectedData, so the compiler cannot tell a call to one from a call
	/// to the other.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(507)]
	int PSoC3_PollIO([In] int baseAddr, [In] int expectedData, [In] int timeOut,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(508)]
	int PSoC3_PollIO1([In] int baseAddr, [In] int expectedMask,
		[In] int timeOut,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(509)]
	int PSoC3_EraseAll([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(510)]
	int PSoC3_WriteNvlArray([In] int arrayID,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(511)]
	int PSoC3_GetJtagID([MarshalAs(UnmanagedType.Struct)] out object jtagID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// This declares the same five int outputs, in the same order, as HEX_ReadImageSizes; every one
	/// is an int, so the order of the out locals must match.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(512)]
	int PSoC3_ReadHexImageSizes(out int flashSize, out int configSize,
		out int eepromSize, out int nvlUserSize, out int nvlWoSize,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(513)]
	int PSoC3_ReadHexJtagID(
		[MarshalAs(UnmanagedType.Struct)] out object jtagID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(514)]
	int PSoC3_ReadHexNvlCustom([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(515)]
	int PSoC3_ReadHexNvlWo([In] int address, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(516)]
	int PSoC3_ReadHexEEPROM([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(517)]
	int PSoC3_ReadHexConfig([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(518)]
	int PSoC3_ReadNvlArray([In] int arrayID,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(519)]
	int PSoC3_GetEccStatus(out int status,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// PSoC3_WriteRow further down declares an identical parameter list under a different DispId,
	/// so only the method name selects which one is called.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(520)]
	int PSoC3_ProgramRow([In] int arrayID, [In] int rowID,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// eccSpace is an extra int input that ProgramRow and WriteRow do not take; data comes back as
	/// a VARIANT object.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(521)]
	int PSoC3_ReadRow([In] int arrayID, [In] int rowID, [In] int eccSpace,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(522)]
	int PSoC3_ProtectArray([In] int arrayID,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(523)]
	int PSoC3_ProtectAll([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(524)]
	int PSoC3_ReadProtection([In] int arrayID,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(525)]
	int PSoC3_VerifyProtect([MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The checksum is unsigned 32-bit here, while PSoC3_CheckSum_ returns it as a signed int. The
	/// bits 0x80000000 read as 2147483648 here and as -2147483648 there, so cast to one type before
	/// comparing.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(526)]
	int PSoC3_CheckSum([In] int arrayID, [In] int startRowID, [In] int noOfRows,
		out uint checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(527)]
	int PSoC3_ProgramRowFromHex([In] int arrayID, [In] int rowID,
		[In] int eccOption,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(528)]
	int PSoC3_VerifyRowFromHex([In] int arrayID, [In] int rowID,
		[In] int eccOption, out int verResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(529)]
	int PSoC3_WriteRow([In] int arrayID, [In] int rowID,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(530)]
	int PSoC3_AcquireChip([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(531)]
	int PSoC3_ReleaseChip([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(532)]
	int PSoC3_DebugPortConfig([In] int transferMode,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(533)]
	int PSoC3_ProgramRowFast([In] int arrayID, [In] int rowID, [In] int eccOption,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(534)]
	int PSoC3_Acquire([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(535)]
	int PSoC3_ReadHexExtra([MarshalAs(UnmanagedType.Struct)] out object extra,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(536)]
	int PSoC3_InitChip([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(537)]
	int PSoC3_EraseRow([In] int arrayID, [In] int rowID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(538)]
	int PSoC3_CheckSum_([In] int arrayID, [In] int startRowID, [In] int noOfRows,
		out int checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The outputs are in the order rowSize, rowsPerArray, matching PSoC3_GetFlashArrayInfo without
	/// its ECC output.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(539)]
	int PSoC3_GetEepromArrayInfo([In] int arrayID, out int rowSize,
		out int rowsPerArray,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(540)]
	int PSoC3_EraseSector([In] int arrayID, [In] int sectorID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// This HEX_ member sits with DispId 600 among the PSoC4_ calls, and its write counterpart
	/// comes at 617. Its position must stay here because declaration order, not name grouping,
	/// fixes the vtable slot.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(600)]
	int HEX_ReadChipProtection([MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(601)]
	int PSoC4_WriteRow([In] int rowID,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(602)]
	int PSoC4_ProgramRow([In] int rowID,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(603)]
	int PSoC4_EraseAll([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(604)]
	int PSoC4_CheckSum([In] int rowID, out int checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Two protection objects travel [In] as separate VARIANTs; PSoC4_ReadProtection returns the
	/// same pair as two out VARIANTs in the same order.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(605)]
	int PSoC4_WriteProtection(
		[In] [MarshalAs(UnmanagedType.Struct)] object flashProtect,
		[In] [MarshalAs(UnmanagedType.Struct)] object chipProtect,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(606)]
	int PSoC4_ReadRow([In] int rowID,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	// The server's member with DispId 607 is not declared here; this gap keeps its vtable slot,
	// so that the members after it stay in the server's slots.
	void _VtblGap1_1();

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(608)]
	int PSoC4_ReadProtection(
		[MarshalAs(UnmanagedType.Struct)] out object flashProtect,
		[MarshalAs(UnmanagedType.Struct)] out object chipProtect,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(609)]
	int PSoC4_ProtectAll([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(610)]
	int PSoC4_VerifyProtect([MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// rowsPerArray comes first here, whereas the PSoC3 array info calls return rowSize first; both
	/// are ints, so mixing up the order compiles without complaint.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(611)]
	int PSoC4_GetFlashInfo(out int rowsPerArray, out int rowSize,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(612)]
	int PSoC4_ProgramRowFromHex([In] int rowID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// verResult is separate from the int return value, as in the other Verify calls, so both have
	/// to be checked.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(613)]
	int PSoC4_VerifyRowFromHex([In] int rowID, out int verResult,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(614)]
	int PSoC4_WriteNvl([In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(615)]
	int PSoC4_ReadNvl([MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(616)]
	int PSoC4_GetSiliconID(
		[MarshalAs(UnmanagedType.Struct)] out object siliconID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(617)]
	int HEX_WriteChipProtection(
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// One call carries both directions: dataIN goes out as a VARIANT, readLen is an int, and
	/// dataOUT returns as a new VARIANT object.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1000)]
	int I2C_DataTransfer([In] int deviceAddr, [In] int mode, [In] int readLen,
		[In] [MarshalAs(UnmanagedType.Struct)] object dataIN,
		[MarshalAs(UnmanagedType.Struct)] out object dataOUT,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1001)]
	int I2C_SetSpeed([In] enumI2Cspeed speed,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The speed comes back through an out enum, so a value the server sends that names no
	/// enumI2Cspeed member still arrives as that raw number.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1002)]
	int I2C_GetSpeed(out enumI2Cspeed speed,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1003)]
	int I2C_GetDeviceList([MarshalAs(UnmanagedType.Struct)] out object deviceList,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1004)]
	int I2C_ResetBus([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1005)]
	int I2C_SendData([In] int deviceAddress,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1006)]
	int I2C_ReadData([In] int deviceAddress, [In] int readSize,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1007)]
	int I2C_SetTimeout([In] int timeOut,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1008)]
	int I2C_GetTimeout(out int timeOut,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// regAddr is a VARIANT object rather than an int, so a register address of several bytes can
	/// be passed as an array.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1009)]
	int I2C_ReadDataFromReg([In] int deviceAddr,
		[In] [MarshalAs(UnmanagedType.Struct)] object regAddr, [In] int readSize,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Unlike I2C_DataTransfer there is no device address, mode or length argument; everything the
	/// call needs travels inside dataIN.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1100)]
	int USB2IIC_DataTransfer(
		[In] [MarshalAs(UnmanagedType.Struct)] object dataIN,
		[MarshalAs(UnmanagedType.Struct)] out object dataOUT,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1101)]
	int USB2IIC_SendData([In] [MarshalAs(UnmanagedType.Struct)] object dataIN,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1102)]
	int USB2IIC_AsyncMode([In] int fMode,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1103)]
	int USB2IIC_AsyncMode1([In] int fMode,
		[In] [MarshalAs(UnmanagedType.Struct)] object extra,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Passing null for extra sends an empty VARIANT; the two enums go as their underlying integers
	/// and freq as a plain int.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1200)]
	int SPI_ConfigureBus([In] enumSpiBitOrder bitOrder, [In] enumSpiMode mode,
		[In] int freq, [In] [MarshalAs(UnmanagedType.Struct)] object extra,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1201)]
	int SPI_GetSupportedFreq(
		[MarshalAs(UnmanagedType.Struct)] out object freq,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(1202)]
	int SPI_DataTransfer([In] int mode,
		[In] [MarshalAs(UnmanagedType.Struct)] object dataIN,
		[MarshalAs(UnmanagedType.Struct)] out object dataOUT,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// This low-level call has no strError output; its int result, the tdo object and any exception
	/// thrown for a failing HRESULT are all the caller gets back.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2010)]
	int jtagio([In] byte read, [In] [MarshalAs(UnmanagedType.Struct)] object tdi_tms,
		[MarshalAs(UnmanagedType.Struct)] out object tdo);

	/// <summary>
	/// jtagior through swdiow exchange single ints at an int address and, like jtagio, return no
	/// error text.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2011)]
	int jtagior([In] int address, out int data);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2012)]
	int jtagiow([In] int address, [In] int data);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2013)]
	int swdior([In] int address, out int data);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2014)]
	int swdiow([In] int address, [In] int data);

	/// <summary>
	/// swdior_raw and swdiow_raw share one shape: a VARIANT in and a new VARIANT out, with no
	/// strError.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2015)]
	int swdior_raw([In] [MarshalAs(UnmanagedType.Struct)] object input,
		[MarshalAs(UnmanagedType.Struct)] out object output);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2016)]
	int swdiow_raw([In] [MarshalAs(UnmanagedType.Struct)] object input,
		[MarshalAs(UnmanagedType.Struct)] out object output);

	/// <summary>
	/// SetMp3Handle and SetMp3OwnerPID each take a single int and return only an int, with no error
	/// text.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2017)]
	int SetMp3Handle([In] int mp3Handle);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2018)]
	int SetMp3OwnerPID([In] int mp3OwnerPID);

	/// <summary>
	/// dataIN is marshalled [In], so the caller's object is not changed; the reply arrives only
	/// through dataOUT.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2019)]
	int SWD_SendPacket([In] [MarshalAs(UnmanagedType.Struct)] object dataIN,
		[MarshalAs(UnmanagedType.Struct)] out object dataOUT,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2020)]
	int SWD_LineReset([MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// mode is an enum passed as its underlying integer, and extra may be null, which sends an
	/// empty VARIANT.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2021)]
	int SWV_Setup([In] enumSWVMode mode, [In] int targetFreq,
		[In] [MarshalAs(UnmanagedType.Struct)] object extra,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(2022)]
	int SWV_ReadData([MarshalAs(UnmanagedType.Struct)] out object dataOUT,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3010)]
	int HEX_ReadConfig([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3011)]
	int HEX_ReadExtra([MarshalAs(UnmanagedType.Struct)] out object extra,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3012)]
	int HEX_ReadEEPROM([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3013)]
	int HEX_ReadImageSizes(out int flashSize, out int configSize,
		out int eepromSize, out int nvlUserSize, out int nvlWoSize,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3014)]
	int HEX_ReadJtagID([MarshalAs(UnmanagedType.Struct)] out object jtagID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3015)]
	int HEX_ReadNvlCustom([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3016)]
	int HEX_ReadNvlWo([In] int address, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3017)]
	int HEX_ReadFile([In] [MarshalAs(UnmanagedType.BStr)] string filename,
		out int imageSize,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3018)]
	int HEX_ReadData([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3019)]
	int HEX_ReadChecksum(out short checksum,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3020)]
	int HEX_ReadProtection([In] int addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3021)]
	int HEX_WriteData([In] int address,
		[In] [MarshalAs(UnmanagedType.Struct)] object block,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3022)]
	int HEX_WriteProtection([In] int address,
		[In] [MarshalAs(UnmanagedType.Struct)] object block,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3023)]
	int HEX_WriteFile([In] [MarshalAs(UnmanagedType.BStr)] string filename,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// Two values come back together: the file type as an enumHexFileType and the version as an
	/// unsigned 32-bit int.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3024)]
	int HEX_FileVersion(out enumHexFileType hexFileType, out uint hexFileVersion,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// addr is a uint here, while HEX_WriteData takes an int address. An address of 0x80000000
	/// passes directly as 2147483648; through an int parameter it would need an unchecked cast to
	/// -2147483648.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3025)]
	int HEX_WriteBlock([In] uint addr,
		[In] [MarshalAs(UnmanagedType.Struct)] object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The address is unsigned but size stays a signed int, matching the other Read calls.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3026)]
	int HEX_ReadBlock([In] uint addr, [In] int size,
		[MarshalAs(UnmanagedType.Struct)] out object data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3027)]
	int HEX_WriteEEPROM([In] int address,
		[In] [MarshalAs(UnmanagedType.Struct)] object block,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// The DAP_ calls from here through DAP_GetJtagID repeat the parameter shapes of PSoC3_Acquire,
	/// AcquireChip, InitChip, WriteIO, ReadIO, PollIO, PollIO1, ReleaseChip and GetJtagID under
	/// their own DispIds.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3100)]
	int DAP_Acquire([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3101)]
	int DAP_AcquireChip([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3102)]
	int DAP_InitChip([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3103)]
	int DAP_WriteIO([In] int baseAddr, [In] int data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3104)]
	int DAP_ReadIO([In] int baseAddr, out int data,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3105)]
	int DAP_PollIO([In] int baseAddr, [In] int expectedData, [In] int timeOut,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3106)]
	int DAP_PollIO1([In] int baseAddr, [In] int expectedMask,
		[In] int timeOut,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3107)]
	int DAP_ReleaseChip([MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3108)]
	int DAP_GetJtagID([MarshalAs(UnmanagedType.Struct)] out object jtagID,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// mode is a VARIANT object, not an int; DAP_AcquireChip2 below declares the same signature
	/// under another DispId.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3109)]
	int DAP_AcquireChip1([In] [MarshalAs(UnmanagedType.Struct)] object mode,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	/// <summary>
	/// address and status are single unsigned bytes, so addresses from 0 to 255 fit, while data is
	/// a full int. DAP_ReadRaw mirrors this, returning data instead of taking it.
	/// </summary>
	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3110)]
	int DAP_WriteRaw([In] byte address, [In] int data, out byte status,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3111)]
	int DAP_ReadRaw([In] byte address, out int data, out byte status,
		[MarshalAs(UnmanagedType.BStr)] out string strError);

	[MethodImpl(MethodImplOptions.InternalCall)]
	[DispId(3112)]
	int DAP_AcquireChip2([In] [MarshalAs(UnmanagedType.Struct)] object mode,
		[MarshalAs(UnmanagedType.BStr)] out string strError);
}
