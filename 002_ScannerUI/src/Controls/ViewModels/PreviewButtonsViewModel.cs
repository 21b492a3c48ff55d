using System.Collections.Generic;
using System.Windows.Input;
using UI.Helpers;

namespace Scanner.UI.Controls.ViewModels
{
    /// <summary>
    /// The image toolbar. Each step sets the commands it handles and hides the buttons it does
    /// not offer; the view shows a button while this[command] is true.
    /// </summary>
    public class PreviewButtonsViewModel : PropertyChangedNotification
    {
        public enum Commands
        {
            SwitchToPreview,
            SwitchToDetail,
            FitToHeight,
            FitToWidth,
            IgnoreNotifications,
            SetCurrentSubject,
            ChangeBlankType,
            Link,
            SelectAll,
            SetComment
        }

        private readonly HashSet<Commands> _hidden = new HashSet<Commands>();

        public bool this[Commands command] => !_hidden.Contains(command);

        public void HideCommand(Commands command)
        {
            _hidden.Add(command);
            NotifyPropertyChanged("Item[]");
        }

        public void ShowComand(Commands command)
        {
            _hidden.Remove(command);
            NotifyPropertyChanged("Item[]");
        }

        public double ImageContainerActualHeight { get; set; }

        public double ImageContainerActualWidth { get; set; }

        public ICommand SwitchToDetailCommand { get; set; }

        public ICommand SwitchToPreviewCommand { get; set; }

        public ICommand SelectAllCommand { get; set; }

        public ICommand DeleteCommand { get; set; }

        public ICommand LinkCommand { get; set; }

        public ICommand RotateRightCommand { get; set; }

        public ICommand RotateLeftCommand { get; set; }

        public ICommand ZoomInCommand { get; set; }

        public ICommand ZoomOutCommand { get; set; }

        public ICommand FitToWidthCommand { get; set; }

        public ICommand FitToHeightCommand { get; set; }

        public ICommand IgnoreNotificationsCommand { get; set; }

        public ICommand ChangeBlankTypeCommand { get; set; }

        public ICommand SetCurrentSubjectCommand { get; set; }

        public ICommand SetCommentCommand { get; set; }
    }
}
