using ClockProgrammerLibrary;

namespace Clock_Programmer
{
	/// <summary>
	/// The document's operations, as FormMain.GetDocument hands them out. The jobs return S_OK (0) or
	/// E_FAIL (-1) and log their results.
	/// </summary>
	public interface IDocument
	{
		void SetDevice( ClockProgrammerOperations.devicefamilyInfo family, ClockProgrammerOperations.deviceTypeInfo type );
		int Connect();
		int Disconnect();
		int OpenJedec( string path );
		int Read();
		int SaveJedec( string path );
		int Verify();
		int Program();
		int Checksum();
		int SaveLog( string path );
	}
}
