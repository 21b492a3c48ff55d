/*
 * Lists removable drives that are ready, as root paths, and refreshes the list whenever WMI
 * reports a volume being added or removed. The constructor starts the watcher and loads the list;
 * OnDialogOpened sets the info text and whether the archive checkbox is shown. A double-click or
 * Commit closes the dialog with the "driver" and, only when the checkbox is shown, "toArchive".
 * Closing the dialog stops and disposes the watcher.
 */
using CommonServiceLocator;
using Kim.Common.Infrastructure;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Management;
using System.Windows.Input;
using Prism.Services.Dialogs;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class SelectDriverViewModel : DialogViewModel
    {
        public override void OnDialogOpened(IDialogParameters parameters)
        {
            var showArchiveCheckBox = false;
            // Without parameters or without the key, the checkbox stays hidden.
            if (parameters != null && parameters.ContainsKey("showArchiveCheckBox"))
            {
                showArchiveCheckBox = parameters.GetValue<bool>("showArchiveCheckBox");
            }

            var info = "Выберите флеш-накопитель, на который будут сохранены данные.";
            if (parameters != null && parameters.TryGetValue("info", out string newInfo))
            {
                info = newInfo;
            }
            // Drivers was already filled by the constructor. This message reflects the drives at
            // opening time and is not updated when the watcher reloads the list later.
            Info = Drivers.Any() ? info : "Нет подключенных носителей.";

            ShowArchiveCheckBox = showArchiveCheckBox;
        }

        public override string Title => "Выбор диска";
        public ICommand DoubleClickCommand { get; set; }
        public ObservableCollection<string> Drivers { get => GetValue<ObservableCollection<string>>(() => Drivers); set => SetValue(() => Drivers, value); }
        public string Info { get => GetValue<string>(() => Info); set => SetValue(() => Info, value); }
        public string SelectedDriver { get => GetValue<string>(() => SelectedDriver); set => SetValue(() => SelectedDriver, value); }
        public bool ToArchive { get => GetValue<bool>(() => ToArchive); set => SetValue(() => ToArchive, value); }
        public bool ShowArchiveCheckBox { get => GetValue<bool>(() => ShowArchiveCheckBox); set => SetValue(() => ShowArchiveCheckBox, value); }
        private ManagementEventWatcher _watcher;
        public SelectDriverViewModel()
        {
            DoubleClickCommand = new RelayCommand<string>(SelectDriver);
            StartWatching();
            LoadDrivers();
        }

        private void SelectDriver(string driver)
        {
            // An empty argument leaves both the selection and the dialog unchanged.
            if (string.IsNullOrEmpty(driver))
                return;
            SelectedDriver = driver;
            // Calls Commit directly without checking CanCommit; the driver is known to be
            // non-empty here.
            Commit();
        }

        protected override bool CanCommit()
        {
            return SelectedDriver != null;
        }

        protected override void Commit()
        {
            var result = new DialogResult(ButtonResult.OK);
            result.Parameters.Add("driver", SelectedDriver);
            if (this.ShowArchiveCheckBox)
            {
                result.Parameters.Add("toArchive", ToArchive);
            }
            RaiseRequestClose(result);
        }

        public override void OnDialogClosed()
        {
            // The null checks cover the case where StartWatching failed before a watcher was
            // created.
            _watcher?.Stop();
            _watcher?.Dispose();
        }

        public void StartWatching()
        {
            try
            {
                _watcher = new ManagementEventWatcher();
                // In Win32_VolumeChangeEvent, EventType 2 is a device arrival and 3 is a device
                // removal, so configuration and docking events are ignored.
                var query = new WqlEventQuery("SELECT * FROM Win32_VolumeChangeEvent WHERE EventType = 2 or EventType = 3");
                _watcher.EventArrived += Watcher_EventArrived;
                _watcher.Query = query;
                _watcher.Start();
            }
            catch (Exception ex)
            {
                // The failure is only logged. The list loaded by the constructor still appears but
                // is no longer refreshed.
                ServiceLocator.Current.GetInstance<ILogger>().Error(ex);
            }
        }

        /// <summary>
        /// Rebuilds the whole list on every arrival or removal instead of updating single entries.
        /// </summary>
        private void Watcher_EventArrived(object sender, EventArrivedEventArgs e)
        {
            LoadDrivers();
        }

        private void LoadDrivers()
        {

            // Drives that are not ready, for example a removable slot with no media, are left out.
            // GetPathRoot turns a drive name into its root, such as "E:\".
            var driversList = System.IO.DriveInfo.GetDrives().Where(d => d.DriveType == System.IO.DriveType.Removable && d.IsReady).ToList();

            Drivers = new ObservableCollection<string>(driversList.Select(d => Path.GetPathRoot(d.Name)));




        }

    }
}
