using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using CoveUtil;
using CoveUtil.OmniStore;
using CoveUtil.OmniStore.Accessors;
using ScannerComm;
using ScannerComm.Info;
using ScannerDashboardTab.UI.Controls.Model;

namespace ScannerDashboardTab
{
	public enum ServiceStates { Connecting, Starting, Running, Error, InvalidCredentials }

	/// <summary>
	/// The client's shared state: the store mirrored from the disk service, the service's state and
	/// licence, and the open windows.
	/// </summary>
	public static class Main
	{
		static readonly WeakHandlers<ServiceStateChangedEventArgs> ServiceStateChangedHandlers = new WeakHandlers<ServiceStateChangedEventArgs>();
		static readonly WeakHandlers<SerializationErrorChangedEventArgs> SerializationErrorChangedHandlers = new WeakHandlers<SerializationErrorChangedEventArgs>();
		static int Started;

		public static Store Store { get; } = new Store();
		/// <summary>The open windows (kept by WindowCollection itself, so that Main's non-WPF parts load without WPF).</summary>
		public static WindowCollection WindowList => WindowCollection.Open;
		public static ServiceStates ServiceState { get; private set; }
		/// <summary>Why the service's data could not be read; null when it could.</summary>
		public static string SerializationError { get; private set; }
		/// <summary>When the service was started; MinValue while unknown.</summary>
		public static DateTime BootStartedAt { get; private set; }
		public static Computers Computers { get; } = new Computers();
		public static LicenseMonitor License { get; } = new LicenseMonitor(Store);
		public static bool IsInDesignMode => DesignerProperties.GetIsInDesignMode(new DependencyObject());

		public static event EventHandler<ServiceStateChangedEventArgs> ServiceStateChangedWeak
		{
			add { ServiceStateChangedHandlers.Add(value); }
			remove { ServiceStateChangedHandlers.Remove(value); }
		}

		public static event EventHandler<SerializationErrorChangedEventArgs> SerializationErrorChangedWeak
		{
			add { SerializationErrorChangedHandlers.Add(value); }
			remove { SerializationErrorChangedHandlers.Remove(value); }
		}

		/// <summary>
		/// Starts the disk service on the disk-description file that the settings name (once), connects
		/// to it and mirrors its store.
		/// </summary>
		public static void Start()
		{
			if (Interlocked.Exchange(ref Started, 1) == 1) return;
			Computers.ConnectingComputer = new Computer(Environment.MachineName);
			ThreadPool.QueueUserWorkItem(_ =>
			{
				BootStartedAt = DateTime.Now;
				SetServiceState(ServiceStates.Starting);
				try
				{
					Comm.Connect(new DiskService(MySettings.Default.DiskDescriptionFilePath));
					UpdateStore(true, false);
					SetServiceState(ServiceStates.Running);
				}
				catch (InvalidOperationException ex) when (ex.InnerException != null)
				{
					// The XML serializer wraps what it could not read.
					SerializationError = ex.InnerException.Message;
					SerializationErrorChangedHandlers.Raise(null, new SerializationErrorChangedEventArgs());
					SetServiceState(ServiceStates.Error);
				}
				catch (Exception ex)
				{
					Trace.TraceError("The disk service did not start: {0}", ex.Message);
					SetServiceState(ServiceStates.Error);
				}
			});
		}

		static void SetServiceState(ServiceStates state)
		{
			ServiceState = state;
			ServiceStateChangedHandlers.Raise(null, new ServiceStateChangedEventArgs());
		}

		/// <summary>Mirrors the service's store into <see cref="Store"/>: unless forced, only when behind; in the background when asked.</summary>
		public static void UpdateStore(bool Force, bool InBackground)
		{
			if (InBackground)
				ThreadPool.QueueUserWorkItem(_ => Comm.Create().UpdateStore(Store, Force));
			else
				Comm.Create().UpdateStore(Store, Force);
		}

		public static void OpenWebsite(Uri Uri)
		{
			Process.Start(new ProcessStartInfo(Uri.AbsoluteUri) { UseShellExecute = true });
		}

		/// <summary>An image of this assembly's Images folder.</summary>
		public static ImageSource GetImageSource(string FileName)
		{
			return new BitmapImage(new Uri("pack://application:,,,/Scanner.DashboardTab;component/Images/" + FileName));
		}

		public class ServiceStateChangedEventArgs : EventArgs
		{
		}

		public class SerializationErrorChangedEventArgs : EventArgs
		{
		}
	}

	/// <summary>The open windows; a window leaves the list when it closes.</summary>
	public class WindowCollection : Collection<Window>
	{
		internal static readonly WindowCollection Open = new WindowCollection();

		protected override void InsertItem(int index, Window item)
		{
			item.Closed += (s, e) => Remove(item);
			base.InsertItem(index, item);
		}
	}

	public class Computers
	{
		/// <summary>The computer whose service this client connects to.</summary>
		public IComputer ConnectingComputer { get; set; }
	}

	public class Computer : IComputer
	{
		public Computer(string name) { Name = name; }
		public string Name { get; }
	}

	/// <summary>The service's update-check info and the licence status of its activation.</summary>
	public class LicenseMonitor : SingleItem<UpdateCheckInfo>, INotifyPropertyChanged
	{
		public LicenseMonitor(Store store) : base(store) { Activation = new SingleItem<ActivationId>(store); }

		readonly SingleItem<ActivationId> Activation;

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>Null until the service has stored its activation.</summary>
		public global::License.Validation.LicenseStatus? LicenseStatus =>
			Activation.Item == null ? (global::License.Validation.LicenseStatus?)null : global::License.Validation.LicenseStatus.Validate(Activation.Item.Id.ToString());

		protected override void OnChanged()
		{
			base.OnChanged();
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(""));
		}
	}
}
