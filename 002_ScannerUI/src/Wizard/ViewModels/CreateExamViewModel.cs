/*
 * Loading the step fills the subject and date lists from the exam service and preselects a date,
 * and Create stays disabled until both a subject and a date are chosen. Creating asks the service
 * for the exam, stores it as the current exam and only then advances the wizard, so later steps
 * find it in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.UI.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Wizard.ViewModels
{
    /// <summary>
    /// Step that makes a new exam of the station from a subject and an exam date of the reference
    /// data. The new exam becomes the current one and the wizard goes on as after selecting one.
    /// </summary>
    public class CreateExamViewModel : StepBaseViewModel
    {
        public CreateExamViewModel()
        {
            // CanCreate gates the command, which is what lets Create read SelectedExamDate.Value.
            CreateCommand = new RelayCommand(Create, CanCreate);
        }

        public ICommand CreateCommand { get; }

        public List<Subject> Subjects
        {
            get => GetValue(() => Subjects);
            set => SetValue(() => Subjects, value);
        }

        public DateTime[] ExamDates
        {
            get => GetValue(() => ExamDates);
            set => SetValue(() => ExamDates, value);
        }

        public Subject SelectedSubject
        {
            get => GetValue(() => SelectedSubject);
            set => SetValue(() => SelectedSubject, value);
        }

        public DateTime? SelectedExamDate
        {
            get => GetValue(() => SelectedExamDate);
            set => SetValue(() => SelectedExamDate, value);
        }

        public override string Title => "Новый экзамен";

        public override string Description => "Выберите предмет и дату экзамена.";

        public override ExamState CurrentState => ExamState.Unknown;

        public override StepType StepType => StepType.Tech;

        public override string StepName => "CreateExamView";

        public override bool IsBreadCrumbVisible => false;

        public override bool IsDirectOnly => true;

        protected override async void StepLoaded()
        {
            base.StepLoaded();
            // Subjects are listed by code; each load replaces both lists and clears the subject,
            // so every visit starts with no subject chosen.
            Subjects = (await ExamService.GetSubjectsAsync()).OrderBy(s => s.Code).ToList();
            // The cast below makes FirstOrDefault yield null rather than a default date when
            // nothing lies ahead, so ?? can fall back: with dates last week, next week and next
            // month, next week is chosen; with only past dates, the array's last element is.
            ExamDates = await ExamService.GetExamDatesAsync();
            SelectedSubject = null;
            // The nearest exam date from today on is offered first.
            SelectedExamDate = ExamDates.Cast<DateTime?>().FirstOrDefault(d => d >= DateTime.Today) ?? ExamDates.LastOrDefault();
        }

        private bool CanCreate() => SelectedSubject != null && SelectedExamDate != null;

        private async void Create()
        {
            try
            {
                ExamInfo.CurrentExam = await ExamService.CreateExamAsync(SelectedSubject, SelectedExamDate.Value);
                MoveNext();
            }
            catch (Exception e)
            {
                // If creation throws, the current exam keeps its old value and MoveNext is not
                // reached.
                ShowError(e);
            }
        }
    }
}
