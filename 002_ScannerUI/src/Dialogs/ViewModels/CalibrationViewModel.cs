using Prism.Services.Dialogs;
using WpfUtils.Base;

namespace Scanner.UI.Dialogs.ViewModels
{
    /// <summary>
    /// Offered when the scanner could not be calibrated: OK calibrates again with the staff
    /// calibration sheet.
    /// </summary>
    public class CalibrationViewModel : DialogViewModel
    {
        public override string Title => "Калибровка сканера";

        public string Message => "Сканер не откалиброван. Положите в сканер калибровочный лист штаба и нажмите ОК.";

        protected override void Commit() => RaiseRequestClose(new DialogResult(ButtonResult.OK));
    }
}
