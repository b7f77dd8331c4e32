/*
 * Starts the application on an STA thread with FormMain as its main window.
 */
using System;
using System.Windows.Forms;

namespace Clock_Programmer
{
	static class Program
	{
		[STAThread]
		static void Main()
		{
			Application.EnableVisualStyles();
			Application.Run( new FormMain() );
		}
	}
}
