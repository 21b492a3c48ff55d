using System;
using System.Windows.Input;
using Prism.Services.Dialogs;
using WpfUtils.Helpers;

namespace WpfUtils.Base
{
    /// <summary>
    /// Base of the Prism dialogs: the view binds CommitCommand (enabled by CanCommit) and
    /// CancelCommand; a dialog closes by raising RequestClose with its result.
    /// </summary>
    public abstract class DialogViewModel : BaseViewModel, IDialogAware
    {
        protected DialogViewModel()
        {
            CommitCommand = new RelayCommand(Commit, CanCommit);
            CancelCommand = new RelayCommand(Cancel);
        }

        public ICommand CommitCommand { get; }

        public ICommand CancelCommand { get; }

        public abstract string Title { get; }

        public event Action<IDialogResult> RequestClose;

        public virtual bool CanCloseDialog() => true;

        public virtual void OnDialogClosed()
        {
        }

        public virtual void OnDialogOpened(IDialogParameters parameters)
        {
        }

        protected abstract void Commit();

        protected virtual bool CanCommit() => true;

        /// <summary>
        /// Closes the dialog with ButtonResult.Cancel.
        /// </summary>
        protected void Cancel()
        {
            RaiseRequestClose(new DialogResult(ButtonResult.Cancel));
        }

        protected void RaiseRequestClose(IDialogResult result)
        {
            RequestClose?.Invoke(result);
        }
    }
}
