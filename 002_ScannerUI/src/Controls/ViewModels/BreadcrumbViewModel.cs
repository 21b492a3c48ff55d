/*
 * Backs the breadcrumb bar of the scanner wizard. On each Prism navigation it reads the "step" and
 * "examinfo" parameters and shows or collapses itself by the step's IsBreadCrumbVisible flag. When
 * the bar is visible it reloads the breadcrumb items from the step builder. A DispatcherTimer
 * refreshes disk free-space info every minute; it is created and ticked once in the constructor,
 * then started and stopped by the view's Loaded and Unloaded commands. For an Inner exam on the
 * export step it enables revising and builds a label naming the form kind that matches the
 * subject's blank set type.
 */
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine.Interfaces;
using Scanner.UI.Base;
using Scanner.UI.Core;
using Scanner.UI.Dto;
using Scanner.UI.Wizard.ViewModels;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using Kim.Common.Utils;
using Kim.Extension;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Controls.ViewModels
{
    public class BreadcrumbViewModel : BaseViewModel, INavigationAware
    {
        private readonly IWizardStepBuilder _wizardStepBuilder;
        private readonly IDialogService _dialogService;
        private readonly IConfigurationService _configService;
        /// <summary>
        /// Runs on the UI dispatcher, so Timer_Tick can set the bound DiscInfo property directly;
        /// it only ticks between Loaded and Unloaded.
        /// </summary>
        private readonly DispatcherTimer _timer;

        public ICommand AboutCommand { get; set; }

        public ICommand LoadedCommand { get; set; }

        public ICommand UnloadedCommand { get; set; }

        public SysDiscInfo DiscInfo
        {
            get => GetValue(() => DiscInfo);
            set => SetValue(() => DiscInfo, value);
        }
        
        public Visibility TestFolderVisibility
        {
            get => GetValue(() => TestFolderVisibility);
            set => SetValue(() => TestFolderVisibility, value);
        }
        
        public List<StepItem> Steps
        {
            get => GetValue(() => Steps);
            set => SetValue(() => Steps, value);
        }

        public Visibility Visibility
        {
            get => GetValue(() => Visibility);
            set => SetValue(() => Visibility, value);
        }

        public string VedName
        {
            get => GetValue(() => VedName);
            set => SetValue(() => VedName, value);
        }

        public bool ReviseAllowed
        {
            get => GetValue(() => ReviseAllowed);
            set => SetValue(() => ReviseAllowed, value);
        }

        public BreadcrumbViewModel(IWizardStepBuilder wizardStepBuilder, IDialogService dialogService,
            IConfigurationService configService)
        {
            AboutCommand = new RelayCommand(ShowAboutView);
            LoadedCommand = new RelayCommand(Loaded);
            UnloadedCommand = new RelayCommand(Unloaded);

            _wizardStepBuilder = wizardStepBuilder;
            _dialogService = dialogService;
            _configService = configService;

            _timer = new DispatcherTimer()
            {
                Interval = TimeSpan.FromMinutes(1)
            };

            _timer.Tick += Timer_Tick;
            // Called once directly so DiscInfo has a value before the view loads and before the
            // first minute passes.
            Timer_Tick(this, new EventArgs());
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
            // A missing or non-numeric FreeSpaceLimit setting falls back to 300, which is passed
            // to SystemDiscManager.Calculate as it stands.
            if (!int.TryParse(ConfigurationManager.AppSettings["FreeSpaceLimit"], out var limit)) limit = 300;
            DiscInfo = SystemDiscManager.Calculate(limit);
        }

        private void Loaded()
        {
            _timer?.Start();
        }

        private void Unloaded()
        {
            _timer?.Stop();
        }

        private void ShowAboutView()
        {
            _dialogService.ShowDialog("AboutView", null, null);
        }

        private void LoadSteps()
        {
            Steps = _wizardStepBuilder.GetBreadcrumbItems();
        }

        public void OnNavigatedTo(NavigationContext navigationContext)
        {
            var currentStep = navigationContext.Parameters.GetValue<StepBaseViewModel>("step");

            var examInfo = navigationContext.Parameters.GetValue<ExamInfo>("examinfo");

            // A null step and a step with IsBreadCrumbVisible false both collapse the bar, and
            // Steps then keeps whatever an earlier navigation loaded.
            Visibility = currentStep != null && currentStep.IsBreadCrumbVisible ? Visibility.Visible : Visibility.Collapsed;

            if (currentStep != null && currentStep.IsBreadCrumbVisible)
            {
                LoadSteps();
            }

            // Revise is offered only for an Inner exam on the export step; in every other case
            // VedName keeps its previous value.
            ReviseAllowed = _configService.ExamType == Scheduler.Core.Enums.ExamType.Inner &&
                            currentStep is ExportViewModel;

            if (ReviseAllowed)
            {
                // Oms maps to GiaTestWorks and Oge to GiaOgeWorks; any other blank set type, and a
                // null examinfo or subject, falls through to GiaEgeWorks.
                var vedType = examInfo?.CurrentSubject?.BlankSetType == Scheduler.Core.Enums.BlankSetType.Oms
                    ? Kim.Common.Infrastructure.Enums.FormStationCodes.GiaTestWorks.GetDescription()
                    : examInfo?.CurrentSubject?.BlankSetType == Scheduler.Core.Enums.BlankSetType.Oge
                        ? Kim.Common.Infrastructure.Enums.FormStationCodes.GiaOgeWorks.GetDescription()
                        : Kim.Common.Infrastructure.Enums.FormStationCodes.GiaEgeWorks.GetDescription();

                VedName = $"Сверка по {vedType}";
            }
        }

        /// <summary>
        /// Returning true makes Prism reuse this instance for every navigation into its region
        /// instead of creating a new one.
        /// </summary>
        public bool IsNavigationTarget(NavigationContext navigationContext)
        {
            return true;
        }

        public void OnNavigatedFrom(NavigationContext navigationContext)
        {
        }
    }
}
