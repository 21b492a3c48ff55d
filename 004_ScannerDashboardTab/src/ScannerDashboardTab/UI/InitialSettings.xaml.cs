/*
 * A WPF dialog that lets the user choose a device profile tile for the scanner settings held in
 * its DataContext, then applies and saves that profile. On load it selects the tile that matches
 * the current profile. OK applies the profile of the selected tile, while Cancel or closing the
 * window applies Default only when no profile has been set yet. A one-shot flag limits applying to
 * a single time, because Close() also raises the Closing handler after a button click. Saving uses
 * a newly created comm object, and save errors are shown in a dialog instead of being thrown.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Microsoft.VisualBasic;
using Telerik.Windows.Controls;
using ScannerComm.Info.Settings;

namespace ScannerDashboardTab.UI
{
    using Scanner = ScannerComm.Info.Settings.Scanner;
    /// <summary>
    /// Interaction logic for InitialSettings.xaml
    /// </summary>

    public partial class InitialSettingsWindow
    {

        public Scanner Settings
        {
            get
            {
                // A null DataContext gives null here, which UpdateSettings checks for; a
                // DataContext of another type makes this cast throw.
                return (Scanner)DataContext;
            }
        }

        public InitialSettingsWindow()
        {
            Loaded += InitialSettings_Loaded;
            Closing += InitialSettings_Closing;
            InitializeComponent();
            Helpers.ConnectionState.Register(this);
            Helpers.WindowState.Register(this);
            Helpers.Themes.ApplyCurrentTheme(this);
        }

        // Selects the tile matching the current profile
        private void InitialSettings_Loaded(object sender, RoutedEventArgs e)
        {
            // A profile with no case here, such as None or Default, leaves the tile selection
            // unchanged.
            switch (Settings.SelectedProfile)
            {
                case Scanner.DeviceProfiles.Tablet:
                    {
                        TilesDevices.SelectedItem = TileTablet;
                        break;
                    }

                case Scanner.DeviceProfiles.Laptop:
                    {
                        TilesDevices.SelectedItem = TileLaptop;
                        break;
                    }

                case Scanner.DeviceProfiles.Desktop:
                    {
                        TilesDevices.SelectedItem = TileDesktop;
                        break;
                    }

                case Scanner.DeviceProfiles.Server:
                    {
                        TilesDevices.SelectedItem = TileServer;
                        break;
                    }
            }
        }

        // Dialog part

        /// <summary>
        /// Sets settings from accepted setup and generates settings
        /// </summary>
        private void ButtonOk_Click(object sender, RoutedEventArgs e)
        {
            // Passing false applies the selected tile, and the flag this sets turns the Closing
            // handler raised by Close() into a no-op.
            UpdateSettings(false);
            this.Close();
        }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            // Passing true keeps any profile already chosen and only fills in Default when none
            // exists.
            UpdateSettings(true);
            this.Close();
        }

        private void InitialSettings_Closing(object sender, CancelEventArgs e)
        {
            // When the window is closed without a button, this is the first call, so closing acts
            // like Cancel.
            UpdateSettings(true); // If closed (event occurs after button) update settings
        }

        /// <summary>
        /// Changes settings to a specific profile
        /// </summary>
        /// <param name="SelectedProfile">Represents profile to use</param>
        public static void UpdateSettings(Scanner.DeviceProfiles SelectedProfile, Scanner Settings)
        {
            // The profile is applied to the in-memory object before saving, so it stays changed
            // even if the save below fails.
            Settings.UpdateSettings(SelectedProfile);
            try
            {
                ScannerComm.Comm comm = ScannerComm.Comm.Create();
                comm.SaveScannerSettings(Settings);
            }
            catch (Exception ex)
            {
                Dialogs.StandardDialogs.ShowError("Error saving settings.", ex);
            }
        }

        /// <summary>
        /// Sets settings from accepted setup and generates settings
        /// </summary>
        private bool _UpdatedSettings = false;
        private void UpdateSettings(bool IsCanceled)
        {
            // The flag is set before any work, so a later call returns at once even if the first
            // call's save failed.
            if (!_UpdatedSettings)
            {
                _UpdatedSettings = true;
                if (!(Settings is null))
                {
                    if (!IsCanceled)
                    {
                        // Tiles are compared by identity against the named tile instances.
                        if (ReferenceEquals(TilesDevices.SelectedItem, TileTablet))
                        {
                            UpdateSettings(Scanner.DeviceProfiles.Tablet, Settings);
                        }
                        else if (ReferenceEquals(TilesDevices.SelectedItem, TileLaptop))
                        {
                            UpdateSettings(Scanner.DeviceProfiles.Laptop, Settings);
                        }
                        else if (ReferenceEquals(TilesDevices.SelectedItem, TileDesktop))
                        {
                            UpdateSettings(Scanner.DeviceProfiles.Desktop, Settings);
                        }
                        else if (ReferenceEquals(TilesDevices.SelectedItem, TileServer))
                        {
                            UpdateSettings(Scanner.DeviceProfiles.Server, Settings);
                        }
                        else
                        {
                            UpdateSettings(Scanner.DeviceProfiles.Default, Settings);  // If none selected use the default profile
                        }
                    }
                    else if (Settings.SelectedProfile == Scanner.DeviceProfiles.None)
                    {
                        UpdateSettings(Scanner.DeviceProfiles.Default, Settings);
                    }
                }
            }
        }

        /// <summary>
        /// Handles selection changed on tiles
        /// </summary>
        private void TileListDialog_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // OK is enabled only while some tile is selected.
            if (TilesDevices.SelectedItem is null)
            {
                ButtonOk.IsEnabled = false;
            }
            else
            {
                ButtonOk.IsEnabled = true;
            }
        }
    }
}
