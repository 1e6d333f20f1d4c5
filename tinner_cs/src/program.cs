/*
 * Starts the message loop with tinner_form as the main window.
 */
using System;
using System.Windows.Forms;


namespace tinner_cs
{
	static class program
	{
		[STAThread]
		static void Main()
		{
			Application.Run(new tinner_form());
		}
	}
}
