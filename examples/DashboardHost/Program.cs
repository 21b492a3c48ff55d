// Does the dashboard's part for the 001 plug-in: asks TabPageProvider for its pages and shows the
// first page's content (004's tab) in a window. The plug-in loads the tab from the install folder
// (registry value InstallLocation under HKLM\SOFTWARE\TeldeTo\Scanner): point it at this
// program's output folder, which holds Scanner.DashboardTab.dll and the disk service's disks.xml.
using System;
using System.Windows;
using Microsoft.WindowsServerSolutions.Administration.ObjectModel;
using ScannerWss61;

static class Program
{
	[STAThread]
	static void Main()
	{
		var provider = new TabPageProvider();
		var page = (ControlRendererPage)((object[])provider.GetPages())[0];
		new Application().Run(new Window { Title = page.DisplayName, Width = 800, Height = 600, Content = page.GetContent().Element });
	}
}
