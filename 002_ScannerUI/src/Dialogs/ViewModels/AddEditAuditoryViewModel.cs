using System;
using System.Collections.Generic;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;
using WpfUtils.Base;

namespace Scanner.UI.Dialogs.ViewModels
{
    /// <summary>
    /// A new room of the exam ("auditory" not given) or a change of one. The code is one of four
    /// digits that no other room of the exam has ("auditories" holds their codes); OK returns the
    /// room under "auditory".
    /// </summary>
    public class AddEditAuditoryViewModel : DialogViewModel
    {
        private Auditory _auditory;
        private Guid _examId;
        private List<int> _codes;

        public override string Title => _auditory == null ? "Новая аудитория" : "Аудитория";

        public Subject Subject
        {
            get => GetValue(() => Subject);
            set => SetValue(() => Subject, value);
        }

        public int? Code
        {
            get => GetValue(() => Code);
            set => SetValue(() => Code, value);
        }

        public int ParticipantCount
        {
            get => GetValue(() => ParticipantCount);
            set => SetValue(() => ParticipantCount, value);
        }

        /// <summary>
        /// The staff room keeps its code.
        /// </summary>
        public bool CanChangeCode => _auditory?.IsStaff != true;

        public string Error
        {
            get => GetValue(() => Error);
            set => SetValue(() => Error, value);
        }

        public override void OnDialogOpened(IDialogParameters parameters)
        {
            _examId = parameters.GetValue<Guid>("examId");
            _auditory = parameters.GetValue<Auditory>("auditory");
            _codes = parameters.GetValue<List<int>>("auditories") ?? new List<int>();
            Subject = parameters.GetValue<Subject>("subject");
            Code = _auditory?.Code;
            ParticipantCount = _auditory?.ParticipantCount ?? 0;
            NotifyPropertyChanged(nameof(Title));
            NotifyPropertyChanged(nameof(CanChangeCode));
        }

        protected override bool CanCommit() => Code > 0 && Code <= 9999 && ParticipantCount >= 0;

        protected override void Commit()
        {
            if (Code != _auditory?.Code && _codes.Contains(Code.Value))
            {
                Error = $"Аудитория {Code:0000} уже есть.";
                return;
            }

            var auditory = _auditory ?? new Auditory { ExamId = _examId };
            auditory.Code = Code.Value;
            auditory.ParticipantCount = ParticipantCount;
            var result = new DialogResult(ButtonResult.OK);
            result.Parameters.Add("auditory", auditory);
            RaiseRequestClose(result);
        }
    }
}
