using System;
using System.Windows.Input;
using CommonServiceLocator;
using Prism.Regions;
using Scanner.Engine.Core;
using Scanner.Engine.Interfaces;
using Scanner.UI.Core;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Base
{
    /// <summary>
    /// A step of the wizard. The step builder loads it once its view is shown and unloads it when
    /// the step is left; the header, breadcrumb and control-button regions read its state.
    /// </summary>
    public abstract class StepBaseViewModel : BaseViewModel
    {
        private readonly IWizardStepBuilder _wizard;

        /// <summary>
        /// Raised with each step that is loaded.
        /// </summary>
        public static event EventHandler<StepBaseViewModel> CurrentStepChanged;

        protected StepBaseViewModel()
        {
            var locator = ServiceLocator.Current;
            ExamInfo = locator.GetInstance<ExamInfo>();
            ExamService = locator.GetInstance<IExamService>();
            ScanService = locator.GetInstance<IScanService>();
            RegionManager = locator.GetInstance<IRegionManager>();
            _wizard = locator.GetInstance<IWizardStepBuilder>();
            NextCommand = new RelayCommand(MoveNext, CanMoveNext);
            BackCommand = new RelayCommand(MovePrevious);
        }

        public ExamInfo ExamInfo { get; protected set; }

        protected IExamService ExamService { get; }

        protected IScanService ScanService { get; }

        protected IRegionManager RegionManager { get; }

        public ICommand NextCommand { get; }

        public ICommand BackCommand { get; }

        public abstract string Title { get; }

        public abstract string Description { get; }

        public abstract ExamState CurrentState { get; }

        public abstract StepType StepType { get; }

        /// <summary>
        /// The name of the step's view, under which it is navigated to.
        /// </summary>
        public abstract string StepName { get; }

        public virtual bool IsHeaderVisible => true;

        public virtual bool IsBreadCrumbVisible => true;

        public virtual bool ShowInBreadcrumb => true;

        public virtual bool IsControlButtonVisible => true;

        /// <summary>
        /// A step reached only by its own commands: it shows no Back and Next buttons.
        /// </summary>
        public virtual bool IsDirectOnly => false;

        public virtual bool IsBackButtonVisible { get; set; }

        public virtual bool IsNextButtonVisible { get; set; }

        public virtual string NextButtonText => "Далее";

        public void Enter()
        {
            CurrentStepChanged?.Invoke(this, this);
            StepLoaded();
        }

        public void Leave() => StepUnloaded();

        protected virtual void StepLoaded() => SetControlButtons();

        protected virtual void StepUnloaded()
        {
        }

        /// <summary>
        /// Shows Back and Next where they lead somewhere and hands this step to the header,
        /// breadcrumb and control-button regions.
        /// </summary>
        protected void SetControlButtons()
        {
            IsBackButtonVisible = !IsDirectOnly && _wizard.GetPrevious(this) != null;
            IsNextButtonVisible = !IsDirectOnly && _wizard.GetNext(this) != null;
            var parameters = new NavigationParameters { { "step", this }, { "examinfo", ExamInfo } };
            RegionManager.RequestNavigate(Regions.HeaderRegion, new Uri("HeaderView", UriKind.Relative), parameters);
            RegionManager.RequestNavigate(Regions.BreadcrumbRegion, new Uri("BreadcrumbView", UriKind.Relative), parameters);
            RegionManager.RequestNavigate(Regions.ControlButtonsRegion, new Uri("ControlButtonsView", UriKind.Relative), parameters);
        }

        protected virtual bool CanMoveNext() => true;

        protected virtual void MoveNext() => MoveTo(_wizard.GetNext(this));

        protected virtual void MovePrevious() => MoveTo(_wizard.GetPrevious(this));

        protected void MoveTo(string stepName)
        {
            if (stepName != null) _wizard.MoveTo(this, stepName);
        }
    }
}
