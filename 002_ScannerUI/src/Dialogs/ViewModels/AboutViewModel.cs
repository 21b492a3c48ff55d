using Prism.Services.Dialogs;
using WpfUtils.Base;

namespace Scanner.UI.Dialogs.ViewModels
{
    /// <summary>
    /// The station's name and version.
    /// </summary>
    public class AboutViewModel : DialogViewModel
    {
        public override string Title => "О программе";

        public string ProductName => "Станция сканирования";

        public string Version => typeof(AboutViewModel).Assembly.GetName().Version.ToString();

        protected override void Commit() => RaiseRequestClose(new DialogResult(ButtonResult.OK));
    }
}
