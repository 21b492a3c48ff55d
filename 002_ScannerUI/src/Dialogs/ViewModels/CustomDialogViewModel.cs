/*
 * Generic message dialog: the caption, message, image and list of buttons all come from the dialog
 * parameters. Clicking any button closes the dialog with that button's own result and passes the
 * button itself back under the "button" key, so the caller decides what to do with the choice.
 */
using Prism.Services.Dialogs;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class CustomDialogViewModel : DialogViewModel
    {
        private string _title;
        public override string Title => _title;
        public override void OnDialogOpened(IDialogParameters parameters)
        {
            // The caption goes into the title field, not into the Caption property, which is left
            // unset here.
            _title = parameters.GetValue<string>("caption");
            Message = parameters.GetValue<string>("message");
            MessageBoxImage = parameters.GetValue<MessageBoxImage>("image");
            Buttons = parameters.GetValue<List<ButtonInfo>>("buttons");
        }

        /// <summary>
        /// Empty because the dialog closes through ButtonClickCommand rather than through the base
        /// commit.
        /// </summary>
        protected override void Commit()
        {
        }

        public virtual string Caption { get => GetValue(() => Caption); set => SetValue(() => Caption, value); }

        public virtual string Message { get => GetValue(() => Message); set => SetValue(() => Message, value); }

        public MessageBoxImage MessageBoxImage { get => GetValue(() => MessageBoxImage); set => SetValue(() => MessageBoxImage, value); }

        public List<ButtonInfo> Buttons { get => GetValue(() => Buttons); set => SetValue(() => Buttons, value); }

        public ICommand ButtonClickCommand { get; set; }
        public CustomDialogViewModel()
        {
            ButtonClickCommand = new RelayCommand<ButtonInfo>(ExecuteCommand);
            
        }

        private void ExecuteCommand(ButtonInfo button)
        {
            // Each button supplies its own ButtonResult, so several buttons may close with OK and
            // can be told apart only by the returned button.
            var res = new DialogResult(button.ButtonResult);
            res.Parameters.Add("button", button);
            RaiseRequestClose(res);
        }
    }
}
