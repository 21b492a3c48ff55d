/*
 * Shows notifications about incorrect data grouped by auditory, received under the "items"
 * parameter. Selecting an auditory writes it to the shared ExamInfo as the current auditory and
 * cancels the dialog, so the caller reads the choice from ExamInfo rather than from the dialog
 * result. SaveReport asks for a PDF path, builds the report from the grouped items through the
 * report service, and then offers to open it.
 */
using Microsoft.WindowsAPICodePack.Dialogs;
using Prism.Services.Dialogs;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.UI.Core;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Kim.Common.Infrastructure;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class NotificationsViewModel : DialogViewModel
    {
        /// <summary>
        /// Shared exam state: SaveReport reads the station, exam and subject from it, and
        /// SelectAuditory writes the current auditory to it.
        /// </summary>
        private readonly ExamInfo _examInfo;
        private readonly IExamService _examService;
        private readonly IReportService _reportService;
        private readonly ILogger _logger;

        public override string Title => "Некорректные данные";
        public ICommand SelectAuditoryCommand { get; set; }
        public ICommand SaveReportCommand { get; set; }

        public NotificationsViewModel(IExamService examService, IReportService reportService, ILogger logger, ExamInfo examInfo)
        {
            _examService = examService;
            _reportService = reportService;
            _logger = logger;
            _examInfo = examInfo;
            SelectAuditoryCommand = new RelayCommand<Auditory>(SelectAuditory);
            SaveReportCommand = new RelayCommand(SaveReport);
        }
        public Dictionary<Auditory, ObservableCollection<NotificationItem>> NotificationItems
        {
            get => GetValue(() => NotificationItems);
            set => SetValue(() => NotificationItems, value);
        }

        private async void SaveReport()
        {
            // The exam service suggests the file name, which the user may change; closing the save
            // dialog without OK ends the method with nothing built.
            var fileName = _examService.GetExportNotificationReportFileName(_examInfo.Station, _examInfo.CurrentExam);
            using (var dialog = new CommonSaveFileDialog() { Filters = { new CommonFileDialogFilter("Report file", "pdf") }, DefaultFileName = fileName, Title = "Отчет" })
            {
                if (dialog.ShowDialog(Application.Current.MainWindow) != CommonFileDialogResult.Ok) return;
                fileName = dialog.FileName;
            }
            // Turns each collection into an IEnumerable to match the report service signature; the
            // keys stay the same auditories.
            var dict = NotificationItems.ToDictionary(d => d.Key, d => d.Value.AsEnumerable());

            await _reportService.BuildExportNotificationReport(dict, fileName, _examInfo.CurrentSubject);

            if (MessageBox.Show("Отчет успешно сохранен. Просмотреть отчет?", "Сохранение", MessageBoxButton.OKCancel,
                    MessageBoxImage.Information) == MessageBoxResult.OK)
            {
                try
                {
                    // A failure to open the file is only logged, because the report has already
                    // been saved by this point.
                    System.Diagnostics.Process.Start(fileName);
                }
                catch (System.Exception e)
                {
                    _logger.Error(e, true);
                }
            }
        }

        private void SelectAuditory(Auditory obj)
        {
            _examInfo.CurrentAuditory = obj;
            // Closes the dialog; the chosen auditory reaches the caller through ExamInfo, not
            // through the dialog result.
            Cancel();
        }

        public override void OnDialogOpened(IDialogParameters parameters)
        {
            NotificationItems = parameters.GetValue<Dictionary<Auditory, ObservableCollection<NotificationItem>>>("items");
        }

        protected override void Commit()
        {
            RaiseRequestClose(new DialogResult(Prism.Services.Dialogs.ButtonResult.OK));
        }
    }
}
