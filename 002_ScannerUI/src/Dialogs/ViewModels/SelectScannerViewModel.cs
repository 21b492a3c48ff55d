/*
 * Dialog view model that lists the scanner names from the scan manager and preselects the one the
 * scan service holds for the current exam. Committing closes with OK and puts the chosen name
 * under the "scanner" key.
 */
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine.Interfaces;
using Scanner.UI.Core;
using System.Collections.ObjectModel;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class SelectScannerViewModel : DialogViewModel
    {
        private readonly ExamInfo _examInfo;
        private readonly IScanManager  _scanManager;
        private readonly IScanService _scanService;
        public SelectScannerViewModel(IScanManager scanManager, IScanService scanService, ExamInfo examInfo)
        {
            _scanManager = scanManager;
            _scanService = scanService;
            _examInfo = examInfo;
            Scanners = new ObservableCollection<string>(_scanManager.GetScanners());
            // ExamInfo.CurrentExam must be set before this view model is created, since its Id is
            // read in the constructor.
            SelectedScanner = _scanService.GetScanner(_examInfo.CurrentExam.Id);
        }
        public override string Title => "Выбор сканера";

        /// <summary>
        /// Nothing is read from the parameters; the list and the selection are fixed in the
        /// constructor.
        /// </summary>
        public override void OnDialogOpened(IDialogParameters parameters)
        {
        }

        public ObservableCollection<string> Scanners
        {
            get => GetValue<ObservableCollection<string>>(() => Scanners);
            set => SetValue(() => Scanners, value);
        }
        public string SelectedScanner
        {
            get => GetValue<string>(() => SelectedScanner);
            set => SetValue(() => SelectedScanner, value);
        }
        /// <summary>
        /// OK is enabled only while a non-empty scanner name is selected.
        /// </summary>
        protected override bool CanCommit() => !string.IsNullOrEmpty(SelectedScanner);

        protected override void Commit()
        {
            var result = new DialogResult(ButtonResult.OK);
            result.Parameters.Add("scanner", SelectedScanner);
            RaiseRequestClose(result);
        }
    }
}
