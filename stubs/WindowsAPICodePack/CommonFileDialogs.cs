// Stand-in for the Windows API Code Pack (Microsoft.WindowsAPICodePack.Dialogs) file dialogs: open, save
// and folder pickers shown through WPF's and Windows Forms' own common dialogs.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using Forms = System.Windows.Forms;

namespace Microsoft.WindowsAPICodePack.Dialogs
{
    /// <summary>
    /// Dispose does nothing in this stub, while the library's dialog releases its native dialog
    /// object there.
    /// </summary>
    public enum CommonFileDialogResult
    {
        None = 0,
        Ok = 1,
        Cancel = 2,
    }

    public class CommonFileDialogFilter
    {
        public CommonFileDialogFilter(string displayName, string extensionList)
        {
            DisplayName = displayName;
            Extensions = new Collection<string>(extensionList.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(e => e.Trim().TrimStart('*', '.')).ToList());
        }

        public string DisplayName { get; set; }

        public Collection<string> Extensions { get; }

        internal string ToFilterString()
        {
            var patterns = string.Join(";", Extensions.Select(e => "*." + e));
            return $"{DisplayName} ({patterns})|{patterns}";
        }
    }

    public abstract class CommonFileDialog : IDisposable
    {
        public string Title { get; set; }

        public string DefaultExtension { get; set; }

        public string DefaultFileName { get; set; }

        public bool EnsurePathExists { get; set; }

        public bool EnsureFileExists { get; set; }

        public Collection<CommonFileDialogFilter> Filters { get; } = new Collection<CommonFileDialogFilter>();

        public string FileName => FileNames.FirstOrDefault();

        public IEnumerable<string> FileNames { get; protected set; } = new string[0];

        public CommonFileDialogResult ShowDialog(Window ownerWindow) =>
            Show(ownerWindow) == true ? CommonFileDialogResult.Ok : CommonFileDialogResult.Cancel;

        protected abstract bool? Show(Window owner);

        protected bool? ShowFileDialog(Microsoft.Win32.FileDialog dialog, Window owner)
        {
            dialog.Title = Title;
            dialog.DefaultExt = DefaultExtension;
            dialog.FileName = DefaultFileName;
            dialog.CheckPathExists = EnsurePathExists;
            dialog.CheckFileExists = EnsureFileExists;
            dialog.Filter = string.Join("|", Filters.Select(f => f.ToFilterString()));
            var result = owner != null ? dialog.ShowDialog(owner) : dialog.ShowDialog();
            if (result == true)
                FileNames = dialog.FileNames;
            return result;
        }

        public void Dispose()
        {
        }
    }

    public class CommonOpenFileDialog : CommonFileDialog
    {
        public bool Multiselect { get; set; }

        public bool IsFolderPicker { get; set; }

        protected override bool? Show(Window owner)
        {
            if (!IsFolderPicker)
                return ShowFileDialog(new Microsoft.Win32.OpenFileDialog { Multiselect = Multiselect }, owner);

            // The folder picker here is the Windows Forms folder browser, where EnsurePathExists
            // only hides the new-folder button; the library shows the Vista-style file dialog in
            // folder mode and uses EnsurePathExists to require an existing path.
            using (var dialog = new Forms.FolderBrowserDialog { Description = Title, ShowNewFolderButton = !EnsurePathExists })
            {
                var result = dialog.ShowDialog(owner != null ? new OwnerHandle(owner) : null) == Forms.DialogResult.OK;
                if (result)
                    FileNames = new[] { dialog.SelectedPath };
                return result;
            }
        }

        private class OwnerHandle : Forms.IWin32Window
        {
            public OwnerHandle(Window window) => Handle = new WindowInteropHelper(window).Handle;

            public IntPtr Handle { get; }
        }
    }

    public class CommonSaveFileDialog : CommonFileDialog
    {
        protected override bool? Show(Window owner) =>
            ShowFileDialog(new Microsoft.Win32.SaveFileDialog { OverwritePrompt = true }, owner);
    }
}
