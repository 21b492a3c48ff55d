/*
 * Backs a tracing settings panel. A caller-supplied dictionary maps each tracing area name to its
 * level, the user picks an area through SelectedArea, and four check properties read and write
 * that area's level like radio buttons. Writes go straight into the shared dictionary, and a
 * selection change raises a notification for all properties so the checks follow the new area.
 */
using System.Collections.Generic;
using System.Linq;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.ComponentModel;
using CoveUtil;
using System.Collections;

using ScannerComm;
using static ScannerComm.Comm;
using System.Windows.Controls;

using System.Windows;


namespace ScannerDashboardTab.DataInfo
{
    public class TracingAreasDataInfo : INotifyPropertyChanged
    {
        /// <summary>
        /// Selected area name; null and empty both mean nothing is selected, since CompareString
        /// treats null as empty.
        /// </summary>
        string _SelectedArea;

        /// <summary>
        /// Holds the caller's dictionary itself, so the level setters change the caller's data
        /// directly.
        /// </summary>
        public readonly Dictionary<string, TracingLevels> TracingAreas;

        /// <summary>
        /// Set once by the constructor and never changed afterwards; when true, IsEnabled turns the
        /// panel off.
        /// </summary>
        bool _IsError;

        public bool IsEnabled
        {
            get { return !_IsError; }
        }

        public IEnumerable<string> AreaNames
        {
            // Keys sorted with the default string comparer; the levels are not part of this
            // sequence.
            get { return TracingAreas.OrderBy(kv => kv.Key).Select(kv => kv.Key); }
        }

        public string SelectedArea
        {
            get { return _SelectedArea; }
            set
            {
                // Only a different name raises the change, which refreshes every check property
                // and TracingLevelsEnabled for the new area.
                if (Operators.CompareString(value, _SelectedArea, false) != 0)
                {
                    _SelectedArea = value;
                    RaiseChanged();

                }
            }
        }

        public bool IsVerboseChecked
        {
            get
            {
                // No selection, or a selected name missing from the dictionary, reads as
                // unchecked; otherwise this is checked only when the stored level is Verbose.
                if (Operators.CompareString(_SelectedArea, "", false) == 0)
                {
                    return false;
                }
                else
                {
                    TracingLevels TracingLevel;
                    if (TracingAreas.TryGetValue(_SelectedArea, out TracingLevel) == false)
                    {
                        return false;
                    }
                    else
                    {
                        return TracingLevel == TracingLevels.Verbose;
                    }
                }
            }
            set
            {
                // Only a true value writes. The false that arrives when a level is unchecked is
                // ignored, since checking another level overwrites the entry anyway. Example: with
                // the area at Info, checking Warning stores Warning.
                if (value == true)
                {
                    TracingAreas[_SelectedArea] = TracingLevels.Verbose;
                }
            }
        }

        public bool IsInformationalChecked
        {
            get
            {
                if (Operators.CompareString(_SelectedArea, "", false) == 0)
                {
                    return false;
                }
                else
                {
                    TracingLevels TracingLevel;
                    if (TracingAreas.TryGetValue(_SelectedArea, out TracingLevel) == false)
                    {
                        return false;
                    }
                    else
                    {
                        return TracingLevel == TracingLevels.Info;
                    }
                }

            }
            set
            {
                if (value == true)
                {
                    // Same write rule as IsVerboseChecked, storing Info.
                    TracingAreas[_SelectedArea] = TracingLevels.Info;
                }
            }
        }

        public bool IsWarningChecked
        {
            get
            {
                if (Operators.CompareString(_SelectedArea, "", false) == 0)
                {
                    return false;
                }
                else
                {
                    TracingLevels TracingLevel;
                    if (TracingAreas.TryGetValue(_SelectedArea, out TracingLevel) == false)
                    {
                        return false;
                    }
                    else
                    {
                        return TracingLevel == TracingLevels.Warning;
                    }
                }
            }
            set
            {
                if (value == true)
                {
                    TracingAreas[_SelectedArea] = TracingLevels.Warning;
                }
            }
        }

        public bool IsErrorChecked
        {
            get
            {
                if (Operators.CompareString(_SelectedArea, "", false) == 0)
                {
                    return false;
                }
                else
                {
                    TracingLevels TracingLevel;
                    if (TracingAreas.TryGetValue(_SelectedArea, out TracingLevel) == false)
                    {
                        return false;
                    }
                    else
                    {
                        return TracingLevel == TracingLevels.Error;
                    }
                }
            }
            set
            {
                if (value == true)
                {
                    TracingAreas[_SelectedArea] = TracingLevels.Error;
                }
            }
        }

        public bool TracingLevelsEnabled
        {
            get
            {
                // Enables the level controls as soon as any area is selected; the name is not
                // checked against the dictionary.
                if (Operators.CompareString(_SelectedArea, "", false) == 0)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
        }

        public Visibility LinkLogLocationVisibility
        {
            get
            {
                // The log location link is offered only on a local connection.
                if (Comm.ConnectionType == ConnectionTypes.Local)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public TracingAreasDataInfo(Dictionary<string, TracingLevels> TracingAreas, bool IsError)
        {
            this.TracingAreas = TracingAreas;
            _IsError = IsError;
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        void RaiseChanged()
        {
            var Event = PropertyChanged;
            if (Event != null)
            {
                // An empty property name tells WPF bindings that every property changed.
                Event(this, new PropertyChangedEventArgs(""));
            }
        }
    }
}
