/*
 * Resolves every step view model once in Build and keys it by view name. Build must run before any
 * other member, because _steps is null until then. MoveTo leaves the old step, records where an
 * off-path step came from and asks the step region to navigate. Only when the region reports the
 * latest navigation complete does it set _current and call Enter. GetNext and GetPrevious only
 * return step names; the caller passes them to MoveTo.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Prism.Ioc;
using Prism.Regions;
using Scanner.UI.Base;
using Scanner.UI.Core;
using Scanner.UI.Dialogs.ViewModels;
using Scanner.UI.Dto;
using Scanner.UI.Wizard.ViewModels;

namespace Scanner.UI.Services
{
    /// <summary>
    /// Builds the wizard's steps and shows them in the step region. Back and Next follow the
    /// wizard's path; a step off the path goes back to the step it was reached from, and Next of
    /// a direct-only step starts the path.
    /// </summary>
    public class WizardStepBuilder : IWizardStepBuilder
    {
        /// <summary>
        /// Order of the main path. GetNext and GetPrevious step through it by index, and the
        /// breadcrumb lists only these four steps.
        /// </summary>
        private static readonly string[] Path = { "TechRequirementsView", "LoadKeyAndJournalsView", "ScanView", "ExportView" };

        private readonly IContainerProvider _container;
        private readonly IRegionManager _regionManager;
        private readonly ExamInfo _examInfo;
        /// <summary>
        /// For each step, the name of the step it was last reached from, unless that move was a
        /// Back. GetPrevious reads it for the first path step and for steps off the path.
        /// </summary>
        private readonly Dictionary<StepBaseViewModel, string> _reachedFrom = new Dictionary<StepBaseViewModel, string>();
        private Dictionary<string, StepBaseViewModel> _steps;
        private StepBaseViewModel _current;
        /// <summary>
        /// Incremented on every MoveTo. Each callback keeps its own value, so a callback that
        /// finishes after a newer MoveTo can tell it is stale.
        /// </summary>
        private int _navigations;

        public WizardStepBuilder(IContainerProvider container, IRegionManager regionManager, ExamInfo examInfo)
        {
            _container = container;
            _regionManager = regionManager;
            _examInfo = examInfo;
        }

        public void Build()
        {
            _steps = new Dictionary<string, StepBaseViewModel>
            {
                ["SelectExamView"] = _container.Resolve<SelectExamViewModel>(),
                ["CreateExamView"] = _container.Resolve<CreateExamViewModel>(),
                ["PrintDboView"] = _container.Resolve<PrintDboViewModel>(),
                ["TechRequirementsView"] = _container.Resolve<TechRequirementsViewModel>(),
                ["TestScanView"] = _container.Resolve<TestScanViewModel>(),
                ["LoadKeyAndJournalsView"] = _container.Resolve<LoadKeyAndJournalsViewModel>(),
                ["ScanView"] = _container.Resolve<ScanViewModel>(),
                ["DetailView"] = _container.Resolve<DetailViewModel>(),
                ["ExportView"] = _container.Resolve<ExportViewModel>()
            };
        }

        public StepBaseViewModel GetStartup()
        {
            MoveTo(null, "SelectExamView");
            return _steps["SelectExamView"];
        }

        /// <summary>
        /// IsCurrent compares against _current, which changes only when a navigation completes, not
        /// when MoveTo is called.
        /// </summary>
        public List<StepItem> GetBreadcrumbItems() => Path.Select(name => _steps[name]).Where(s => s.ShowInBreadcrumb)
            .Select(s => new StepItem { Title = s.Title, IsCurrent = s == _current }).ToList();

        public string GetNext(StepBaseViewModel step)
        {
            var index = Array.IndexOf(Path, NameOf(step));
            // ScanView (index 2) gives ExportView, and ExportView (index 3) gives null. An
            // off-path step such as TestScanView gives -1, so it returns TechRequirementsView if
            // it is direct-only and null otherwise.
            if (index < 0) return step.IsDirectOnly ? Path[0] : null;
            return index + 1 < Path.Length ? Path[index + 1] : null;
        }

        public string GetPrevious(StepBaseViewModel step)
        {
            var index = Array.IndexOf(Path, NameOf(step));
            // Index 0 and -1 fall through here. For example, TechRequirementsView reached from
            // SelectExamView goes back to SelectExamView.
            if (index > 0) return Path[index - 1];
            return _reachedFrom.TryGetValue(step, out var from) ? from : null;
        }

        /// <summary>
        /// Leaves the step, shows the named one and loads it. A step that moves on while it is
        /// being navigated to is not loaded after the step it moved to.
        /// </summary>
        public void MoveTo(StepBaseViewModel from, string stepName)
        {
            var step = _steps[stepName];
            var navigation = ++_navigations;
            from?.Leave();
            // A Back move is not recorded. Going back from DetailView to ScanView therefore keeps
            // ScanView's own origin instead of setting it to DetailView.
            if (from != null && stepName != GetPrevious(from)) _reachedFrom[step] = NameOf(from);
            var parameters = new NavigationParameters
            {
                { "step", step }, { "examinfo", _examInfo }, { "previousStep", from == null ? null : NameOf(from) }
            };
            _regionManager.RequestNavigate(Regions.StepRegion, new Uri(stepName, UriKind.Relative), result =>
            {
                if (result.Error != null) throw result.Error;
                // If MoveTo(A) is followed by MoveTo(B) before A completes, A holds 1 while the
                // counter is 2. A returns here, and A is never marked current or entered.
                if (navigation != _navigations) return;
                _current = step;
                step.Enter();
            }, parameters);
        }

        /// <summary>
        /// Linear reverse lookup. First throws InvalidOperationException if the step is not one of
        /// the built steps.
        /// </summary>
        private string NameOf(StepBaseViewModel step) => _steps.First(s => s.Value == step).Key;
    }
}
