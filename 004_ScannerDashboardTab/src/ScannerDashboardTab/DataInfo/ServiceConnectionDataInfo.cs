/*
 * Turns the service connection state, the license status and the cloud synchronization flags into
 * booleans, texts and Visibility values for a WPF boot and licensing screen. Most getters read
 * live state from Main, Comm and the store on each call instead of caching it. Bindings only see
 * new values when properties are re-raised. Service state, license property, serialization error
 * and connection type events trigger this, as does a one-second timer that BootingText runs while
 * the service is starting or connecting. IsBooting is the one getter that keeps state: it
 * remembers its previous result so that the progress bar can stay indeterminate briefly after
 * booting ends.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using CoveUtil.DataInfo;
using CoveUtil.OmniStore;
using CoveUtil.OmniStore.Accessors;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ScannerComm;
using static ScannerComm.Comm;
using TeldeToCloudClientLibrary.Comm.Info;
using CoveUtil.Actions;
using ScannerComm.Info;
using License.Validation;
using System.Timers;
using System.Windows;
using ScannerDashboardTab.UI.Controls.Model;
using CoveUtil;
using System.Security.Principal;
using LicenseStatusCode = License.Validation.LicenseStatus.LicenseStatusCode;

namespace ScannerDashboardTab.DataInfo
{
    public class ServiceConnectionDataInfo : BaseDataInfo, IWeakEventListener
    {
        /// <summary>
        /// Threshold for ConnectionHelpVisibility, measured against ConnectingFor.
        /// </summary>
        static readonly TimeSpan HelpPopupAt = TimeSpan.FromSeconds(75);

        /// <summary>
        /// Scheduled by IsBooting each time booting ends. Its callback re-raises
        /// IsProgressIndeterminate, because nothing else notifies bindings when the clock passes
        /// BootRequestedAt.
        /// </summary>
        DelayedAction BootReminderAction;
        /// <summary>
        /// Watches the ActivationId item in the store; while its Item is null, IsInitializing stays
        /// true.
        /// </summary>
        SingleItem<ActivationId> LicenseStatusMonitor;
        /// <summary>
        /// Backing field for IsShowingLicenseDialog; while true, NeedsLicenseWizard reports true
        /// for any loaded license status.
        /// </summary>
        bool _IsShowingLicenseDialog;

        public bool IsConnecting
        {
            get { return Main.ServiceState == ServiceStates.Connecting; }
        }

        public bool IsStarting
        {
            get { return Main.ServiceState == ServiceStates.Starting; }
        }

        public bool IsErrorStarting
        {
            get { return Main.ServiceState == ServiceStates.Error; }
        }

        public bool IsInvalidCredentials
        {
            get { return Main.ServiceState == ServiceStates.InvalidCredentials; }
        }

        bool IsRemoteConnection
        {
            get { return Comm.ConnectionType == ConnectionTypes.Remote; }
        }

        public bool IsSerializationError
        {
            // A null or empty SerializationError both mean no error, since the VisualBasic
            // CompareString treats null as an empty string.
            get { return Operators.CompareString(Main.SerializationError, "", false) != 0; }
        }

        /// <summary>
        /// Result of the previous IsBooting read. Starting at true means a first read that finds
        /// nothing booting still counts as the end of booting and starts the progress tail.
        /// </summary>
        bool WasBooting = true;

        /// <summary>
        /// Moment until which IsProgressIndeterminate stays true: MaxValue while booting, and one
        /// second past the end of booting afterwards.
        /// </summary>
        DateTime BootRequestedAt = DateTime.MaxValue;

        public bool IsBooting
        {
            get
            {
                // Each read compares this result with WasBooting and acts on the edges.
                // BootingVisibility, NotBootingVisibility and the reflected notifications in
                // OnPropertyChanged all read it, so they all drive this transition tracking.
                bool Value = IsConnecting || IsStarting || IsErrorStarting || IsInitializing || IsSerializationError || NeedsLicenseWizard || IsLicenseInvalid || IsCloudStoreInitialSynchronization;
                if (WasBooting == true && Value == false)
                {
                    // Booting just ended, so the progress stays indeterminate for one more second
                    // and a reminder is scheduled to re-raise it. Example: if this runs at time T,
                    // IsProgressIndeterminate reads true until T + 1 s and false after that.
                    BootRequestedAt = DateAndTime.Now + TimeSpan.FromMilliseconds(1000);
                    BootReminderAction.CallSoon(BootReminderAction_Callback);
                }
                else if (WasBooting == false && Value == true)
                {
                    // Booting started again: the tail is cleared so the progress stays
                    // indeterminate for the whole boot, and bindings are told at once.
                    BootRequestedAt = DateTime.MaxValue;
                    RaiseChanged("IsProgressIndeterminate");
                }
                WasBooting = Value;
                return Value;
            }
        }

        public bool IsBootingNonLicense
        {
            // Same conditions as IsBooting without the two license checks, and reading it leaves
            // the transition state untouched.
            get { return (IsConnecting || IsStarting || IsErrorStarting || IsInitializing || IsSerializationError || IsCloudStoreInitialSynchronization); }
        }

        public Visibility BootingNonLicenseVisibility
        {
            get { return IsBootingNonLicense ? Visibility.Visible : Visibility.Collapsed; }
        }

        public Visibility NotBootingNonLicenseVisibility
        {
            get { return IsBootingNonLicense ? Visibility.Collapsed : Visibility.Visible; }
        }

        public bool IsQuickBoot
        {
            get
            {
                return false;
            }
        }

        public Visibility BootingVisibility { get { return IsBooting ? Visibility.Visible : Visibility.Collapsed; } }
        public Visibility NotBootingVisibility { get { return IsBooting ? Visibility.Collapsed : Visibility.Visible; } }

        public bool IsProgressIndeterminate
        {
            get
            {
                // This flips to false purely with the passing of time, so a binding only sees the
                // flip when a change is raised (the reminder callback, the boot timer or another
                // notification).
                return DateAndTime.Now < BootRequestedAt;
            }
        }

        public Visibility ProgressVisibility
        {
            get
            {
                // Errors and invalid credentials always hide the progress. Otherwise it shows
                // while initializing or synchronizing, or when no license action is needed.
                // Example: a loaded Expired status with no initialization or synchronization makes
                // NeedsLicenseWizard true, so the result is Collapsed.
                if (!IsErrorStarting && !IsSerializationError && 
                    !IsInvalidCredentials && (IsInitializing || IsCloudStoreInitialSynchronization || 
                    IsCloudLicenseInitialSynchronization || (!NeedsLicenseWizard && !IsLicenseInvalid)))
                {

                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }

            }
        }

        public TimeSpan ConnectingFor
        {
            get
            {
                // Measured from the last successful ping, so the value keeps growing until a ping
                // succeeds.
                return DateAndTime.Now - ScannerComm.Comm.LastSuccessfulPing;
            }
        }

        public string BootingText
        {
            get
            {
                // Synchronization text takes precedence over every service state. While starting
                // or connecting, the one-second BootTimer runs so that the elapsed time in the
                // text refreshes; in any other state it is stopped.
                if (IsCloudStoreInitialSynchronization == false && IsCloudLicenseInitialSynchronization == false)
                {
                    if (IsStarting == true)
                    {
                        BootTimer.Start();
                        // A BootStartedAt of MinValue means the start time is unknown, so no
                        // elapsed time is shown.
                        if (DateTime.Compare(Main.BootStartedAt, DateTime.MinValue) > 0)
                        {
                            return string.Format(CultureInfo.CurrentCulture, "Starting service ({0})", Str.ToHumanTimespan(DateAndTime.Now - Main.BootStartedAt, Str.TimespanForms.Short));
                        }
                        else
                        {
                            return string.Format(CultureInfo.CurrentCulture, "Starting service");
                        }
                    }
                    else if (IsConnecting == true)
                    {
                        BootTimer.Start();
                        return string.Format(CultureInfo.CurrentCulture, "Connecting to service ({0})", Str.ToHumanTimespan(ConnectingFor, Str.TimespanForms.Short));
                    }
                    else
                    {
                        BootTimer.Stop();
                        if (IsInitializing == true)
                        {
                            return "Initializing";
                        }
                        else
                        {
                            return "One moment";
                        }

                    }
                }
                else
                {
                    return string.Format(CultureInfo.CurrentCulture, "Synchronizing settings");
                }
            }
        }

        public Visibility ConnectionHelpVisibility
        {
            get
            {
                // Example: connecting with the last successful ping 80 s ago gives Visible; 60 s
                // ago, or any state other than connecting, gives Collapsed.
                if (IsConnecting == true && ConnectingFor > HelpPopupAt)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public Visibility ErrorConnectingVisibility
        {
            get
            {
                if (IsErrorStarting == true)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public Visibility InvalidCredentialsVisibility
        {
            get
            {
                if (IsInvalidCredentials == true)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }


        public Visibility SerializationHelpVisibility
        {
            get
            {
                if (IsSerializationError)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public string InvalidCredentialsText
        {
            get
            {
                // When the computer being connected to is known, its name goes above the message
                // with a blank line between them. The user shown is the client credentials' user
                // name when credentials are set, otherwise the current Windows account.
                IComputer ConnectingComputer = Main.Computers.ConnectingComputer;
                if (ConnectingComputer != null)
                {
                    string format = "'{0}' is not authorized to connect to this computer. You must be an Administrator on the destination computer in order to manage it.";
                    if (Comm.ClientCredentials != null)
                    {
                        return string.Format(CultureInfo.CurrentCulture, ConnectingComputer.Name + "\r\n\r\n" + format, Comm.ClientCredentials.UserName);
                    }
                    else
                    {
                        return string.Format(CultureInfo.CurrentCulture, ConnectingComputer.Name + "\r\n\r\n" + format, WindowsIdentity.GetCurrent().Name);
                    }
                }
                else
                {
                    string format = "'{0}' is not authorized to connect to this computer. You must be an Administrator on the destination computer in order to manage it.";
                    if (Comm.ClientCredentials != null)
                    {
                        return string.Format(CultureInfo.CurrentCulture, format, Comm.ClientCredentials.UserName);
                    }
                    else
                    {
                        return string.Format(CultureInfo.CurrentCulture, format, WindowsIdentity.GetCurrent().Name);
                    }
                }
            }
        }

        public bool IsInitializing
        {
            get
            {
                var item = LicenseStatusMonitor.Item;

                // Initialization counts as finished only once the ActivationId item has been seen
                // in the store and the license object has a status.
                return (item is null || Main.License.LicenseStatus is null);
            }
        }

        public bool NeedsLicenseWizard
        {
            get
            {

                // A status that has not loaded yet reads as false, so the wizard is not requested
                // during initialization. Statuses None, Expired, InvalidOEMSigned, Transfer and
                // Invalid need the wizard; any other status needs it only while the license dialog
                // is showing.
                LicenseStatus? LicenseStatus = Main.License.LicenseStatus;
                if (LicenseStatus is null)
                {
                    return false;
                }
                else
                {
                    LicenseStatus = Main.License.LicenseStatus;
                    return LicenseStatus.GetValueOrDefault().Status == LicenseStatusCode.None || LicenseStatus.GetValueOrDefault().Status == LicenseStatusCode.Expired || LicenseStatus.GetValueOrDefault().Status == LicenseStatusCode.InvalidOEMSigned || LicenseStatus.GetValueOrDefault().Status == LicenseStatusCode.Transfer || LicenseStatus.GetValueOrDefault().Status == LicenseStatusCode.Invalid || IsShowingLicenseDialog;
                }
            }
        }

        public bool Cloud
        {
            get
            {
                // treat Cloud as NOT configured if update info is NOT configured
                if (Main.License is null)
                {
                    return false;
                }
                else
                {
                    UpdateCheckInfo Item = Main.License.Item;
                    if (Item is null)
                    {
                        return false;
                    }
                    else
                    {
                        return Item.CloudUpdates;
                    }
                }
            }
        }

        public bool IsTrialExpired
        {
            get
            {
                // True only for a loaded status of Expired; a status that has not loaded reads
                // false.
                LicenseStatus? LicenseStatus = Main.License.LicenseStatus;
                if (LicenseStatus is null)
                {
                    return false;
                }
                else
                {
                    LicenseStatus = Main.License.LicenseStatus;
                    return LicenseStatus.GetValueOrDefault().Status == LicenseStatusCode.Expired;
                }
            }
        }


        public Visibility NeedLicenseWizardVisibility
        {
            get
            {
                // Hidden during cloud synchronization, on a remote connection, while the service
                // is not Running and during initialization; otherwise follows NeedsLicenseWizard.
                if (IsCloudStoreInitialSynchronization == false && IsCloudLicenseInitialSynchronization == false)
                {
                    if (IsRemoteConnection)
                    {
                        return Visibility.Collapsed;
                    }

                    else if (Main.ServiceState != ServiceStates.Running)
                    {
                        return Visibility.Collapsed;
                    }
                    else if (IsInitializing == false && NeedsLicenseWizard)
                    {
                        return Visibility.Visible;
                    }
                    else
                    {
                        return Visibility.Collapsed;
                    }
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public Visibility NeedLicenseWizardGetLicenseVisibility
        {
            get
            {
                // Same checks as NeedLicenseWizardCloudVisibility plus Cloud being false, so the
                // get-license choice is hidden when cloud updates are configured.
                if (IsRemoteConnection)
                {
                    return Visibility.Collapsed;
                }

                else if (Main.ServiceState != ServiceStates.Running)
                {
                    return Visibility.Collapsed;
                }
                else if (IsInitializing == false && NeedsLicenseWizard && Cloud == false)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public Visibility NeedLicenseWizardCloudVisibility
        {
            get
            {
                if (IsRemoteConnection)
                {
                    return Visibility.Collapsed;
                }

                else if (Main.ServiceState != ServiceStates.Running)
                {
                    return Visibility.Collapsed;
                }
                else if (IsInitializing == false && NeedsLicenseWizard)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public Visibility NeedLicenseWizardSeparatorVisibility
        {
            get
            {
                // Both options can only be visible together when Cloud is false; with Cloud true
                // only the cloud option shows and no separator is drawn.
                if ((NeedLicenseWizardGetLicenseVisibility == Visibility.Visible) && (NeedLicenseWizardCloudVisibility == Visibility.Visible))
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }

            }
        }

        public Visibility InvalidRemoteLicenseVisibility
        {
            get
            {
                // Counterpart of the wizard panels for remote connections: shown when the running
                // service needs a license but this client is remote, where those panels stay
                // hidden.
                if (Main.ServiceState != ServiceStates.Running)
                {
                    return Visibility.Collapsed;
                }
                else if (IsInitializing) {
                    return Visibility.Collapsed;
                } else if (NeedsLicenseWizard && IsRemoteConnection)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public bool IsLicenseInvalid
        {
            get { return false; }
        }

        public Visibility InvalidLicenseVisibility
        {
            get
            {
                if (IsRemoteConnection)
                {
                    return Visibility.Collapsed;
                }

                else if (IsLicenseInvalid == true)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public string GetLicenseText
        {
            get
            {
                // Without update info the generic prompt is returned; with update info but no
                // status yet, an empty string. Statuses without a case, such as None, fall through
                // to the generic prompt.
                if (Main.License.Item == null)
                {
                    return "Get a trial license or enter your retail license code";
                }
                else
                {
                    LicenseStatus? LicenseStatus = Main.License.LicenseStatus;
                    if (LicenseStatus is null)
                    {
                        return "";
                    }
                    else
                    {
                        switch (LicenseStatus.GetValueOrDefault().Status)
                        {
                            case LicenseStatusCode.Invalid:
                                {
                                    return "You don't have a valid license.";
                                }

                            case LicenseStatusCode.InvalidOEMSigned:
                                {
                                    return "Your license is for a different version of the product. Get a trial license or enter your retail license code for this version.";
                                }

                            case LicenseStatusCode.Expired:
                                {
                                    return "Your trial license has expired. Buy a retail license to continue using this product.";
                                }

                            case LicenseStatusCode.Transfer:
                                {
                                    return "Your license needs to be transferred to this computer.";
                                }
                        }
                        return "Get a trial license or enter your retail license code.";
                    }
                }
            }
        }

        public string GetLicenseButtonText
        {
            get
            {
                // Returns null instead of a label while the status has not loaded. Transfer gets
                // its own label; every other status, and missing update info, get the generic one.
                if ((Main.License.Item is object))
                {
                    var LicenseStatus = Main.License.LicenseStatus;
                    if (LicenseStatus is null)
                    {
                        return null;
                    }
                    else
                    {

                        switch (LicenseStatus.Value.Status)
                        {
                            case LicenseStatusCode.Transfer:
                                {
                                    return "Start license transfer...";
                                }

                            default:
                                {
                                    return "Get a license...";
                                }
                        }
                    }
                }
                else
                {
                    return "Get a license...";
                }
            }
        }

        public bool IsShowingLicenseDialog
        {
            get { return _IsShowingLicenseDialog; }
            set
            {
                _IsShowingLicenseDialog = value;
                // Raises every public property, even when the value is unchanged, because
                // NeedsLicenseWizard and every visibility built on it depend on this flag.
                OnPropertyChanged();
            }
        }

        public bool IsCloudStoreInitialSynchronization
        {
            get
            {
                // Uses the first ConnectInfo in the store; if it is absent or not connected, no
                // synchronization is reported.
                var ConnectInfo = Main.Store.GetFirstObject<ConnectInfo>();
                if (ConnectInfo is null)
                {
                    return false;
                }
                else
                {
                    return ConnectInfo.IsConnected ? ConnectInfo.IsStoreInitialSynchronization : false;
                }
            }
        }

        public bool IsCloudLicenseInitialSynchronization
        {
            get
            {
                // Same rule as the store flag, for license synchronization; either flag makes
                // BootingText show the synchronizing message and hides
                // NeedLicenseWizardVisibility.
                var ConnectInfo = Main.Store.GetFirstObject<ConnectInfo>();
                if (ConnectInfo is null)
                {
                    return false;
                }
                else
                {
                    return ConnectInfo.IsConnected ? ConnectInfo.IsLicenseInitialSynchronization : false;
                }
            }
        }

        public ServiceConnectionDataInfo(Store TheStore)
            : base(TheStore)
        {
            // Weak subscriptions, so Main does not keep this object alive; both state changes
            // re-raise the bound properties.
            Main.ServiceStateChangedWeak += Main_ServiceStateChanged;
            Main.SerializationErrorChangedWeak += SerializationErrorChanged;
            // Created once here; IsBooting schedules on it each time booting ends.
            BootReminderAction = new DelayedAction(1500, 1000);
            NoFilter = true;
            // Created stopped, with AutoReset, so it ticks every second once BootingText starts
            // it. Assigning through the property attaches the Elapsed handler.
            BootTimer = new Timer(1000);
            // 1 second
            BootTimer.AutoReset = true;

            LicenseStatusMonitor = new SingleItem<ActivationId>(TheStore);

            // Registers the store types this class reads: UpdateCheckInfo, the type of
            // Main.License.Item; ActivationId, through LicenseStatusMonitor; and ConnectInfo,
            // through the synchronization flags.
            RegisterWatchType<UpdateCheckInfo>();
            RegisterWatchType<ActivationId>();
            RegisterWatchType<ConnectInfo>();

            // An empty property name subscribes to every property change of Main.License; those
            // changes arrive in ReceiveWeakEvent.
            PropertyChangedEventManager.AddListener(Main.License, this, string.Empty);
            Comm.ConnectionTypeChangedWeak += ConnectionTypeChanged;
        }

        void OnPropertyChanged()
        {
            // Collects the names of all public instance properties by reflection and raises each
            // one, so every binding re-reads. This includes IsBooting, whose getter then updates
            // the boot transition state.
            var Props = GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public).Select(pi => pi.Name).ToArray();
            RaiseChanged(Props);
        }

        void Main_ServiceStateChanged(object sender, Main.ServiceStateChangedEventArgs e)
        {
            OnPropertyChanged();
        }

        void BootTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // System.Timers.Timer raises Elapsed on a thread-pool thread, so this once-per-second
            // refresh runs off the UI thread while the timer is running.
            OnPropertyChanged();
        }

        #region Events and Event Handlers

        bool IWeakEventListener.ReceiveWeakEvent(Type managerType, object sender, EventArgs e)
        {
            // Only PropertyChanged events from Main.License are handled; returning false tells the
            // weak event manager that anything else was not handled here.
            if (managerType.Equals(typeof(PropertyChangedEventManager)) && sender == Main.License)
            {
                OnPropertyChanged();
                return true;
            }
            else
            {
                return false;
            }
        }

        void ConnectionTypeChanged(object sender, ConnectionTypeChangedEventArgs e)
        {
            // Switching between local and remote changes IsRemoteConnection, which the wizard and
            // invalid-license visibilities check.
            RaiseChanged();
        }

        void SerializationErrorChanged(object sender, Main.SerializationErrorChangedEventArgs e)
        {
            RaiseChanged();
        }

        void BootReminderAction_Callback()
        {
            // Lets bindings re-read IsProgressIndeterminate after IsBooting has set the one-second
            // tail.
            RaiseChanged("IsProgressIndeterminate");
        }
        #endregion

        #region Boot Timer

        private Timer _BootTimer;

        private Timer BootTimer
        {
            get { return _BootTimer; }
            // The synchronized setter detaches the handler from the previous timer before
            // attaching it to the new one. A freshly created delegate still removes the old
            // subscription, because delegates compare by target and method.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                ElapsedEventHandler BootTimerElapsedEventHandler = BootTimer_Elapsed;
                if (_BootTimer != null)
                {
                    _BootTimer.Elapsed -= BootTimerElapsedEventHandler;
                }

                _BootTimer = value;
                if (_BootTimer != null)
                {
                    _BootTimer.Elapsed += BootTimerElapsedEventHandler;
                }
            }
        }
        #endregion

    }
}
