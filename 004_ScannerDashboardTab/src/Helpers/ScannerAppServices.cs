/*
 * Gives static, lazily created access to the running application, machine, user, log and a set of
 * the program's windows. Computer, User, Log and Windows each read a ContextInstance holder, which
 * creates its object with Activator on the first read whose stored value is null and then hands
 * back that same object. WindowCollection keeps one cached instance per window type. Reading a
 * window property creates that window on demand. Writing null to it drops the cached reference, so
 * the next read builds a fresh window.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using ScannerDashboardTab.UI;

namespace Helpers
{
	internal static class ScannerAppServices
	{
		/// <summary>
		/// Each holder is created once, with the class, and is shared by all callers of the
		/// matching property below; the objects the holders hand out are not built until a property
		/// is first read.
		/// </summary>
		private static InstanceHolders.ContextInstance<Microsoft.VisualBasic.Devices.Computer> _computer = new InstanceHolders.ContextInstance<Microsoft.VisualBasic.Devices.Computer>();
		private static InstanceHolders.ContextInstance<Microsoft.VisualBasic.ApplicationServices.User> _user = new InstanceHolders.ContextInstance<Microsoft.VisualBasic.ApplicationServices.User>();
		private static InstanceHolders.ContextInstance<WindowCollection> _windows = new InstanceHolders.ContextInstance<WindowCollection>();
		private static InstanceHolders.ContextInstance<Microsoft.VisualBasic.Logging.Log> _log = new InstanceHolders.ContextInstance<Microsoft.VisualBasic.Logging.Log>();

		internal static ScannerDashboardTab.Application Application
		{
			get
			{
				// Casts the current WPF application to the program's own Application type. The
				// result is null when no application is running, and the cast throws
				// InvalidCastException if the running application is of another type.
				return (ScannerDashboardTab.Application)System.Windows.Application.Current;
			}
		}

		internal static Microsoft.VisualBasic.Devices.Computer Computer
		{
			get
			{
				return _computer.GetInstance;
			}
		}

		internal static Microsoft.VisualBasic.ApplicationServices.User User
		{
			get
			{
				return _user.GetInstance;
			}
		}

		internal static Microsoft.VisualBasic.Logging.Log Log
		{
			get
			{
				return _log.GetInstance;
			}
		}

		internal static WindowCollection Windows
		{
			[DebuggerHidden]
			get
			{
				// Returns the one WindowCollection held by this holder, so the cached window
				// fields persist between reads.
				return _windows.GetInstance;
			}
		}

		/// <summary>
		/// The attribute names Create__Instance__ and Dispose__Instance__ as the methods that
		/// create and release the window instances in this group of System.Windows.Window types.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")]
		internal sealed class WindowCollection
		{
			/// <summary>
			/// ThreadStatic gives each thread its own table of window types whose constructors are
			/// running on that thread; the table stays null on a thread until its first creation.
			/// </summary>
			[ThreadStatic]
			private static Hashtable _WindowBeingCreated;

			/// <summary>
			/// These public fields hold the cached instances behind the properties below; they stay
			/// null until the matching property is first read.
			/// </summary>
			[EditorBrowsable(EditorBrowsableState.Never)]
			public AdvancedSettings AdvancedSettingsWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public BurstTest BurstTestWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public DiskControl DiskControlWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public DiskDetails DiskDetailsWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public DiskSettings DiskSettingsWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public FileScan FileScanWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public InitialSettingsWindow InitialSettingsWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public NotificationSettings NotificationSettingsWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public NvmeHealth NvmeHealthWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public SctTemperatureSampleInterval SctTemperatureSampleIntervalWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public Settings SettingsWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public SmartDiskWindow SmartWindow;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public StartFileRecovery StartFileRecoveryWindow;

			[DebuggerHidden]
			private static T Create__Instance__<T>(T instance) where T : System.Windows.Window, new()
			{
				T result;
				if (instance == null)
				{
					if (_WindowBeingCreated != null)
					{
						if (_WindowBeingCreated.ContainsKey(typeof(T)))
						{
							throw new InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.");
						}
					}
					else
					{
						_WindowBeingCreated = new Hashtable();
					}
					_WindowBeingCreated.Add(typeof(T), null);
					try
					{
						result = new T();
					}
					finally
					{
						// Removing the entry in finally means a constructor that throws does not
						// leave the type marked. A later read can then try again, and the field
						// stays null because no value was returned.
						_WindowBeingCreated.Remove(typeof(T));
					}
				}
				else
				{
					result = instance;
				}
				return result;
			}

			[DebuggerHidden]
			private void Dispose__Instance__<T>(ref T instance) where T : System.Windows.Window
			{
				instance = null;
			}

			[DebuggerHidden]
			[EditorBrowsable(EditorBrowsableState.Never)]
			public WindowCollection()
			{
			}

			[EditorBrowsable(EditorBrowsableState.Never)]
			public override bool Equals(object o)
			{
				// GetObjectValue passes o through for reference types and copies boxed value
				// types; equality is then the base reference equality.
				return base.Equals(RuntimeHelpers.GetObjectValue(o));
			}

			[EditorBrowsable(EditorBrowsableState.Never)]
			public override int GetHashCode()
			{
				return base.GetHashCode();
			}

			[EditorBrowsable(EditorBrowsableState.Never)]
			internal Type GetWindowType()
			{
				// Returns the collection's own type, not the type of any window in it.
				return typeof(WindowCollection);
			}

			[EditorBrowsable(EditorBrowsableState.Never)]
			public override string ToString()
			{
				return base.ToString();
			}

			public AdvancedSettings AdvancedSettings
			{
				get
				{
					// Storing the result back into the field means only the first read constructs
					// the window; later reads get the cached one.
					AdvancedSettingsWindow = Create__Instance__<AdvancedSettings>(AdvancedSettingsWindow);
					return AdvancedSettingsWindow;
				}
				set
				{
					// Assigning the instance already held, or null when nothing is cached, does
					// nothing. Any other non-null value throws. A null value with a window cached
					// clears the field.
					if (value != AdvancedSettingsWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<AdvancedSettings>(ref AdvancedSettingsWindow);
					}
				}
			}

			public BurstTest BurstTest
			{
				get
				{
					BurstTestWindow = Create__Instance__<BurstTest>(BurstTestWindow);
					return BurstTestWindow;
				}
				set
				{
					if (value != BurstTestWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<BurstTest>(ref BurstTestWindow);
					}
				}
			}

			public DiskControl DiskControl
			{
				get
				{
					DiskControlWindow = Create__Instance__<DiskControl>(DiskControlWindow);
					return DiskControlWindow;
				}
				set
				{
					if (value != DiskControlWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<DiskControl>(ref DiskControlWindow);
					}
				}
			}

			public DiskDetails DiskDetails
			{
				get
				{
					DiskDetailsWindow = Create__Instance__<DiskDetails>(DiskDetailsWindow);
					return DiskDetailsWindow;
				}
				set
				{
					if (value != DiskDetailsWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<DiskDetails>(ref DiskDetailsWindow);
					}
				}
			}

			public DiskSettings DiskSettings
			{
				get
				{
					DiskSettingsWindow = Create__Instance__<DiskSettings>(DiskSettingsWindow);
					return DiskSettingsWindow;
				}
				set
				{
					if (value != DiskSettingsWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<DiskSettings>(ref DiskSettingsWindow);
					}
				}
			}

			public FileScan FileScan
			{
				get
				{
					FileScanWindow = Create__Instance__<FileScan>(FileScanWindow);
					return FileScanWindow;
				}
				set
				{
					if (value != FileScanWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<FileScan>(ref FileScanWindow);
					}
				}
			}

			public InitialSettingsWindow InitialSettings
			{
				get
				{
					InitialSettingsWindow = Create__Instance__<InitialSettingsWindow>(InitialSettingsWindow);
					return InitialSettingsWindow;
				}
				set
				{
					if (value != InitialSettingsWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<InitialSettingsWindow>(ref InitialSettingsWindow);
					}
				}
			}

			public NotificationSettings NotificationSettings
			{
				get
				{
					NotificationSettingsWindow = Create__Instance__<NotificationSettings>(NotificationSettingsWindow);
					return NotificationSettingsWindow;
				}
				set
				{
					if (value != NotificationSettingsWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<NotificationSettings>(ref NotificationSettingsWindow);
					}
				}
			}

			public NvmeHealth NvmeHealth
			{
				get
				{
					NvmeHealthWindow = Create__Instance__<NvmeHealth>(NvmeHealthWindow);
					return NvmeHealthWindow;
				}
				set
				{
					if (value != NvmeHealthWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<NvmeHealth>(ref NvmeHealthWindow);
					}
				}
			}

			public SctTemperatureSampleInterval SctTemperatureSampleInterval
			{
				get
				{
					SctTemperatureSampleIntervalWindow = Create__Instance__<SctTemperatureSampleInterval>(SctTemperatureSampleIntervalWindow);
					return SctTemperatureSampleIntervalWindow;
				}
				set
				{
					if (value != SctTemperatureSampleIntervalWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<SctTemperatureSampleInterval>(ref SctTemperatureSampleIntervalWindow);
					}
				}
			}

			public Settings Settings
			{
				get
				{
					SettingsWindow = Create__Instance__<Settings>(SettingsWindow);
					return SettingsWindow;
				}
				set
				{
					if (value != SettingsWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<Settings>(ref SettingsWindow);
					}
				}
			}

			/// <summary>
			/// Follows the same create-on-read and null-only write rules as the properties above,
			/// with SmartWindow as its cache.
			/// </summary>
			public SmartDiskWindow Smart
			{
				get
				{
					SmartWindow = Create__Instance__<SmartDiskWindow>(SmartWindow);
					return SmartWindow;
				}
				set
				{
					if (value != SmartWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<SmartDiskWindow>(ref SmartWindow);
					}
				}
			}

			/// <summary>
			/// Same pattern as the other window properties; reading after a null assignment
			/// constructs a new StartFileRecovery window.
			/// </summary>
			public StartFileRecovery StartFileRecovery
			{
				get
				{
					StartFileRecoveryWindow = Create__Instance__<StartFileRecovery>(StartFileRecoveryWindow);
					return StartFileRecoveryWindow;
				}
				set
				{
					if (value != StartFileRecoveryWindow)
					{
						if (value != null)
						{
							throw new ArgumentException("Property can only be set to Nothing");
						}
						Dispose__Instance__<StartFileRecovery>(ref StartFileRecoveryWindow);
					}
				}
			}
		}
	}
}
