using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Scanner.UI.Dialogs.ViewModels;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The technician's password prompt that lets a room ignore its notifications.
    /// </summary>
    public partial class ActivationCodeView : UserControl
    {
        private LoginViewModel _login;

        public ActivationCodeView()
        {
            InitializeComponent();
            DataContextChanged += OnDataContextChanged;
            Loaded += (s, e) => PasswordInput.Focus();
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (_login != null) _login.PropertyChanged -= Login_PropertyChanged;
            _login = (e.NewValue as ActivationCodeViewModel)?.Login;
            if (_login != null) _login.PropertyChanged += Login_PropertyChanged;
        }

        /// <summary>
        /// The prompt drops the password after a check, so the box is emptied to match.
        /// </summary>
        private void Login_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(LoginViewModel.Password) && _login.Password == null && PasswordInput.SecurePassword.Length > 0)
                PasswordInput.Clear();
        }

        private void PasswordInput_PasswordChanged(object sender, RoutedEventArgs e)
        {
            if (DataContext is ActivationCodeViewModel vm)
                vm.Login.Password = ((PasswordBox) sender).SecurePassword;
        }
    }
}
