/*
 * Enables visual styles, then runs Form1 until it closes and returns exit code 0.
 */
using System;
using System.Windows.Forms;
using Hygrolink;

internal class Module1
{
	[STAThread]
	internal static int Main(string[] args)
	{
		Application.EnableVisualStyles();
		Application.SetCompatibleTextRenderingDefault(false);
		Application.Run(new Form1());
		return 0;
	}
}
