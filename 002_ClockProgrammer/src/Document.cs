using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using ClockProgrammerLibrary;
using PP_COM_Wrapper;

namespace Clock_Programmer
{
	/// <summary>
	/// Holds the programmer and the clock programmer's operations on it, and passes the log on to the views.
	/// </summary>
	public class Document : IDocument
	{
		private FormMain mainForm;
		private List<FormClassic> views = new List<FormClassic>();
		private List<string[]> logRows = new List<string[]>();
		private PSoCProgrammerCOM_ObjectClass pp;
		private ClockProgrammerOperations ops;

		public void SetMainForm( FormMain form )
		{
			mainForm = form;
		}

		public void AddView( FormClassic view )
		{
			views.Add( view );
			view.SetDocument( this, mainForm );
			view.TopLevel = false;
			view.FormBorderStyle = FormBorderStyle.None;
			view.Dock = DockStyle.Fill;
			mainForm.Controls.Add( view );
			view.Show();
		}

		/// <summary>
		/// Opens the first programmer port and selects I2C. On failure the result is negative and strError
		/// holds the programmer's text.
		/// </summary>
		public int Initialize( out string strError )
		{
			pp = new PSoCProgrammerCOM_ObjectClass();
			object ports;
			int hr = pp.GetPorts( out ports, out strError );
			if ( hr < 0 )
				return hr;
			string[] portNames = (string[])ports;
			if ( portNames.Length == 0 )
			{
				strError = "No programmer is connected";
				return -1;
			}
			hr = pp.OpenPort( portNames[0], out strError );
			if ( hr < 0 )
				return hr;
			hr = pp.SetProtocol( enumInterfaces.IF_I2C, out strError );
			if ( hr < 0 )
				return hr;

			ops = new ClockProgrammerOperations( pp );
			ops.Event_AppendTextToLog += new ClockProgrammerOperations.SetLogDelegate( AppendLog );
			return 0;
		}

		public void Finalize()
		{
			string strError;
			if ( pp != null )
				pp.ClosePort( out strError );
		}

		private void AppendLog( string actions, string results, bool showTime )
		{
			string[] row = { showTime ? DateTime.Now.ToString( "HH:mm:ss" ) : "", actions, results };
			logRows.Add( row );
			foreach ( FormClassic view in views )
				view.AddLogRow( row );
		}

		/// <summary>The daughter board's id is the family's code.</summary>
		public void SetDevice( ClockProgrammerOperations.devicefamilyInfo family, ClockProgrammerOperations.deviceTypeInfo type )
		{
			ops.SetDevice( family.ToString() );
			ops.SetFamily( (int)family, (int)type );
			ops.SetDBId( (int)family );
		}

		public int Connect() { return ops.Connect(); }
		public int Disconnect() { return ops.Disconnect(); }
		public int Read() { return ops.Read(); }
		public int Verify() { return ops.Verify(); }
		public int Program() { return ops.Program(); }
		public int Checksum() { return ops.CheckSum(); }

		public int OpenJedec( string path )
		{
			ops.SetLoadJedFile( path );
			return ops.Load();
		}

		public int SaveJedec( string path )
		{
			ops.SetSaveJedFile( path );
			return ops.Save();
		}

		/// <summary>Writes the log's rows as the view shows them, one line a row, columns separated by tabs.</summary>
		public int SaveLog( string path )
		{
			List<string> lines = new List<string>();
			foreach ( string[] row in logRows )
				lines.Add( string.Join( "\t", row ) );
			try
			{
				File.WriteAllLines( path, lines );
			}
			catch ( Exception ex )
			{
				AppendLog( "Log is not saved", ex.Message, true );
				return ClockProgrammerOperations.E_FAIL;
			}
			return ClockProgrammerOperations.S_OK;
		}
	}
}
