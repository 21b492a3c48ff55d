/*
 * Dialog view model for the comment attached to a set of images, given by their keys. It is filled
 * from the "comment" and "keys" parameters. Commit only returns both with OK, while Delete goes
 * through the scan service using the station, auditory and subject from the shared ExamInfo.
 */
using Scanner.Engine.Interfaces;
using Scanner.UI.Core;
using System;
using System.Collections.Generic;
using WpfUtils.Base;
using WpfUtils.Helpers;
using Prism.Services.Dialogs;
using Prism.Regions;
namespace Scanner.UI.Dialogs.ViewModels
{
    public class SetCommentViewModel : DialogViewModel
    {
        private readonly ExamInfo _examInfo;
        private readonly IScanService _scanService;

        public SetCommentViewModel(ExamInfo examInfo, IScanService scanService)
        {
            _examInfo = examInfo;
            _scanService = scanService;
            DeleteCommand = new RelayCommand(Delete);
        }

        public override string Title => "Комментарий к некачественным изображениям";

        public override void OnDialogOpened(IDialogParameters parameters)
        {
            // A prefilled comment lets the user edit an existing one; ImageKeys passes through
            // unchanged to either result.
            Comment = parameters.GetValue<string>("comment");
            ImageKeys = parameters.GetValue<List<Guid>>("keys");
        }

        public List<Guid> ImageKeys { get; set; }

        public string Comment
        {
            get => GetValue<string>(() => Comment);
            set => SetValue(() => Comment, value);
        }

        public System.Windows.Input.ICommand DeleteCommand { get; set; }

        /// <summary>
        /// An empty comment cannot be committed, so removing a comment goes through Delete.
        /// </summary>
        protected override bool CanCommit() => !string.IsNullOrEmpty(Comment);

        protected override void Commit()
        {
            var result = new DialogResult(ButtonResult.OK);
            result.Parameters.Add("comment", Comment);
            result.Parameters.Add("keys", ImageKeys);

            RaiseRequestClose(result);
        }

        /// <summary>
        /// Sends the keys with no comment text. It then closes with OK and the "keys" but no
        /// "comment", which separates it from Commit.
        /// </summary>
        public async void Delete()
        {
            // Station, auditory and subject are read from ExamInfo at this moment, and the dialog
            // closes only after the service call completes.
            await _scanService.SetCommentAsync(_examInfo.Station, _examInfo.CurrentAuditory, _examInfo.CurrentSubject, ImageKeys);
            var result = new DialogResult(ButtonResult.OK);
            result.Parameters.Add("keys", ImageKeys);
            RaiseRequestClose(result);
        }
    }
}
