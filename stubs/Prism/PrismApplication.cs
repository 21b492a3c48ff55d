// Stand-in for Prism 7.2 (Prism.Unity) application: builds the container, registers the region manager,
// dialog service, event aggregator and logger, sets CommonServiceLocator's provider, lets the application
// register its types, then creates and shows the shell.
using System.Windows;
using CommonServiceLocator;
using Prism.Events;
using Prism.Ioc;
using Prism.Logging;
using Prism.Regions;
using Prism.Services.Dialogs;

namespace Prism.Unity
{
    public abstract class PrismApplication : Application
    {
        public IContainerProvider Container { get; private set; }

        protected abstract Window CreateShell();

        protected abstract void RegisterTypes(IContainerRegistry containerRegistry);

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            var container = new UnityContainerExtension();
            Container = container;
            container.RegisterSingleton<IRegionManager, RegionManager>();
            container.RegisterSingleton<IDialogService, DialogService>();
            container.RegisterSingleton<IEventAggregator, EventAggregator>();
            container.RegisterSingleton<ILoggerFacade, TextLogger>();
            ServiceLocator.SetLocatorProvider(() => new UnityServiceLocatorAdapter(container.Instance));
            RegisterTypes(container);

            RegionManager.Default = Container.Resolve<IRegionManager>();
            var shell = CreateShell();
            if (shell != null)
            {
                RegionManager.SetRegionManager(shell, RegionManager.Default);
                MainWindow = shell;
            }
            OnInitialized();
        }

        /// <summary>Shows the shell; an application that overrides it navigates its first views here.</summary>
        protected virtual void OnInitialized() => MainWindow?.Show();
    }
}
