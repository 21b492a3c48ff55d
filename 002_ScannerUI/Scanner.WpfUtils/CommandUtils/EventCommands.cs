/*
 * Lets XAML run an ICommand when an element raises one of nine named events, without code-behind.
 * Each event gets two attached properties: the public ICommand one and a hidden bool "…Subscribed"
 * flag. The first time the command property changes on an element, reflection finds the element's
 * event with the same name and hooks a Handler to it. The flag lives on that element, so each
 * element subscribes at most once per event, however often the command is rebound or cleared.
 */
using System;
using System.Windows;
using System.Windows.Input;
using WpfUtils.Helpers;

namespace Scanner.WpfUtils.CommandUtils
{
    /// <summary>
    /// Attached commands run by an element's events, e.g. EventCommands.Loaded="{Binding
    /// LoadedCommand}". The command gets CommandParameter, or a MyMouseWheelInfo for MouseWheel,
    /// and runs only when it can execute.
    /// </summary>
    public static class EventCommands
    {
        /// <summary>
        /// The element's runtime type must declare a public event with exactly this name, because
        /// the change callback looks the event up by this string, e.g. "Closing" resolves to
        /// Window.Closing on a Window.
        /// </summary>
        public static readonly DependencyProperty LoadedProperty = Register("Loaded");
        public static readonly DependencyProperty UnloadedProperty = Register("Unloaded");
        public static readonly DependencyProperty ClosingProperty = Register("Closing");
        public static readonly DependencyProperty MouseDoubleClickProperty = Register("MouseDoubleClick");
        public static readonly DependencyProperty MouseWheelProperty = Register("MouseWheel");
        public static readonly DependencyProperty SelectionChangedProperty = Register("SelectionChanged");
        public static readonly DependencyProperty SelectedItemChangedProperty = Register("SelectedItemChanged");
        public static readonly DependencyProperty SelectedDateChangedProperty = Register("SelectedDateChanged");
        public static readonly DependencyProperty SelectedProperty = Register("Selected");

        /// <summary>
        /// One parameter is shared by all nine event commands on an element. It is read when the
        /// event fires rather than when a command is set, so rebinding it later still takes effect.
        /// </summary>
        public static readonly DependencyProperty CommandParameterProperty =
            DependencyProperty.RegisterAttached("CommandParameter", typeof(object), typeof(EventCommands));

        public static ICommand GetLoaded(DependencyObject d) => (ICommand) d.GetValue(LoadedProperty);
        public static void SetLoaded(DependencyObject d, ICommand value) => d.SetValue(LoadedProperty, value);
        public static ICommand GetUnloaded(DependencyObject d) => (ICommand) d.GetValue(UnloadedProperty);
        public static void SetUnloaded(DependencyObject d, ICommand value) => d.SetValue(UnloadedProperty, value);
        public static ICommand GetClosing(DependencyObject d) => (ICommand) d.GetValue(ClosingProperty);
        public static void SetClosing(DependencyObject d, ICommand value) => d.SetValue(ClosingProperty, value);
        public static ICommand GetMouseDoubleClick(DependencyObject d) => (ICommand) d.GetValue(MouseDoubleClickProperty);
        public static void SetMouseDoubleClick(DependencyObject d, ICommand value) => d.SetValue(MouseDoubleClickProperty, value);
        public static ICommand GetMouseWheel(DependencyObject d) => (ICommand) d.GetValue(MouseWheelProperty);
        public static void SetMouseWheel(DependencyObject d, ICommand value) => d.SetValue(MouseWheelProperty, value);
        public static ICommand GetSelectionChanged(DependencyObject d) => (ICommand) d.GetValue(SelectionChangedProperty);
        public static void SetSelectionChanged(DependencyObject d, ICommand value) => d.SetValue(SelectionChangedProperty, value);
        public static ICommand GetSelectedItemChanged(DependencyObject d) => (ICommand) d.GetValue(SelectedItemChangedProperty);
        public static void SetSelectedItemChanged(DependencyObject d, ICommand value) => d.SetValue(SelectedItemChangedProperty, value);
        public static ICommand GetSelectedDateChanged(DependencyObject d) => (ICommand) d.GetValue(SelectedDateChangedProperty);
        public static void SetSelectedDateChanged(DependencyObject d, ICommand value) => d.SetValue(SelectedDateChangedProperty, value);
        public static ICommand GetSelected(DependencyObject d) => (ICommand) d.GetValue(SelectedProperty);
        public static void SetSelected(DependencyObject d, ICommand value) => d.SetValue(SelectedProperty, value);
        public static object GetCommandParameter(DependencyObject d) => d.GetValue(CommandParameterProperty);
        public static void SetCommandParameter(DependencyObject d, object value) => d.SetValue(CommandParameterProperty, value);

        /// <summary>
        /// Returns the command property and keeps its flag property only in the closure. Clearing
        /// the command to null leaves the event subscribed; the handler then finds no command and
        /// does nothing.
        /// </summary>
        private static DependencyProperty Register(string eventName)
        {
            var subscribed = DependencyProperty.RegisterAttached(eventName + "Subscribed", typeof(bool), typeof(EventCommands));
            return DependencyProperty.RegisterAttached(eventName, typeof(ICommand), typeof(EventCommands),
                new PropertyMetadata(null, (d, e) =>
                {
                    // Subscribed once; the handler reads the command that is set when the event fires.
                    if ((bool) d.GetValue(subscribed)) return;
                    d.SetValue(subscribed, true);
                    // The lookup runs on d's runtime type, so the same attached property works on
                    // any element class that has the event.
                    var info = d.GetType().GetEvent(eventName);
                    var handler = new Handler(d, e.Property);
                    // Handler.Invoke takes (object, EventArgs). CreateDelegate can bind it to more
                    // specific delegate types such as RoutedEventHandler or CancelEventHandler
                    // because their argument types derive from EventArgs.
                    info.AddEventHandler(d, Delegate.CreateDelegate(info.EventHandlerType, handler,
                        typeof(Handler).GetMethod(nameof(Handler.Invoke))));
                }));
        }

        /// <summary>
        /// One instance per element and event. It keeps the element and the property to read, so
        /// event args of any type go through one method.
        /// </summary>
        private class Handler
        {
            private readonly DependencyObject _element;
            private readonly DependencyProperty _property;

            public Handler(DependencyObject element, DependencyProperty property)
            {
                _element = element;
                _property = property;
            }

            public void Invoke(object sender, EventArgs args)
            {
                var command = (ICommand) _element.GetValue(_property);
                // A wheel event ignores CommandParameter. One notch away from the user gives Delta
                // 120, and one toward the user gives -120.
                var parameter = args is MouseWheelEventArgs wheel
                    ? new MyMouseWheelInfo(wheel.Delta)
                    : _element.GetValue(CommandParameterProperty);
                // CanExecute is asked with the same parameter that Execute then receives.
                if (command != null && command.CanExecute(parameter)) command.Execute(parameter);
            }
        }
    }
}
