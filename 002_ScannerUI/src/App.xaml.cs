using System.IO;
using System.Windows;
using AutoMapper;
using Data.Transfer.Enities;
using Kim.Common.Infrastructure;
using Kim.Crypto.Interfaces;
using Kim.Crypto.Rsa;
using Kim.Crypto.UI;
using Kim.Serializer.Serializer;
using Prism.Ioc;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.ExamService;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Services;
using Scanner.UI.Base;
using Scanner.UI.Controls.ViewModels;
using Scanner.UI.Controls.Views;
using Scanner.UI.Core;
using Scanner.UI.Dialogs.ViewModels;
using Scanner.UI.Navigation;
using Scanner.UI.Services;
using Scanner.UI.ViewModels;
using Scanner.UI.Views;
using Scanner.UI.Wizard.ViewModels;
using Scanner.UI.Wizard.Views;
using Texts = Scanner.WpfUtils.Resources;

namespace Scanner.UI
{
    /// <summary>
    /// The station: registers the engine, the stand-ins, the view models and every view under the
    /// name it is navigated to or shown with, then shows the main window.
    /// </summary>
    public partial class App
    {
        protected override Window CreateShell()
        {
            var shell = Container.Resolve<MainWindow>();
            shell.DataContext = Container.Resolve<MainViewModel>();
            return shell;
        }

        protected override void RegisterTypes(IContainerRegistry registry)
        {
            var store = new DataStore();
            registry.RegisterInstance(store);
            registry.RegisterInstance<ILogger>(new FileLogger(Path.Combine(store.Folder, "Logs", "station.log")));
            registry.RegisterInstance(new MapperConfiguration(c =>
            {
                c.CreateMap<Scan, ImageItemViewModel>()
                    .ForMember(d => d.ScanKey, o => o.MapFrom(s => s.Id))
                    .ForMember(d => d.CurrentRotation, o => o.MapFrom(s => s.Image.CurrentRotation))
                    .ForMember(d => d.HasComment, o => o.MapFrom(s => !string.IsNullOrEmpty(s.Comment)));
                c.CreateMap<CheckItem, CheckItem>();
            }).CreateMapper());

            registry.RegisterSingleton<IExamService, ExamService>();
            registry.RegisterSingleton<IConfigurationService, ConfigurationService>();
            registry.RegisterSingleton<ICheckRequirementsService, CheckRequirementsService>();
            registry.RegisterSingleton<IScanManager, ScanManager>();
            registry.RegisterSingleton<IScanService, ScanService>();
            registry.RegisterSingleton<IStatisticService, StatisticService>();
            registry.RegisterSingleton<INotificationService, NotificationService>();
            registry.RegisterSingleton<IHelpService, HelpService>();
            registry.RegisterSingleton<ITestScanService, TestScanService>();
            registry.RegisterSingleton<IExportService, ExportService>();
            registry.RegisterSingleton<IReportService, ReportService>();
            registry.RegisterSingleton<ICreateDboService, CreateDboService>();
            registry.RegisterSingleton<IPrintService, PrintService>();
            registry.RegisterSingleton<ICertificateService, CertificateService>();
            registry.RegisterSingleton<ISymmetricKeyService, SymmetricKeyService>();
            registry.RegisterSingleton<IJournalService, JournalService>();
            registry.RegisterSingleton<LogService>();
            registry.RegisterSingleton<Dbo2KeyService>();
            registry.RegisterSingleton<Dbo2SelectedPrinterService>();
            registry.RegisterSingleton<KeyPasswordService>();
            registry.RegisterSingleton<SavePasswordService>();
            registry.RegisterSingleton<PasswordsKeyService>();

            registry.RegisterSingleton<ITokenReader, TokenReader>();
            registry.RegisterSingleton<ICryptoService, CryptoService>();
            registry.RegisterSingleton<LogInFormService>();
            registry.RegisterSingleton<IBSerializer, BSerializer>();
            registry.RegisterSingleton<IDataPackageSerialiser, DataPackageSerialiser>();

            registry.RegisterSingleton<ExamInfo>();
            registry.RegisterSingleton<ImageCache>();
            registry.Register<ImageListViewModel, ImageListViewModel>();
            registry.Register<PreviewButtonsViewModel, PreviewButtonsViewModel>();
            registry.RegisterSingleton<IWizardStepBuilder, WizardStepBuilder>();
            registry.RegisterSingleton<Texts.HeaderView>();
            registry.RegisterSingleton<Texts.ScanView>();
            registry.RegisterSingleton<Texts.ExportView>();
            registry.RegisterSingleton<Texts.EndExamView>();
            registry.RegisterSingleton<Texts.TechRequirementsView>();
            registry.RegisterSingleton<Texts.LoadKeyAndJournalsView>();
            registry.RegisterSingleton<Texts.ClosedExamAccessView>();

            registry.RegisterForNavigation<HeaderView, HeaderViewModel>();
            registry.RegisterForNavigation<BreadcrumbView, BreadcrumbViewModel>();
            registry.RegisterForNavigation<ControlButtonsView, ControlButtonsViewModel>();
            registry.RegisterForNavigation<AuditoryListView, AuditoryListViewModel>();
            registry.RegisterForNavigation<StatisticPanelView, StatisticPanelViewModel>();
            registry.RegisterForNavigation<TestViewInfoBlock>();

            // The steps are singletons: the step builder and the step views share one view model each.
            registry.RegisterSingleton<SelectExamViewModel>();
            registry.RegisterForNavigation<SelectExamView, SelectExamViewModel>();
            registry.RegisterSingleton<CreateExamViewModel>();
            registry.RegisterForNavigation<CreateExamView, CreateExamViewModel>();
            registry.RegisterSingleton<PrintDboViewModel>();
            registry.RegisterForNavigation<PrintDboView, PrintDboViewModel>();
            registry.RegisterSingleton<TechRequirementsViewModel>();
            registry.RegisterForNavigation<TechRequirementsView, TechRequirementsViewModel>();
            registry.RegisterSingleton<TestScanViewModel>();
            registry.RegisterForNavigation<TestScanView, TestScanViewModel>();
            registry.RegisterSingleton<LoadKeyAndJournalsViewModel>();
            registry.RegisterForNavigation<LoadKeyAndJournalsView, LoadKeyAndJournalsViewModel>();
            registry.RegisterSingleton<ScanViewModel>();
            registry.RegisterForNavigation<ScanView, ScanViewModel>();
            registry.RegisterSingleton<DetailViewModel>();
            registry.RegisterForNavigation<DetailView, DetailViewModel>();
            registry.RegisterSingleton<ExportViewModel>();
            registry.RegisterForNavigation<ExportView, ExportViewModel>();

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
