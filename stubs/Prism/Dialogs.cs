// Stand-in for Prism 7.2 (Prism.Wpf) dialog service: shows a registered view in a DialogWindow,
// modally or not, and calls back with the IDialogResult. Adds the one- and two-argument ShowDialog forms.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using Prism.Common;
using Prism.Ioc;

namespace Prism.Services.Dialogs
{
    /// <summary>
    /// Only three members here; Prism's ButtonResult also has Abort, Retry, Ignore, Yes and No.
    /// </summary>
    public enum ButtonResult
    {
        None = 0,
        OK = 1,
        Cancel = 2,
    }

    /// <summary>
    /// Lacks Prism's GetValues&lt;T&gt;.
    /// </summary>
    public interface IDialogParameters
    {
        int Count { get; }
        IEnumerable<string> Keys { get; }
        void Add(string key, object value);
        bool ContainsKey(string key);
        T GetValue<T>(string key);
        bool TryGetValue<T>(string key, out T value);
    }

    public class DialogParameters : ParametersBase, IDialogParameters
    {
    }

    public interface IDialogResult
    {
        IDialogParameters Parameters { get; }
        ButtonResult Result { get; }
    }

    public class DialogResult : IDialogResult
    {
        public DialogResult()
        {
        }

        public DialogResult(ButtonResult result) => Result = result;

        public DialogResult(ButtonResult result, IDialogParameters parameters) : this(result) => Parameters = parameters;

        public IDialogParameters Parameters { get; private set; } = new DialogParameters();

        public ButtonResult Result { get; private set; }
    }

    public interface IDialogAware
    {
        string Title { get; }
        event Action<IDialogResult> RequestClose;
        bool CanCloseDialog();
        void OnDialogClosed();
        void OnDialogOpened(IDialogParameters parameters);
    }

    public interface IDialogService
    {
        void Show(string name, IDialogParameters parameters, Action<IDialogResult> callback);
        void ShowDialog(string name, IDialogParameters parameters, Action<IDialogResult> callback);
    }

    public static class IDialogServiceExtensions
    {
        public static void ShowDialog(this IDialogService dialogService, string name) =>
            dialogService.ShowDialog(name, null, null);

        public static void ShowDialog(this IDialogService dialogService, string name, Action<IDialogResult> callback) =>
            dialogService.ShowDialog(name, null, callback);
    }

    public class DialogWindow : Window
    {
        public DialogWindow()
        {
            SizeToContent = SizeToContent.WidthAndHeight;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            ShowInTaskbar = false;
        }

        public IDialogResult Result { get; set; }
    }

    public class DialogService : IDialogService
    {
        private readonly IContainerProvider _container;

        public DialogService(IContainerProvider container) => _container = container;

        public void Show(string name, IDialogParameters parameters, Action<IDialogResult> callback) =>
            ShowInternal(name, parameters, callback, false);

        public void ShowDialog(string name, IDialogParameters parameters, Action<IDialogResult> callback) =>
            ShowInternal(name, parameters, callback, true);

        private void ShowInternal(string name, IDialogParameters parameters, Action<IDialogResult> callback, bool modal)
        {
            var view = ViewRegistry.CreateView(_container, name);
            // A view model that is not IDialogAware throws InvalidOperationException here, where
            // Prism throws NullReferenceException.
            if (!(view.DataContext is IDialogAware viewModel))
                throw new InvalidOperationException($"The dialog '{name}' has no IDialogAware view model.");

            // The window is always a new DialogWindow; Prism resolves an IDialogWindow from the
            // container, so an application can put its own window there.
            var window = new DialogWindow { Content = view, DataContext = viewModel };
            var owner = Application.Current?.Windows.OfType<Window>().FirstOrDefault(w => w.IsActive) ?? Application.Current?.MainWindow;
            if (owner != null && owner != window && owner.IsVisible)
                window.Owner = owner;

            Action<IDialogResult> requestClose = result =>
            {
                window.Result = result;
                window.Close();
            };
            viewModel.RequestClose += requestClose;
            window.Closing += (s, e) => e.Cancel = !viewModel.CanCloseDialog();
            window.Closed += (s, e) =>
            {
                viewModel.RequestClose -= requestClose;
                viewModel.OnDialogClosed();
                callback?.Invoke(window.Result ?? new DialogResult());
                window.Content = null;
            };

            viewModel.OnDialogOpened(parameters ?? new DialogParameters());
            // The title is read once the view model has its parameters.
            window.SetBinding(Window.TitleProperty, new Binding(nameof(IDialogAware.Title)));
            if (modal)
                window.ShowDialog();
            else
                window.Show();
        }
    }
}
