using System.IO;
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
using Scanner.UI.Core;
using Scanner.UI.Dialogs.ViewModels;
using Scanner.UI.Wizard.ViewModels;
using Texts = Scanner.WpfUtils.Resources;

namespace Scanner.UI.Services
{
    /// <summary>
    /// The station's services on a data store: the engine, the stand-ins, the shared state, the
    /// texts and the wizard's steps.
    /// </summary>
    public static class StationServices
    {
        public static void Register(IContainerRegistry registry, DataStore store)
        {
            registry.RegisterInstance(store);
            registry.RegisterInstance<ILogger>(new FileLogger(Path.Combine(store.Folder, "Logs", "station.log")));
            registry.RegisterSingleton<IMapper, StationMapper>();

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
            registry.Register<SavePasswordService, SavePasswordService>();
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
            registry.Register<LoginViewModel, LoginViewModel>();
            registry.RegisterSingleton<IWizardStepBuilder, WizardStepBuilder>();
            registry.RegisterSingleton<Texts.HeaderView>();
            registry.RegisterSingleton<Texts.ScanView>();
            registry.RegisterSingleton<Texts.ExportView>();
            registry.RegisterSingleton<Texts.EndExamView>();
            registry.RegisterSingleton<Texts.TechRequirementsView>();
            registry.RegisterSingleton<Texts.LoadKeyAndJournalsView>();
            registry.RegisterSingleton<Texts.ClosedExamAccessView>();

            // The steps are singletons: the step builder and the step views share one view model each.
            registry.RegisterSingleton<SelectExamViewModel>();
            registry.RegisterSingleton<CreateExamViewModel>();
            registry.RegisterSingleton<PrintDboViewModel>();
            registry.RegisterSingleton<TechRequirementsViewModel>();
            registry.RegisterSingleton<TestScanViewModel>();
            registry.RegisterSingleton<LoadKeyAndJournalsViewModel>();
            registry.RegisterSingleton<ScanViewModel>();
            registry.RegisterSingleton<DetailViewModel>();
            registry.RegisterSingleton<ExportViewModel>();
        }
    }

    /// <summary>
    /// The station's maps: a scan to its thumbnail (ScanKey from Id, CurrentRotation from the
    /// image, the rest by name) and the check results; made when first asked for.
    /// </summary>
    public class StationMapper : Mapper
    {
        public StationMapper() : base(new MapperConfiguration(c =>
        {
            c.CreateMap<Scan, ImageItemViewModel>()
                .ForMember(d => d.ScanKey, o => o.MapFrom(s => s.Id))
                .ForMember(d => d.CurrentRotation, o => o.MapFrom(s => s.Image.CurrentRotation))
                .ForMember(d => d.HasComment, o => o.MapFrom(s => !string.IsNullOrEmpty(s.Comment)));
            c.CreateMap<CheckItem, CheckItem>();
        }))
        {
        }
    }
}
