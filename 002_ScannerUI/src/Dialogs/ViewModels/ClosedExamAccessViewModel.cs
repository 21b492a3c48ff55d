/*
 * Backs a dialog shown when access to an exam is restricted. On opening it reads the station and
 * exam from the dialog parameters, and under digital-token encryption it loads the token from the
 * exam service. The user can build an end-of-exam protocol for a driver picked in a separate modal
 * dialog, then open the protocol or its folder from a custom message dialog. The user can also
 * check the token through the login form. Commit needs a successful token check only in
 * digital-token mode, and it returns the exam to the caller under the "exam" key.
 */
using AutoMapper.Mappers;
using Kim.Common.Configurations;
using Kim.Common.Infrastructure.Enums;
using Kim.Crypto.Interfaces;
using Kim.Crypto.Interfaces.Entities;
using Kim.ValidationMessage.Enums;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.WpfUtils.Resources;
using WpfUtils.Base;
using WpfUtils.Helpers;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing.Printing;
using System.Windows;
using System.Windows.Input;

namespace Scanner.UI.Dialogs.ViewModels
{
    internal class ClosedExamAccessViewModel : DialogViewModel
    {
        /// <summary>
        /// Set from the dialog parameters in OnDialogOpened and read by the commands, so these stay
        /// null until the dialog has opened.
        /// </summary>
        private Station _station;
        private ExamView _exam;
        /// <summary>
        /// Holds the token loaded for digital-token encryption and is null in any other mode, which
        /// CanCheckToken relies on.
        /// </summary>
        private ICspProvider _token;

        private readonly EndExamView _endExamResource;
        private readonly IConfigurationService _configurationService;
        private readonly IDialogService _dialogService;
        private readonly IExamService _examService;
        private readonly ICryptoService _cryptoService;
        private readonly Kim.Crypto.UI.LogInFormService _logInFormService;
        private readonly IReportService _reportService;
        public ClosedExamAccessView Resource { get => GetValue(() => Resource); set => SetValue(() => Resource, value); }
        public override string Title => "Доступ к экзамену ограничен";
        public ICommand SaveProtocolAndJournalCommand { get; set; }
        public ICommand CheckTokenCommand { get; set; }
        public EncryptionType EncryptionType { get => GetValue(() => EncryptionType); set => SetValue(() => EncryptionType, value); }
        public CheckItem TokenCheckResult { get => GetValue(() => TokenCheckResult); set => SetValue(() => TokenCheckResult, value); }

        public ClosedExamAccessViewModel(ClosedExamAccessView resource, EndExamView endExamResource, IConfigurationService configurationService, 
            IDialogService dialogService, IExamService examService, ICryptoService cryptoService, Kim.Crypto.UI.LogInFormService logInFormService, IReportService reportService)
        {
            Resource = resource;
            _endExamResource = endExamResource;
            _configurationService = configurationService;
            _dialogService = dialogService;
            _examService = examService;
            _cryptoService = cryptoService;
            _logInFormService = logInFormService;
            _reportService = reportService;

            SaveProtocolAndJournalCommand = new RelayCommand(SaveProtocolAndJournal, CanSaveProtocolAndJournal);
            CheckTokenCommand = new RelayCommand(CheckToken, CanCheckToken);
        }

        /// <summary>
        /// Always enabled outside digital-token mode; in that mode it stays disabled until the
        /// awaited GetTokenAsync in OnDialogOpened has stored a token.
        /// </summary>
        private bool CanCheckToken() => _configurationService.EncryptionType != EncryptionType.DigitalToken || _token != null;

        private void CheckToken()
        {
            var handle = GetHandle();
            var resultViewModel = _logInFormService.ShowDialog(false, handle, true);

            // Any state other than Success sets the error result, which keeps CanCommit false in
            // digital-token mode.
            TokenCheckResult = resultViewModel.State != CheckTokenState.Success ? 
                new CheckItem { Result = CheckRuleResult.Error, Message = Resource.NeedRefreshTokenMsg } : 
                new CheckItem { Result = CheckRuleResult.Success, Message = Resource.TokenCheckedMsg };
        }

        /// <summary>
        /// Enabled only when the exam carries an end reason; _exam is null before the dialog opens.
        /// </summary>
        private bool CanSaveProtocolAndJournal() => _exam?.EndExamReason != null;

