/*
 * Shows help text passed under the "help" parameter, and commit simply closes the dialog with an
 * OK result.
 */
using Prism.Services.Dialogs;
using WpfUtils.Base;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class HelpViewModel : DialogViewModel
    {
        public string Help { get => GetValue(() => Help); set => SetValue(() => Help, value); }

        public override void OnDialogOpened(IDialogParameters parameters)
        {
            Help = parameters.GetValue<string>("help");
        }

        public override string Title => "Справка";

        protected override void Commit()
        {
            RaiseRequestClose(new DialogResult(Prism.Services.Dialogs.ButtonResult.OK));
        }
    }
}
