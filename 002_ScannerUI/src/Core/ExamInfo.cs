/*
 * Holds the selected station, exam and auditory as change-notifying state that view models share,
 * and raises events when the exam or auditory is set. The CurrentExam setter does five things in
 * this order: it stores the exam, clears CurrentAuditory, refreshes CurrentSubject, raises
 * OnCurrentExamChanged and logs the choice.
 */
using Kim.Common.Infrastructure;
using Scanner.Engine.Dto;
using System;
using UI.Helpers;

namespace Scanner.UI.Core
{
    public class ExamInfo : PropertyChangedNotification
    {
        public event Action<bool> OnCurrentAuditoryChanged;

        public event Action OnCurrentExamChanged;

        private readonly ILogger _logger;

        public ExamInfo(ILogger logger)
        {
            _logger = logger;
        }

        public Station Station
        {
            get => GetValue<Station>(() => Station);
            set => SetValue(() => Station, value);
        }

        public ExamView CurrentExam
        {
            get => GetValue<ExamView>(() => CurrentExam);
            set
            {
                SetValue(() => CurrentExam, value);
                // Clearing the auditory before OnCurrentExamChanged means handlers never see an
                // auditory left over from the previous exam; this also raises
                // OnCurrentAuditoryChanged.
                CurrentAuditory = null;
                NotifyPropertyChanged(() => CurrentSubject);
                OnCurrentExamChanged?.Invoke();
                if (CurrentExam != null)
                {
                    _logger.Info("Выбран экзамен " + CurrentExam.Info());
                }
            }
        }

        /// <summary>
        /// Derived with no stored value, so its change is announced by hand from the CurrentExam
        /// setter.
        /// </summary>
        public Subject CurrentSubject
        {
            get { return CurrentExam?.Subject; }
        }

        public Auditory CurrentAuditory
        {
            get => GetValue<Auditory>(() => CurrentAuditory);
            set
            {
                var old = CurrentAuditory?.Id;
                SetValue(() => CurrentAuditory, value);
                if (CurrentAuditory != null)
                {
                    _logger.Info("Выбрана аудитория: " + (CurrentAuditory.IsStaff ? "Штаб" : $"{CurrentAuditory.Code:0000}"));
                }
                // The argument is true when the id did not change, including null to null, so
                // clearing an already empty selection passes true.
                OnCurrentAuditoryChanged?.Invoke(old == value?.Id);
            }
        }

    }
}
