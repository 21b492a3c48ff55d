using Prism.Services.Dialogs;
using WpfUtils.Base;

namespace Scanner.UI.Dialogs.ViewModels
{
    /// <summary>
    /// Lets a room ignore its notifications once the technician's password is given: the
    /// technician's password prompt (Login) closes the dialog with OK when the password is right
    /// and with Cancel when it is cancelled.
    /// </summary>
    public class ActivationCodeViewModel : DialogViewModel
    {
        public ActivationCodeViewModel(LoginViewModel login)
        {
            Login = login;
            login.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(LoginViewModel.DialogResult) && login.DialogResult != null)
                    RaiseRequestClose(new DialogResult(login.DialogResult == true ? ButtonResult.OK : ButtonResult.Cancel));
            };
        }

        public LoginViewModel Login { get; }

        public override string Title => Login.Title;

        protected override void Commit() => Login.Commit();
    }
}
