/*
 * Main window that builds a Document when it loads, attaches a FormClassic view to it, then
 * initializes it. If initialization returns a negative code, the error text is shown and the
 * application exits. Otherwise the form records a successful start and raises Event_FormLoaded to
 * its subscribers. On close, the document is finalized only after a successful start.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Clock_Programmer
{
	[System.Runtime.InteropServices.ComVisible(false)]
	public class FormMain : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;
		public OpenFileDialog openFileDialog;
		public SaveFileDialog saveFileDialog;
		public SaveFileDialog saveJedecDialog;
		private Document doc;
		private bool fStartedAsCOM = false;
		private bool fStartedSuccessfully = false;
		public delegate void SetFormLoadedStatus();
		private SetFormLoadedStatus onFormLoaded = null;

		protected override void Dispose( bool disposing )
		{
			if( disposing && components != null )
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}


		#region Windows Form Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormMain));
			this.openFileDialog = new OpenFileDialog();
			this.saveFileDialog = new SaveFileDialog();
			this.saveJedecDialog = new SaveFileDialog();
			this.SuspendLayout();
			// 
			// openFileDialog
			// 
			this.openFileDialog.Filter = "JEDEC files (*.jed)|*.jed|All files (*.*)|*.*";
			this.openFileDialog.Title = "Open JEDEC file";
			// 
			// saveFileDialog
			// 
			this.saveFileDialog.Filter = "TXT files (*.txt)|*.txt|All files (*.*)|*.*";
			this.saveFileDialog.Title = "Save Log As...";
			// 
			// saveJedecDialog
			// 
			this.saveJedecDialog.Filter = "JEDEC files (*.jed)|*.jed|All files (*.*)|*.*";
			this.saveJedecDialog.Title = "Save JEDEC As...";
			// 
			// FormMain
			// 
			this.ClientSize = new System.Drawing.Size(336, 220);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MinimumSize = new System.Drawing.Size(0, 120);
			this.Name = "FormMain";
			this.Text = "Clock Programmer";
			this.FormClosed += new FormClosedEventHandler(this.FormMain_FormClosed);
			this.Shown += new EventHandler(this.FormMain_Shown);
			this.Load += new System.EventHandler(this.FormDoc_Load);
			this.ResumeLayout(false);
		}
		#endregion


		/// <summary>
		/// Synchronized accessors serialize subscribing and unsubscribing on onFormLoaded. Handlers
		/// are invoked once, at the end of a successful load.
		/// </summary>
		public event SetFormLoadedStatus Event_FormLoaded
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add { onFormLoaded += value; }
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove { onFormLoaded -= value; }
		}


		// CTor
		public FormMain()
		{
			// Required for Windows Form Designer support
			InitializeComponent();
		}


		/// <summary>
		/// Treats any non-negative HRESULT-style code as success, so 0 passes and -1 fails.
		/// </summary>
		private bool SUCCEEDED( int hr )
		{
			return hr >= 0;
		}


		/// <summary>
		/// Returns null until FormDoc_Load has created the document.
		/// </summary>
		public IDocument GetDocument()
		{
			return doc;
		}


		// Called by app_COM
		public void SetStartedAsCOM( bool mode )
		{
			fStartedAsCOM = mode;
		}


		private void FormDoc_Load( object sender, EventArgs e )
		{
			doc = new Document();
			doc.SetMainForm( this );

			// this AddView order matters: FormClassic must be shown (added) first
			FormClassic fView = new FormClassic();
			doc.AddView( fView );
			string strError;
			int hr = doc.Initialize( out strError );
			if ( SUCCEEDED( hr ) == false )
			{
				System.Windows.Forms.MessageBox.Show( strError, "Error!", 
					System.Windows.Forms.MessageBoxButtons.OK,
					System.Windows.Forms.MessageBoxIcon.Error );
				// Exit closes the forms, which runs FormMain_FormClosed. Returning here leaves
				// fStartedSuccessfully false, so Finalize is skipped and the loaded event is not
				// raised.
				Application.Exit();
				return;
			}
			fStartedSuccessfully = true;

			// Tell anyone who listens - that we are done loading
			if (onFormLoaded != null)
				onFormLoaded(); // raise event
		}


		private void FormMain_FormClosed( object sender, FormClosedEventArgs e )
		{
			if ( fStartedSuccessfully == true )
				doc.Finalize();
		}


		private void FormMain_Shown( object sender, EventArgs e )
		{
			// This makes an image appear in bottom screen - which was not visible prior to this!
			Application.DoEvents();
		}
	}
}
