/*
 * Prism calls RegisterTypes before CreateShell, so every service and view is in the container
 * before the main window is resolved. Registration goes in three groups: station services, views
 * for region navigation paired with their view models, and dialogs. Navigation views and dialogs
 * are keyed by their class name by default, e.g. "ExportView" or "EndExamView".
 */
using System.Windows;
using Prism.Ioc;
using Scanner.Engine.Core.Serializer;
using Scanner.UI.Controls.ViewModels;
using Scanner.UI.Controls.Views;
using Scanner.UI.Dialogs.ViewModels;
using Scanner.UI.Navigation;
using Scanner.UI.Services;
using Scanner.UI.ViewModels;
using Scanner.UI.Views;
using Scanner.UI.Wizard.ViewModels;
using Scanner.UI.Wizard.Views;

namespace Scanner.UI
{
    /// <summary>
    /// The station: registers its services and every view under the name it is navigated to or
    /// shown with, then shows the main window.
    /// </summary>
    public partial class App
    {
        protected override Window CreateShell()
        {
            // Resolving through the container injects the window's constructor dependencies. The
            // DataContext is then set here by hand.
            var shell = Container.Resolve<MainWindow>();
            shell.DataContext = Container.Resolve<MainViewModel>();
            return shell;
        }

        protected override void RegisterTypes(IContainerRegistry registry)
        {
            // A single DataStore is created here and handed to StationServices before any view or
            // dialog is registered; how it is registered is decided there.
            StationServices.Register(registry, new DataStore());

            // Navigating a region to "HeaderView" creates this view with HeaderViewModel as its
            // DataContext.
            registry.RegisterForNavigation<HeaderView, HeaderViewModel>();
            registry.RegisterForNavigation<BreadcrumbView, BreadcrumbViewModel>();
            registry.RegisterForNavigation<ControlButtonsView, ControlButtonsViewModel>();
            registry.RegisterForNavigation<AuditoryListView, AuditoryListViewModel>();
            registry.RegisterForNavigation<StatisticPanelView, StatisticPanelViewModel>();
            // Registered without a view model type, so no view model is paired with this view
            // here.
            registry.RegisterForNavigation<TestViewInfoBlock>();

            // The wizard steps are registered in this group, each under its view's class name.
            registry.RegisterForNavigation<SelectExamView, SelectExamViewModel>();
            registry.RegisterForNavigation<CreateExamView, CreateExamViewModel>();
            registry.RegisterForNavigation<PrintDboView, PrintDboViewModel>();
            registry.RegisterForNavigation<TechRequirementsView, TechRequirementsViewModel>();
            registry.RegisterForNavigation<TestScanView, TestScanViewModel>();
            registry.RegisterForNavigation<LoadKeyAndJournalsView, LoadKeyAndJournalsViewModel>();
            registry.RegisterForNavigation<ScanView, ScanViewModel>();
            registry.RegisterForNavigation<DetailView, DetailViewModel>();
            registry.RegisterForNavigation<ExportView, ExportViewModel>();

            // Prism's dialog service requires each dialog view model to implement IDialogAware.
            // ShowDialog("AboutView", …) creates this view with AboutViewModel as its DataContext.
            registry.RegisterDialog<AboutView, AboutViewModel>();
            registry.RegisterDialog<ActivationCodeView, ActivationCodeViewModel>();
            registry.RegisterDialog<AddEditAuditoryView, AddEditAuditoryViewModel>();
            registry.RegisterDialog<CalibrationView, CalibrationViewModel>();
            registry.RegisterDialog<CertPackageView, CertPackageViewModel>();
            registry.RegisterDialog<ClosedExamAccessView, ClosedExamAccessViewModel>();
            registry.RegisterDialog<CustomDialogView, CustomDialogViewModel>();
            registry.RegisterDialog<EndExamView, EndExamViewModel>();
            registry.RegisterDialog<HelpView, HelpViewModel>();
            registry.RegisterDialog<KeyByPasswordView, KeyByPasswordViewModel>();
            registry.RegisterDialog<NotificationsView, NotificationsViewModel>();
            registry.RegisterDialog<PrintResultView, PrintResultViewModel>();
            registry.RegisterDialog<RevisionView, RevisionViewModel>();
            registry.RegisterDialog<SelectAuditoryView, SelectAuditoryViewModel>();
            registry.RegisterDialog<SelectBlankTypeView, SelectBlankTypeViewModel>();
            registry.RegisterDialog<SelectDriverView, SelectDriverViewModel>();
            registry.RegisterDialog<SelectScannerView, SelectScannerViewModel>();
            registry.RegisterDialog<SetCommentView, SetCommentViewModel>();
            registry.RegisterDialog<StationInfoView, StationInfoViewModel>();
            registry.RegisterDialog<TestScanSummaryView, TestScanSummaryViewModel>();
            registry.RegisterDialog<TokenCheckResultView, TokenCheckResultViewModel>();
        }
    }
}
