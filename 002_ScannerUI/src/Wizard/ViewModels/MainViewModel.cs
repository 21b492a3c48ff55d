/*
 * Hosts the wizard shell. It holds the shared ExamInfo and mirrors the active step through the
 * static CurrentStepChanged event. On Loaded it resolves the exam service, builds the steps and
 * reads the station. When no station is stored it opens a station dialog, and cancelling that
 * dialog shuts the application down. On application closing it saves the current auditory for the
 * current exam.
 */
using AutoMapper;
using CommonServiceLocator;
using Data.Transfer.Enities;
using Kim.Common;
using Kim.Common.Infrastructure;
using Kim.Crypto.Interfaces;
using Kim.Crypto.UI.Infrastructure;
using Loyc.Collections;
using Microsoft.WindowsAPICodePack.Dialogs;
using PDTService.Service;
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.UI.Base;
using Scanner.UI.Core;
using Scanner.UI.Dialogs;
using Scanner.UI.Services;
using Scanner.WpfUtils.Commands;
using Scanner.WpfUtils.Resources;
using System;
using System.Windows;
using System.Windows.Input;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Wizard.ViewModels
{
    class MainViewModel : BaseViewModel
    {
        private readonly IDialogService _dialogService;
        /// <summary>
        /// Resolved from the service locator in Loaded rather than injected, so it is null until
        /// Loaded has run.
        /// </summary>
        private IExamService _examService;
        private readonly IWizardStepBuilder _stepBuilder;
        private readonly ILogger _logger;

        public ExamInfo ExamInfo
        {
            get => GetValue(() => ExamInfo);
            private set
            {
                SetValue(() => ExamInfo, value);
                NotifyPropertyChanged(() => ExamInfo);
            }
        }

        public StepBaseViewModel CurrentStep
        {
            get => GetValue(() => CurrentStep);
            set => SetValue(() => CurrentStep, value);
        }

        public string Title { get; set; }

        public MainViewModel(
            ExamInfo examInfo,
            IWizardStepBuilder wizardStepBuilder,
            IDialogService dialogService,
            ILogger logger)
        {
            ExamInfo = examInfo;
            _stepBuilder = wizardStepBuilder;
            _dialogService = dialogService;
            _logger = logger;

            LoadedCommand = new RelayCommand(Loaded);
            // Subscribes to a static event, so whichever step raises CurrentStepChanged becomes
            // CurrentStep on this instance.
            StepBaseViewModel.CurrentStepChanged += (s, e) => CurrentStep = e;
            // Adds BeforeClosing to the shared closing command.
            GlobalCommands.ClosingAppCommand.RegisterCommand(new RelayCommand(BeforeClosing));
        }

        public ICommand LoadedCommand { get; set; }

        /// <summary>
        /// Any exception from the save is logged instead of being rethrown from the async void
        /// handler.
        /// </summary>
        private async void BeforeClosing()
        {
            try
            {
                if (ExamInfo.CurrentAuditory != null)
                {
                    await _examService.SaveCurrentAuditoryAsync(ExamInfo.CurrentExam, ExamInfo.CurrentAuditory);
                }
            }
            catch (Exception e)
            {
                _logger.Error(e, true);
            }
        }

        public async void Loaded()
        {
            _examService = ServiceLocator.Current.GetInstance<IExamService>();
            // Steps are built before GetStartup is asked for; the station is read only after both
            // calls.
            _stepBuilder.Build();
            _stepBuilder.GetStartup();
            ExamInfo.Station = await _examService.GetStationAsync();

            if (ExamInfo.Station == null)
            {
                var parameters = new DialogParameters();
                parameters.Add("examinfo", ExamInfo);
                // The dialog receives the shared ExamInfo under the key "examinfo"; its result is
                // handled in StationInfoChangedCallback.
                _dialogService.ShowDialog("StationInfoView", parameters, StationInfoChangedCallback);
            }
        }

        private async void StationInfoChangedCallback(IDialogResult result)
        {
            // Any result other than OK sets ForceShutdown before Shutdown is called and returns
            // without reading the station.
            if (result.Result != ButtonResult.OK)
            {
                ScanConstants.ForceShutdown = true;
                Application.Current.Shutdown();
                return;
            }

            // After OK, the station is read back from the service instead of being taken from the
            // dialog.
            ExamInfo.Station = await _examService.GetStationAsync();
        }
    }
}
