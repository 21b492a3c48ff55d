/*
 * Backs the dialog where the user picks why use of the station for an exam ends. On opening it
 * loads the exam and station from the parameters. It then decides whether the standard reason is
 * allowed by asking the exam service about blanks and, for regions that scan in the auditory, by
 * checking the staff auditory's notifications. SelectReasonCommand records a reason and marks it
 * as selected. Commit is enabled only after that, and it returns the reason under the "reason"
 * key.
 */
using Kim.Common.Configurations;
using Kim.Common.Infrastructure.Enums;
using Prism.Services.Dialogs;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Auditory;
using Scanner.Engine.Interfaces;
using Scanner.WpfUtils.Resources;
using System;
using System.Linq;
using System.Security.Policy;
using System.Windows.Input;
using Kim.Common.Infrastructure;
using Scanner.UI.Core;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class EndExamViewModel : DialogViewModel
    {
        private readonly IExamService _examService;
        private readonly INotificationService _notificationService;
        private readonly IConfigurationService _configurationService;
        private readonly ILogger _logger;

        public EndExamView Resouce { get; }
        public override string Title => "Использование станции";
        public ICommand SelectReasonCommand { get; set; }
        public ICommand ContentLoadedCommand { get; set; }
        public EncryptionType EncryptionType { get => GetValue(() => EncryptionType); set => SetValue(() => EncryptionType, value); }
        public Engine.Dto.Station Station { get => GetValue(() => Station); set => SetValue(() => Station, value); }
        public Engine.Dto.ExamView Exam { get => GetValue(() => Exam); set => SetValue(() => Exam, value); }
        public EndExamReason EndExamReason { get => GetValue(() => EndExamReason); set => SetValue(() => EndExamReason, value); }
        /// <summary>
        /// Set in OnDialogOpened and stays false until the asynchronous checks there complete.
        /// </summary>
        public bool AllowStardartReason { get => GetValue(() => AllowStardartReason); set => SetValue(() => AllowStardartReason, value); }
        /// <summary>
        /// Separate flag because EndExamReason is a non-nullable enum whose default cannot mark
        /// "nothing chosen"; CanCommit uses this flag.
        /// </summary>
        public bool ReasonIsSelected { get => GetValue(() => ReasonIsSelected); set => SetValue(() => ReasonIsSelected, value); }
        public EndExamViewModel(IExamService examService, INotificationService notificationService, IConfigurationService configurationService, ILogger logger, EndExamView resouce)
        {
            Resouce = resouce;
            _examService = examService;
            _notificationService = notificationService;
            _configurationService = configurationService;
            _logger = logger;
            SelectReasonCommand = new RelayCommand<EndExamReason>(SelectReason);
        }

        public override async void OnDialogOpened(IDialogParameters parameters)
        {
            EncryptionType = _configurationService.EncryptionType;
            Exam = parameters.GetValue<Engine.Dto.ExamView>("exam");
            _logger.Info($"EndExamViewModel - Текущий экзамен - {Exam?.Subject?.Name}");
            Station = parameters.GetValue<Engine.Dto.Station>("station");
            // Exam is dereferenced without a null check, so the caller must pass an "exam"
            // parameter.
            var hasBlanks = await _examService.HasBlanksAsync(Exam.Id);
            // Station-print subjects and exams that already have blanks skip the notification
            // check; the standard reason is then allowed exactly when blanks exist, so a
            // station-print subject with no blanks gets false.
            if (Exam.Subject.BlankSetType == Scheduler.Core.Enums.BlankSetType.UseStationPrint || hasBlanks)
            {
                AllowStardartReason = hasBlanks;
                return;
            }

            // A station with no region is looked up as region 0.
            if (Scanner.Engine.Core.RegionSourceManager.GetSourceByRegion(Station.Region??0).ScanInAuditory)
            {
                var auditory = await _examService.GetAuditoryAsync(Exam.Id, AuditoryCodes.Staff);
                var notifications = _notificationService.GetNotifications(auditory, Exam.Subject);
                // Allowed only when no notification for the staff auditory is in the Error state;
                // an empty list counts as allowed, because All returns true on an empty sequence.
                AllowStardartReason = notifications.All(r => r.State != NotificationState.Error);
            }
            else AllowStardartReason = false;
        }

        private void SelectReason(EndExamReason reason)
        {
            ReasonIsSelected = true;
            EndExamReason = reason;
        }

        protected override bool CanCommit() => ReasonIsSelected;

        protected override void Commit()
        {
            var res = new DialogResult(ButtonResult.OK);
            res.Parameters.Add("reason", EndExamReason);
            RaiseRequestClose(res);
        }
    }
}
