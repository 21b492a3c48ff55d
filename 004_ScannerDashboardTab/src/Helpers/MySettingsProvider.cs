/*
 * Exposes the application's default settings object as a static Settings property, so callers
 * reach it through this class.
 */
using System.ComponentModel.Design;
using System.Diagnostics;

namespace Helpers
{
	[DebuggerNonUserCode]
	internal static class MySettingsProvider
	{
		[HelpKeyword("My.Settings")]
		internal static ScannerDashboardTab.MySettings Settings
		{
			get
			{
				return ScannerDashboardTab.MySettings.Default;
			}
		}
	}
}
