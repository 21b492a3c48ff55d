namespace ScannerDashboardTab
{
	/// <summary>
	/// The tab's WPF application in its own AppDomain, created by the tab when the domain has none. It
	/// lives as long as the domain: closing the last window does not end it.
	/// </summary>
	public class Application : System.Windows.Application
	{
		public Application()
		{
			ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown;
		}
	}
}
