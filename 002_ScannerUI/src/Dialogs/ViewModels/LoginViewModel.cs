/*
 * Asks for the technical specialist's password. Commit turns the SecureString into plain text,
 * clears Password and checks the text with PasswordMananger. A wrong password sets an error
 * message, a correct one sets DialogResult to true, and cancel sets it to false.
 */
using Scanner.Engine.Services;
using System.Security;
using System.Windows.Input;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class LoginViewModel : BaseViewModel
    {
        public string Title => "Запрос пароля технического специалиста";

        /// <summary>
        /// Result read by the hosting window: false on cancel and true after a correct password; a
        /// wrong password leaves it unchanged.
        /// </summary>
        public bool? DialogResult { get => GetValue(() => DialogResult); set => SetValue(() => DialogResult, value); }
        public ICommand CancelCommand { get; set; }
        public ICommand CommitCommand { get; set; }

        public LoginViewModel()
        {
            CancelCommand = new RelayCommand(Cancel);
            CommitCommand = new RelayCommand(Commit, CanCommit);
        }

        public SecureString Password { get => GetValue(() => Password); set => SetValue(() => Password, value); }
        public string Error { get => GetValue(() => Error); set => SetValue(() => Error, value); }

        protected bool CanCommit() => !string.IsNullOrEmpty(Password.ToPlainString());

        private void Cancel() =>
            DialogResult = false;

        public void Commit()
        {
            string pwd = Password.ToPlainString();
            // Cleared before the check, so a failed attempt also requires the password to be typed
            // again.
            Password = null;
            if (!PasswordMananger.CheckPassword(pwd))
            {
                Error = "Неверный пароль!";
                return;
            }
            DialogResult = true;
        }
    }
}
