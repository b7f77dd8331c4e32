/*
 * Builds a command bar with two device choosers and one button per document job, plus a log list
 * below it. Each button click first pushes the selected family and type to the document, then runs
 * its job under a wait cursor. The handlers use doc and mainForm, so SetDocument must run before
 * any click. Log rows arrive through AddLogRow.
 */
using System;
using System.Windows.Forms;
using ClockProgrammerLibrary;

namespace Clock_Programmer
{
	/// <summary>
	/// The classic view: the device, one button a command and the log. It asks for paths with the main
	/// form's dialogs and hands them to the document.
	/// </summary>
	public class FormClassic : System.Windows.Forms.Form
	{
		private FlowLayoutPanel panelCommands;
		private ComboBox comboBoxFamily;
		private ComboBox comboBoxType;
		private ListView listViewLog;
		private Document doc;
		private FormMain mainForm;

		public FormClassic()
		{
			InitializeComponent();
		}

		private void InitializeComponent()
		{
			this.panelCommands = new FlowLayoutPanel();
			this.comboBoxFamily = new ComboBox();
			this.comboBoxType = new ComboBox();
			this.listViewLog = new ListView();
			this.SuspendLayout();
			// 
			// comboBoxFamily, comboBoxType
			// 
			foreach ( ClockProgrammerOperations.devicefamilyInfo family in Enum.GetValues( typeof( ClockProgrammerOperations.devicefamilyInfo ) ) )
				if ( family != ClockProgrammerOperations.devicefamilyInfo.NONE )
					this.comboBoxFamily.Items.Add( family );
			this.comboBoxFamily.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboBoxFamily.Name = "comboBoxFamily";
			this.comboBoxFamily.SelectedIndex = 0;
			this.comboBoxFamily.Width = 130;
			this.comboBoxType.Items.AddRange( new object[] { ClockProgrammerOperations.deviceTypeInfo.OTP, ClockProgrammerOperations.deviceTypeInfo.MTP } );
			this.comboBoxType.DropDownStyle = ComboBoxStyle.DropDownList;
			this.comboBoxType.Name = "comboBoxType";
			this.comboBoxType.SelectedIndex = 0;
			this.comboBoxType.Width = 60;
			// 
			// panelCommands
			// 
			this.panelCommands.AutoSize = true;
			this.panelCommands.Dock = DockStyle.Top;
			this.panelCommands.Controls.Add( this.comboBoxFamily );
			this.panelCommands.Controls.Add( this.comboBoxType );
			AddCommand( "Connect", delegate { return doc.Connect(); } );
			AddCommand( "Disconnect", delegate { return doc.Disconnect(); } );
			AddCommand( "Open JEDEC", delegate { return AskPath( mainForm.openFileDialog ) ? doc.OpenJedec( mainForm.openFileDialog.FileName ) : 0; } );
			AddCommand( "Read", delegate { return doc.Read(); } );
			AddCommand( "Save JEDEC", delegate { return AskPath( mainForm.saveJedecDialog ) ? doc.SaveJedec( mainForm.saveJedecDialog.FileName ) : 0; } );
			AddCommand( "Verify", delegate { return doc.Verify(); } );
			AddCommand( "Program", delegate { return doc.Program(); } );
			AddCommand( "Checksum", delegate { return doc.Checksum(); } );
			AddCommand( "Save Log", delegate { return AskPath( mainForm.saveFileDialog ) ? doc.SaveLog( mainForm.saveFileDialog.FileName ) : 0; } );
			// 
			// listViewLog
			// 
			this.listViewLog.Columns.Add( "Time", 60 );
			this.listViewLog.Columns.Add( "Action", 130 );
			this.listViewLog.Columns.Add( "Result", 400 );
			this.listViewLog.Dock = DockStyle.Fill;
			this.listViewLog.FullRowSelect = true;
			this.listViewLog.Name = "listViewLog";
			this.listViewLog.View = View.Details;
			// 
			// FormClassic
			// 
			this.Controls.Add( this.listViewLog );
			this.Controls.Add( this.panelCommands );
			this.Name = "FormClassic";
			this.Text = "Classic";
			this.ResumeLayout( false );
			this.PerformLayout();
		}

		private void AddCommand( string text, Func<int> job )
		{
			Button button = new Button();
			button.AutoSize = true;
			button.Text = text;
			button.Click += delegate
			{
				doc.SetDevice( (ClockProgrammerOperations.devicefamilyInfo)comboBoxFamily.SelectedItem,
					(ClockProgrammerOperations.deviceTypeInfo)comboBoxType.SelectedItem );
				Cursor = Cursors.WaitCursor;
				job();
				Cursor = Cursors.Default;
			};
			this.panelCommands.Controls.Add( button );
		}

		private bool AskPath( FileDialog dialog )
		{
			return dialog.ShowDialog( mainForm ) == DialogResult.OK;
		}

		public void SetDocument( Document doc, FormMain mainForm )
		{
			this.doc = doc;
			this.mainForm = mainForm;
		}

		public void AddLogRow( string[] row )
		{
			// Adds the row, then scrolls the list so the newest entry stays in view.
			listViewLog.EnsureVisible( listViewLog.Items.Add( new ListViewItem( row ) ).Index );
		}
	}
}
