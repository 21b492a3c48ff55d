using System;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using UI.Helpers;

namespace WpfUtils.Base
{
    /// <summary>
    /// View model base: property storage and notification, the busy state a view overlays, and
    /// error messages shown over the active window.
    /// </summary>
    public class BaseViewModel : PropertyChangedNotification
    {
        public bool IsBusy
        {
            get => GetValue(() => IsBusy);
            private set => SetValue(() => IsBusy, value);
        }

        public string BusyText
        {
            get => GetValue(() => BusyText);
            private set => SetValue(() => BusyText, value);
        }

        /// <summary>
        /// Turns busy on, or only changes the text when it is already on.
        /// </summary>
        protected void SetIsBusy(string text)
        {
            BusyText = text;
            IsBusy = true;
        }

        protected void ReleaseIsBusy()
        {
            IsBusy = false;
        }

        /// <summary>
        /// Shows the exception's message; a null exception shows nothing.
        /// </summary>
        protected void ShowError(Exception exception)
        {
            if (exception != null) ShowError(exception.Message);
        }

        /// <summary>
        /// Called from a worker thread, the message is shown on the UI thread.
        /// </summary>
        protected void ShowError(string text, string caption = "Ошибка")
        {
            var dispatcher = Application.Current?.Dispatcher;
            if (dispatcher != null && !dispatcher.CheckAccess())
                dispatcher.Invoke(() => ShowError(text, caption));
            else
                ShowError(GetOwner(), text, caption);
        }

        protected void ShowError(Window owner, string text, string caption = "Ошибка")
        {
            MessageBox.Show(owner, text, caption, MessageBoxButton.OK, MessageBoxImage.Error);
        }

        /// <summary>
        /// Handle of the active window (else the main window), the owner of native forms; zero when
        /// there is none.
        /// </summary>
        protected IntPtr GetHandle()
        {
            var owner = GetOwner();
            return owner == null ? IntPtr.Zero : new WindowInteropHelper(owner).Handle;
        }

        private static Window GetOwner()
        {
            return Application.Current?.Windows.OfType<Window>().FirstOrDefault(w => w.IsActive)
                   ?? Application.Current?.MainWindow;
        }
    }
}
