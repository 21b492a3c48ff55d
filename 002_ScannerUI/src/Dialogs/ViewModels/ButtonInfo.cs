using System.Windows.Input;
using Prism.Services.Dialogs;

namespace Scanner.UI.Dialogs.ViewModels
{
    /// <summary>
    /// A button of the custom dialog: its text, the result it closes the dialog with and the
    /// command the caller runs with CommandArgs afterwards.
    /// </summary>
    public class ButtonInfo
    {
        public string Text { get; set; }

        public ButtonResult ButtonResult { get; set; }

        public ICommand Command { get; set; }

        public object CommandArgs { get; set; }
    }
}
