/*
 * Displays one disk's S.M.A.R.T. data and the actions tied to it. The window expects a
 * DiskDataInfo as its DataContext before Loaded fires, because every handler casts DataContext to
 * that type directly. Smart_Loaded builds one SmartAttribute control per attribute and wraps the
 * cloud settings in a SingleItem whose Changed event refreshes the ID text. Outside design mode,
 * and only when scanner settings exist, it also sets up the temperature chart and registers weak
 * PropertyChanged listeners, which ReceiveWeakEvent handles on the UI thread. Hiding or resetting
 * warnings, refreshing meanings and toggling submission each save through
 * ScannerComm.Comm.Create() and then call Main.UpdateStore(true, false).
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using Common;
using Microsoft.VisualBasic;
using Microsoft.WindowsAPICodePack.Dialogs;
using ScannerDashboardTab;
using ScannerDashboardTab.DataInfo;
using ScannerDashboardTab.UI;
using ScannerDashboardTab.UI.Controls;
using ScannerDashboardTab.UI.Dialogs;
using ScannerDashboardTab.UI.Helpers;
using ScannerDashboardTab.UI.Helpers.Chart;
using CoveUtil.OmniStore.Accessors;
using ScannerComm;
using ScannerComm.Info.Settings;
using Telerik.Windows.Controls;

#endregion
namespace ScannerDashboardTab.UI
{
[Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
public partial class SmartDiskWindow : Window, IWeakEventListener
{

		#region "Constructor"

		/// <summary>
		/// Closing and Loaded are attached before InitializeComponent. The window is then
		/// registered with Helpers.WindowState, themed and added to Main.WindowList.
		/// </summary>
		public SmartDiskWindow()
		{
			Closing += Smart_Closing;
			Loaded += Smart_Loaded;

			// This call is required by the designer.
			InitializeComponent();

			Helpers.WindowState.Register(this, null, null, false);

			// Apply the correct theme.
			Themes.ApplyCurrentTheme(this);

			// Track opened windows.
			Main.WindowList.Add(this);

		}

		#endregion

		#region "Window Events"

		private void ButtonClose_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}

	private SmartHealthDataInfo.SctTemperatureSample XInvalidBefore;
	private AxisLabelIntervalControl _TemperatureHistoryLabelHelperH;
	private AxisLabelIntervalControl _TemperatureHistoryLabelHelperV;
	
		private void Smart_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
		}

		/// <summary>
		/// Cloud must be assigned here before UpdateNestId runs, because UpdateNestId dereferences
		/// Cloud without a null check.
		/// </summary>
		private void Smart_Loaded(object sender, RoutedEventArgs e)
		{
			var DiskDataInfo = (DiskDataInfo) this.DataContext;

			CreateAttributes();

			// Setup the Cloud settings.
			Cloud = new SingleItem<ScannerComm.Info.Settings.Cloud>(Main.Store, false);

			// The whole chain is checked left to right, so any missing cloud item, disabled cloud,
			// missing SmartDiskInfo item or missing SmartMeaning hides TextBitFlock.
			if (Cloud.Item != null && Cloud.Item.Enabled && DiskDataInfo.TreeNode.SmartDiskInfo.Item != null && DiskDataInfo.TreeNode.SmartDiskInfo.Item.SmartMeaning.Item != null) {
				TextBitFlock.Visibility = Visibility.Visible;
			} else {
				TextBitFlock.Visibility = Visibility.Collapsed;
			}


			// Setup the temperature chart.

			if (! Main.IsInDesignMode) {
				// When no scanner settings are stored, the chart setup, listener registration,
				// header text, checkbox state and ID text are all skipped.
				var Settings = Main.Store.GetFirstObject<ScannerComm.Info.Settings.Scanner>(false);
				if (Settings != null) {

					SetupTemperatureHistoryChart(DiskDataInfo, Settings);

					// Register events.
					PropertyChangedEventManager.AddListener(DiskDataInfo, this, "SctTemperatureHistorySamples");
					// PropertyChangedEventManager holds this window weakly, so DiskDataInfo does
					// not keep it alive. Both notifications arrive in ReceiveWeakEvent.
					PropertyChangedEventManager.AddListener(DiskDataInfo, this, "DiskSettings");

					// Update the section header.
					SectionHeaderTitle.Text = DiskDataInfo.Caption;
					if (Cloud.Item != null) {
						// Setting IsChecked to true raises the CheckBox's Checked event, so any
						// Checked handler also runs during load.
						CheckSubmitToBitFlock.IsChecked = Cloud.Item.SubmitDiskData;
					}
					UpdateNestId();
				}
			}
		}

		#endregion

		#region "Event Handlers"

		// Creates attribute UI elements.
		private void CreateAttributes()
		{
			// This is the backing control for the UI controls, not the UI controls themselves.
			var DiskDataInfo = (DiskDataInfo) DataContext;


			// Clearing first means this rebuilds every control from scratch. A null Attributes
			// collection would throw in the foreach, unlike UpdateAttributes, which checks for
			// null.
			StackAttributes.Children.Clear();
			foreach (SmartAttributeDataInfo AttributeDataInfo in DiskDataInfo.SmartHealth.Attributes) {
				var UiElement = new SmartAttribute();
				UiElement.DataContext = AttributeDataInfo;
				StackAttributes.Children.Add(UiElement);
			}

		}
		// Updates existing attribute UI elements, but if they don't exist, uses the more destructive CreateAttributes() method.
		private void UpdateAttributes()
		{
			// This is the backing control for the UI controls, not the UI controls themselves.
			var DiskDataInfo = (DiskDataInfo) DataContext;


			var Attributes = DiskDataInfo.SmartHealth.Attributes;
			if (Attributes != null) {
				int i = 0;
				int SmartAttributeIndex = 0;

				// Existing controls are reused in order by reassigning each one's DataContext.
				// Children that are not SmartAttribute are skipped and do not advance
				// SmartAttributeIndex.
				for (i = 0; i <= StackAttributes.Children.Count - 1; i++) {
					var SmartAttribute = StackAttributes.Children[i] as SmartAttribute;
					if (SmartAttribute != null) {
						// If there are more controls than attributes, the index reaches the count
						// while controls remain, and the stack is rebuilt. For example, with 5
						// controls and 3 attributes, the fourth control triggers CreateAttributes.
						if (Attributes.Count() == SmartAttributeIndex) {
							CreateAttributes();
							return;
						}
						SmartAttribute.DataContext = Attributes.ElementAt(SmartAttributeIndex);
						SmartAttributeIndex += 1;
					}
				}

				// If there are fewer controls than attributes, the loop ends early. For example,
				// with 3 controls and 5 attributes the index stops at 3, which is not 5, so the
				// stack is rebuilt.
				if (SmartAttributeIndex != Attributes.Count()) {
					CreateAttributes();
				}
			}
		}

		#endregion



		#region "Events"


		/// <summary>
		/// Receives the weak events that this window listens to.
		/// <para>managerType: Specifies which manager is managing this event.</para>
		/// <para>e: EventArgs from the original event call.</para>
		/// <para>sender: The object in which the original event was called.</para>
		/// </summary>
		public bool ReceiveWeakEvent(Type managerType, object sender, EventArgs e)
		{
			if (managerType.Equals(typeof(PropertyChangedEventManager))) {
				// When the event is raised off the UI thread, the call is repeated synchronously
				// on the Dispatcher, and its return value is passed back.
				if (!Dispatcher.CheckAccess()) {
					return Dispatcher.Invoke(() => ReceiveWeakEvent(managerType, sender, e));
				}

				PropertyChangedEventArgs Ea = (PropertyChangedEventArgs)e;

				switch (Ea.PropertyName) {
					case "SctTemperatureHistorySamples":

						var DiskDataInfo = sender as DiskDataInfo;

						// Returning false reports the notification as not handled when the sender
						// is not a DiskDataInfo.
						if (DiskDataInfo == null)
							return false;

						// Single() throws unless the chart has exactly one series.
						var TemperatureSeries = ChartTemperatureHistory.Series.Single();

						TemperatureSeries.ItemsSource = DiskDataInfo.SmartHealth.SctTemperatureHistorySamples;

						break;
					case "DiskSettings":
						// Controls aren't bound nicely, so update them manually.

						UpdateAttributes();
						// Both warning buttons disable themselves on click. They become usable
						// again here, once the saved disk settings come back as a DiskSettings
						// change.
						ButtonHideWarning.IsEnabled = true;
						ButtonShowWarning.IsEnabled = true;

						break;
				}

				return true;
			} else {
				return false;
			}
		}
		#endregion

		#region "General"

		private void LinkBitFlock_Click(object sender, RoutedEventArgs e)
		{
			var L = sender as Hyperlink;
			if (L != null) {
				Main.OpenWebsite(L.NavigateUri);
			}
		}

		private void LinkChangeInterval_Click(object sender, RoutedEventArgs e)
		{
			var DiskDataInfo = (DiskDataInfo) DataContext;

            // The dialog is modal, owned by this window and shares the same DiskDataInfo, so
            // changes it makes are visible here.
            var W = new SmartTemperatureHistorySetup();
            W.Owner = this;
			W.DataContext = DiskDataInfo;
			W.ShowDialog();
        }

		#endregion

		#region "Warnings"
		private void ButtonHideWarning_Click(object sender, RoutedEventArgs e)
		{
			// Disabled right away so the action cannot be started twice while the dialog is open.
			ButtonHideWarning.IsEnabled = false;

			// Done within the UI thread.
			if (TaskDialog.IsPlatformSupported) {
				// Show a TaskDialog.
				TaskDialog Dialog = new TaskDialog();

				Dialog.Icon = TaskDialogStandardIcon.None;
				Dialog.Caption = "Contoso Scanner";
				Dialog.InstructionText = "Ignore S.M.A.R.T. Warning";
				Dialog.Text = "S.M.A.R.T. warnings are issued when a drive is suspected of developing problems in the near future or has signs of potential damage";
				Dialog.Cancelable = true;
				Dialog.StandardButtons = TaskDialogStandardButtons.Cancel;

				// Create the command links.
				var LinkCurrent = new TaskDialogCommandLink("IgnoreCurrent", "Ignore &Current Warning", "If the issues causing the current warning gets worse, then another warning will be shown.");

				TaskDialogCommandLink LinkPermanent = new TaskDialogCommandLink("IgnoreAll", "&Permanently Ignore Future Warnings", "All of the issues that are causing the current warning on this drive will be permanently ignored.");

				Dialog.Controls.Add(LinkCurrent);
				Dialog.Controls.Add(LinkPermanent);

				// Create the event handler.

				EventHandler LinkCurrent_Click = delegate {
					{
						HideWarnings(false);
						Dialog.Close();
					}
				};

				EventHandler LinkPermanent_Click = delegate {
					{
						HideWarnings(true);
						Dialog.Close();
					}
				};

				// Each command link saves through HideWarnings before closing the dialog. The
				// current-warning link passes false and the permanent link passes true.
				LinkCurrent.Click += LinkCurrent_Click;
				LinkPermanent.Click += LinkPermanent_Click;

				// We want the first one to be the default.
				LinkCurrent.Default = true;

				var DialogResult = Dialog.Show();

				if (DialogResult == TaskDialogResult.Cancel) {
					// On Cancel the button is re-enabled here; otherwise the DiskSettings
					// notification re-enables it.
					ButtonHideWarning.IsEnabled = true;
				}

			} else {
				// The fallback message box offers only the current-warning choice. Yes calls
				// HideWarnings(false), and No re-enables the button.
				if ((MessageBoxResult.No != MessageBox.Show("Are you sure that you want to hide and ignore the current warning?", "Contoso Scanner", MessageBoxButton.YesNo, MessageBoxImage.Question))) {
					HideWarnings(false);
				} else {
					ButtonHideWarning.IsEnabled = true;
				}
			}

		}

		/// <summary>
		/// Builds a fresh ignore list from the attributes' current state. The list replaces any
		/// ignores already stored in DiskSettings rather than merging with them. One attribute can
		/// add two entries, since both checks below run independently.
		/// </summary>
		private void HideWarnings(bool IgnoreAll)
		{
			var DiskDataInfo = (DiskDataInfo)DataContext;

			try {
				var DiskSettings = DiskDataInfo.DiskSettings;

				var SmartWarningIgnores = new List<ScannerComm.Info.Settings.Disk.SmartWarningIgnore>();

				foreach (SmartAttributeDataInfo SmartAttributeDataInfo in DiskDataInfo.SmartHealth.Attributes) {

					// This first check covers attributes past their threshold, skipping
					// pre-failure ones.
					if ((SmartAttributeDataInfo.AttributeThresholdPair.IsPastThreshold(true) && ! SmartAttributeDataInfo.AttributeThresholdPair.Attribute.IsPreFailureType)) {
                        // Note that since this is a "past threshold" error, let's ignore "pre-failure" attributes because
                        // this error will be showing up because the current value is below the threshold.
                            if (IgnoreAll){
                            // Permanent ignore stores a ThresholdValue of 0.
                            SmartWarningIgnores.Add(new ScannerComm.Info.Settings.Disk.SmartWarningIgnore() {
							AttributeId = SmartAttributeDataInfo.AttributeThresholdPair.Attribute.Native.ID,
							ThresholdValue = 0,
							IgnoreType = ScannerComm.Info.Settings.Disk.SmartWarningIgnore.IgnoreTypes.PermanentlyIgnore
						});
						} 
                        else{
                          
                            //get current value
                            byte ThresholdValue = SmartAttributeDataInfo.AttributeThresholdPair.Attribute.Native.Value;
                            // Ignoring only the current warning stores the current normalized
                            // value minus 1. For example, 37 becomes 36. A value of 0 stays 0
                            // instead of wrapping around to 255 in the byte cast.
                            if (ThresholdValue > 0) {
                                //subtract 1 from the current value
                                ThresholdValue = (byte) (ThresholdValue - 1);
                            }

                            SmartWarningIgnores.Add(new ScannerComm.Info.Settings.Disk.SmartWarningIgnore() {
                            AttributeId = SmartAttributeDataInfo.AttributeThresholdPair.Attribute.Native.ID,
                            ThresholdValue = ThresholdValue,
							IgnoreType = ScannerComm.Info.Settings.Disk.SmartWarningIgnore.IgnoreTypes.PermanentlyIgnore
						});

                        }
						
					}
                    // This second check covers attributes whose warning logic reports a warning.
                    // The warning value is stored as a string.
                    if (SmartAttributeDataInfo.AttributeThresholdPair.Attribute.HasWarning(true).Result) {

						if (IgnoreAll) {
                            // With IgnoreAll the entry is LastRawValue; otherwise it is ThisValue.
                            SmartWarningIgnores.Add(new ScannerComm.Info.Settings.Disk.SmartWarningIgnore()
                            {
                                AttributeId = SmartAttributeDataInfo.AttributeThresholdPair.Attribute.Native.ID,
                                WarningValue = SmartAttributeDataInfo.AttributeThresholdPair.Attribute.GetWarningValue().ToString(),
                                IgnoreType = ScannerComm.Info.Settings.Disk.SmartWarningIgnore.IgnoreTypes.LastRawValue
                            });
						} else {
							SmartWarningIgnores.Add(new ScannerComm.Info.Settings.Disk.SmartWarningIgnore() {
								AttributeId = SmartAttributeDataInfo.AttributeThresholdPair.Attribute.Native.ID,
                                WarningValue = SmartAttributeDataInfo.AttributeThresholdPair.Attribute.GetWarningValue().ToString(),
                                IgnoreType = ScannerComm.Info.Settings.Disk.SmartWarningIgnore.IgnoreTypes.ThisValue
							});
						}

					}
				}
				// The DiskSettings object is changed in place before saving. If the save throws,
				// that object already holds the new array while the error dialog is shown.
				DiskSettings.SmartWarningIgnores = SmartWarningIgnores.ToArray();
                ScannerComm.Comm.Create().SaveDiskSettings(DiskDataInfo.DeviceId, DiskSettings);
				Main.UpdateStore(true, false);

			} catch (Exception ex) {
				StandardDialogs.ShowError("Error hiding warning.", ex);
			}
		}

		private void ButtonShowWarning_Click(object sender, RoutedEventArgs e)
		{
			// Stays disabled until the DiskSettings change notification re-enables it.
			ButtonShowWarning.IsEnabled = false;

			var DiskDataInfo = (DiskDataInfo) DataContext;

			try {
				var DiskSettings = DiskDataInfo.DiskSettings;
				// Null removes every stored ignore for this disk at once.
				DiskSettings.SmartWarningIgnores = null;
				ScannerComm.Comm.Create().SaveDiskSettings(DiskDataInfo.DeviceId, DiskSettings);
				Main.UpdateStore(true, false);

			} catch (Exception ex) {
				StandardDialogs.ShowError("Error showing warning.", ex);
			}
		}

		#endregion

		#region "General"

		private void UpdateSmartMeanings_Click(object sender, RoutedEventArgs e)
		{
			var DiskDataInfo = (DiskDataInfo) DataContext;

			try {
				// Asks the scanner to refresh the attribute meanings for this device, then
				// refreshes the store. Any failure is shown in an error dialog.
				ScannerComm.Comm.Create().UpdateSmartMeaning(DiskDataInfo.DeviceId);
				Main.UpdateStore(true, false);

			} catch (Exception ex) {
				StandardDialogs.ShowError("Error updating SMART meanings.", ex);
			}
		}

	/// <summary>
	/// There are three outcomes. Missing cloud settings undo the check, an unaccepted agreement
	/// shows the agreement prompt, and otherwise submission is enabled immediately.
	/// </summary>
	private void CheckSubmitToBitFlock_Checked_1(object sender, RoutedEventArgs e)
		{
			ScannerComm.Info.Settings.Cloud CloudSettings = Main.Store.GetFirstObject<ScannerComm.Info.Settings.Cloud>(false);

			if (CloudSettings == null) {
				CheckSubmitToBitFlock.IsChecked = false;
			} else if (CloudSettings.BitFlockEulaAccepted == false) {
				AcceptBitFlockEula(CloudSettings);
			} else {
				EnableSubmitToBitFlock(CloudSettings);
			}
		}

		private void CheckSubmitToBitFlock_Unchecked_1(object sender, RoutedEventArgs e)
		{
			var CloudSettings = Main.Store.GetFirstObject<ScannerComm.Info.Settings.Cloud>(false);

			if (CloudSettings == null) {
				// Without cloud settings nothing is submitted, so the box stays unchecked (the
				// Checked handler unchecks it for the same reason).
			} else {
				// The stored BitFlockUid is cleared along with the flag, so UpdateNestId shows
				// nothing until submission is enabled again and a new ID arrives.
				CloudSettings.SubmitDiskData = false;
				CloudSettings.BitFlockUid = null;

				try {
					ScannerComm.Comm.Create().SetCloudSettings(CloudSettings);
					Main.UpdateStore(true, false);

				} catch (Exception ex) {
					StandardDialogs.ShowError("Error submitting to Contoso.", ex);
				}
			}
		}

		/// <summary>
		/// Asks the user to accept the agreement, then either enables submission or puts the
		/// checkbox back to unchecked.
		/// </summary>
		private void AcceptBitFlockEula(ScannerComm.Info.Settings.Cloud CloudSettings)
		{
			// Show the agreement message box.

			if (TaskDialog.IsPlatformSupported) {
				// Show a TaskDialog.
				TaskDialog Dialog = new TaskDialog();

				// Hyperlinks are enabled so that link text in the dialog can be clicked. The
				// HyperlinkClick handler builds a Uri from LinkText, which throws if that text is
				// not a valid URI.
				Dialog.HyperlinksEnabled = true;

				Dialog.Icon = TaskDialogStandardIcon.Information;
				Dialog.Caption = "Contoso Scanner";
				Dialog.InstructionText = "Submit to Contoso";
				Dialog.Text = ("Information about your disks will be submitted to Contoso for analysis in order to improve the Contoso Scanner\'s ability to detect damage to your disk." + Constants.vbCrLf + Constants.vbCrLf + "Information about your disk (such as the model, firmware, SMART data, etc...) is submitted over a secure SSL connection.");
				Dialog.Cancelable = true;
				Dialog.StandardButtons = TaskDialogStandardButtons.None;

				TaskDialogButton ButtonAccept = new TaskDialogButton("Accept", "I &Accept");
				ButtonAccept.Default = false;
				Dialog.Controls.Add(ButtonAccept);

				TaskDialogButton ButtonCancel = new TaskDialogButton("Cancel", "&Cancel");
				ButtonCancel.Default = true;
				Dialog.Controls.Add(ButtonCancel);

				// ShouldEnable records that Accept ran, so the result check after Show does not
				// undo an accepted choice.
				bool ShouldEnable = false;

				EventHandler ButtonAccept_Click = delegate {
					{
						// BitFlockEulaAccepted is set on the same object that
						// EnableSubmitToBitFlock then saves, so acceptance and the submit flag are
						// stored together.
						CloudSettings.BitFlockEulaAccepted = true;
						ShouldEnable = true;
						EnableSubmitToBitFlock(CloudSettings);
						Dialog.Close();
					}
				};

				EventHandler ButtonCancel_Click = delegate {
					{
						CheckSubmitToBitFlock.IsChecked = false;
						Dialog.Close();
					}
				};

				ButtonAccept.Click += ButtonAccept_Click;
				ButtonCancel.Click += ButtonCancel_Click;

				Dialog.HyperlinkClick += delegate(object s, TaskDialogHyperlinkClickedEventArgs e) {
					Main.OpenWebsite(new Uri(e.LinkText));
				};

				var DialogResult = Dialog.Show();

				// The checkbox is unchecked only when Show reports Cancel and Accept never ran,
				// for example when the dialog is dismissed with Escape. The non-short-circuit |
				// evaluates both operands.
				if (DialogResult != TaskDialogResult.Cancel | ShouldEnable) {
					return;
				}

				// Setting IsChecked to false raises the box's Unchecked event.
				CheckSubmitToBitFlock.IsChecked = false;

			} else {
				if ((MessageBox.Show("Information about your disks will be submitted to Contoso for analysis in order to improve the Contoso Scanner\'s ability to detect damage to your disk." + Constants.vbCrLf + Constants.vbCrLf + "Information about your disk (such as the model, firmware, SMART data, etc...) is submitted over a secure SSL connection.", "Contoso Scanner", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)) {
					CheckSubmitToBitFlock.IsChecked = false;

				} else {
					EnableSubmitToBitFlock(CloudSettings);
				}
			}

		}

		/// <summary>
		/// The whole cloud settings object is sent, so any other changes already made to it are
		/// saved too. If saving fails, an error is shown and the checkbox stays checked.
		/// </summary>
		private void EnableSubmitToBitFlock(ScannerComm.Info.Settings.Cloud CloudSettings)
		{
			CloudSettings.SubmitDiskData = true;
			try {
				ScannerComm.Comm.Create().SetCloudSettings(CloudSettings);
				Main.UpdateStore(true, false);

			} catch (Exception ex) {
				StandardDialogs.ShowError("Error enabling submit to Contoso.", ex);
			}
		}

	private SingleItem<ScannerComm.Info.Settings.Cloud> _Cloud;
	/// <summary>
	/// The setter moves the Changed subscription from the old item to the new one. Assigning a new
	/// item again never leaves Cloud_Changed attached twice to the same item.
	/// </summary>
	private SingleItem<ScannerComm.Info.Settings.Cloud> Cloud {
		get { return _Cloud; }
			set {
		if (_Cloud != null)
			_Cloud.Changed -= Cloud_Changed;
		_Cloud = value;
		if (_Cloud != null)
			_Cloud.Changed += Cloud_Changed;
}
		}

		/// <summary>
		/// There are three states: an ID once one exists, a pending message while submission is on
		/// without an ID, and empty text otherwise. If Cloud.Item is null, the text is left as it
		/// was.
		/// </summary>
		private void UpdateNestId()
		{
			if (this.Cloud.Item != null) {
				if (Cloud.Item.BitFlockEulaAccepted & Cloud.Item.SubmitDiskData) {
					if (!String.IsNullOrEmpty(Cloud.Item.BitFlockUid)) {
						TextBitFlockNestId.Text = "(ID: " + Cloud.Item.BitFlockUid + ")";						
					} else {
						TextBitFlockNestId.Text = "(submitting in a few minutes...)";						
					}
				} else {
					TextBitFlockNestId.Text = "";
				}
			}
		}

		/// <summary>
		/// Runs whenever the wrapped cloud settings report a change, keeping the ID text in step
		/// with the store.
		/// </summary>
		private void Cloud_Changed(SingleItem<ScannerComm.Info.Settings.Cloud> TheSender, ChangedEventArgs EA)
		{
			UpdateNestId();
		}
		#endregion

	}

}
