/*
 * Supplies fixed sample data for a view: the static Volumes list pairs two volume names with the
 * same ok icon.
 */
using System.Collections.Generic;
using System.ComponentModel;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;
using Models;

namespace ScannerDashboardTab.DataInfo
{
    public class TestDataInfo : INotifyPropertyChanged

    {
        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        public static IEnumerable<object> Volumes
        {
            get
            {
                // Builds a new list on every read; each entry is a TextImagePair of a name and the
                // image returned by Main.GetImageSource.
                List<object> List = new List<object>();
                foreach (string VolumeName in new string[] { "Volume 1", "Volume 2"})
                {
                    List.Add(new TextImagePair<string, ImageSource>(VolumeName, Main.GetImageSource("ok_16.png")));
                }

                return List;

            }
        }

    }
}
