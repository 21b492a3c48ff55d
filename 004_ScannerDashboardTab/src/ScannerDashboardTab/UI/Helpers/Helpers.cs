using System;
using System.Collections.Generic;
using System.Windows;

namespace ScannerDashboardTab.UI.Helpers
{
	/// <summary>Remembers where each kind of window was when it closed and puts the next one there.</summary>
	public static class WindowState
	{
		static readonly Dictionary<string, Rect> Placements = new Dictionary<string, Rect>();

		/// <param name="Key">The name the placement is kept under; null: the window's type.</param>
		/// <param name="DefaultSize">The size of the first window of its kind; null: its own.</param>
		/// <param name="RestoreSize">False: only the position is restored.</param>
		public static void Register(Window Window, string Key = null, Size? DefaultSize = null, bool RestoreSize = true)
		{
			Key = Key ?? Window.GetType().FullName;
			Rect placement;
			lock (Placements)
			{
				if (Placements.TryGetValue(Key, out placement))
				{
					Window.WindowStartupLocation = WindowStartupLocation.Manual;
					Window.Left = placement.Left;
					Window.Top = placement.Top;
					if (RestoreSize)
					{
						Window.Width = placement.Width;
						Window.Height = placement.Height;
					}
				}
				else if (DefaultSize.HasValue)
				{
					Window.Width = DefaultSize.Value.Width;
					Window.Height = DefaultSize.Value.Height;
				}
			}
			Window.Closing += (s, e) => { lock (Placements) Placements[Key] = Window.RestoreBounds; };
		}
	}

	/// <summary>Closes the registered windows when the disk service stops running.</summary>
	public static class ConnectionState
	{
		static readonly List<Window> Windows = new List<Window>();

		static ConnectionState()
		{
			Main.ServiceStateChangedWeak += Main_ServiceStateChanged;
		}

		public static void Register(Window Window)
		{
			lock (Windows) Windows.Add(Window);
			Window.Closed += (s, e) => { lock (Windows) Windows.Remove(Window); };
		}

		static void Main_ServiceStateChanged(object sender, Main.ServiceStateChangedEventArgs e)
		{
			if (Main.ServiceState == ServiceStates.Running) return;
			lock (Windows)
				foreach (var window in Windows.ToArray())
					window.Dispatcher.BeginInvoke(new Action(window.Close));
		}
	}

	public static class Themes
	{
		/// <summary>The tab's theme: the styles of its controls.</summary>
		public static ResourceDictionary Current { get; } = new ResourceDictionary { Source = new Uri("/Scanner.DashboardTab;component/ScannerDashboardTab/UI/Helpers/Theme.xaml", UriKind.Relative) };

		public static void ApplyCurrentTheme(Window Window)
		{
			Window.Resources.MergedDictionaries.Add(Current);
		}
	}
}