        private async void SaveProtocolAndJournal()
        {
            // Mirrors CanSaveProtocolAndJournal, so a direct call with no exam or no end reason
            // does nothing.
            if (_exam?.EndExamReason == null) return;

            // The stored end reason is a nullable value, cast here to the EndExamReason enum
            // passed to the report service.
            var reason = (EndExamReason)_exam.EndExamReason.Value;
            var driver = SelectDriver();

            // An empty driver means the selection dialog was not closed with OK, so no report is
            // built.
            if (string.IsNullOrEmpty(driver))
                return;

            try
            {
                SetIsBusy("Формирование протокола...");
                var fileName = await _reportService.BuildEndExamReport(_station, _exam, reason, driver);
                ReleaseIsBusy();

                ShowProtocol(fileName);
            }
            catch (Exception e)
            {
                // Released here as well, because an exception skips the release inside the try
                // block and would otherwise leave the view busy.
                ReleaseIsBusy();
                ShowError(e);
            }
        }

        private string SelectDriver()
        {
            var driver = string.Empty;

            // Prism's ShowDialog is modal, so the callback has already run and set driver before
            // the method returns; any result other than OK leaves it empty.
            _dialogService.ShowDialog("SelectDriverView", null, r =>
            {
                if (r.Result == ButtonResult.OK)
                {
                    driver = r.Parameters.GetValue<string>("driver");
                }
            });
            return driver;
        }


        /// <summary>
        /// Declared async void so the token fetch can be awaited; TokenCheckResult is null until
        /// this method finishes, and CanCommit then treats it as not checked.
        /// </summary>
        public override async void OnDialogOpened(IDialogParameters parameters)
        {
            EncryptionType = _configurationService.EncryptionType;
            _station = parameters.GetValue<Station>("station");
            _exam = parameters.GetValue<ExamView>("exam");

            // Only digital-token mode needs a token; in any other mode it is cleared to null.
            if (EncryptionType == EncryptionType.DigitalToken)
                _token = await _examService.GetTokenAsync();
            else _token = null;

            // Every opening starts from the error state, so in digital-token mode the token must
            // be checked again before commit.
            TokenCheckResult = new CheckItem { Result = CheckRuleResult.Error, Message = Resource.NeedRefreshTokenMsg };
        } 

        protected override bool CanCommit()
        {
            // Example: in DigitalToken mode with a null or Error check result this returns false;
            // with any other encryption type it returns true whatever the check result.
            return EncryptionType == EncryptionType.DigitalToken? TokenCheckResult?.Result == CheckRuleResult.Success : true;
        }

        protected override void Commit()
        {
            var res = new DialogResult(ButtonResult.OK);
            res.Parameters.Add("exam", _exam);
            RaiseRequestClose(res);
        }

        private void ShowProtocol(string protocolFileName)
        {
            // The first two buttons carry commands that take the protocol path as their argument;
            // CustomDialogCallback runs the chosen button's command after the dialog closes, and
            // the plain OK button has no command.
            var buttons = new List<ButtonInfo>() {
                new ButtonInfo { Text= "Открыть папку", ButtonResult = ButtonResult.OK, Command = new RelayCommand<object>(OpenProtocolFolder), CommandArgs = protocolFileName},
                new ButtonInfo { Text= "Открыть протокол", ButtonResult= ButtonResult.OK, Command = new RelayCommand<object>(OpenProtocol), CommandArgs = protocolFileName },
                new ButtonInfo { Text= "ОК", ButtonResult = ButtonResult.OK},
            };

            var parameters = new DialogParameters
            {
                { "caption", "Протокол проведения экзамена" },
                { "message", _endExamResource.ProtocolSavedMgs },
                { "image", MessageBoxImage.Information },
                { "buttons", buttons }
            };

            _dialogService.ShowDialog("CustomDialogView", parameters, CustomDialogCallback);
        }

        private void OpenProtocolFolder(object fileName)
        {
            // The /select switch opens Explorer with the protocol file highlighted in its folder.
            Process.Start("explorer.exe", $"/select, {fileName}");
        }
        private void OpenProtocol(object fileName)
        {
            Process.Start($"{fileName}");
        }


        private void CustomDialogCallback(IDialogResult r)
        {
            var button = r.Parameters.GetValue<ButtonInfo>("button");
            // The custom dialog returns the clicked button under "button"; a missing button or one
            // without a command is skipped by the null checks.
            button?.Command?.Execute(button.CommandArgs);
        }
    }
}
