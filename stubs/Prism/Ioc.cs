// Stand-in for Prism 7.2 (Prism.Core/Prism.Wpf/Prism.Unity): the container registry and provider,
// kept by a Unity container, with the view and dialog registrations that regions and dialogs resolve.
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Windows;
using CommonServiceLocator;
using Unity;

namespace Prism.Ioc
{
    public interface IContainerProvider
    {
        object Resolve(Type type);
        object Resolve(Type type, string name);
    }

    public interface IContainerRegistry
    {
        IContainerRegistry RegisterInstance(Type type, object instance);
        IContainerRegistry RegisterSingleton(Type from, Type to);
        IContainerRegistry Register(Type from, Type to);
        IContainerRegistry Register(Type from, Type to, string name);
        bool IsRegistered(Type type);
    }

    public interface IContainerExtension : IContainerProvider, IContainerRegistry
    {
    }

    public static class ContainerExtensions
    {
        public static T Resolve<T>(this IContainerProvider provider) => (T)provider.Resolve(typeof(T));

        public static T Resolve<T>(this IContainerProvider provider, string name) => (T)provider.Resolve(typeof(T), name);

        public static IContainerRegistry RegisterInstance<T>(this IContainerRegistry registry, T instance) =>
            registry.RegisterInstance(typeof(T), instance);

        public static IContainerRegistry RegisterSingleton<T>(this IContainerRegistry registry) =>
            registry.RegisterSingleton(typeof(T), typeof(T));

        public static IContainerRegistry RegisterSingleton<TFrom, TTo>(this IContainerRegistry registry) where TTo : TFrom =>
            registry.RegisterSingleton(typeof(TFrom), typeof(TTo));

        public static IContainerRegistry Register<TFrom, TTo>(this IContainerRegistry registry) where TTo : TFrom =>
            registry.Register(typeof(TFrom), typeof(TTo));

        /// <summary>Registers a view for region navigation under its type name or the given name.</summary>
        public static void RegisterForNavigation<TView>(this IContainerRegistry registry, string name = null) =>
            ViewRegistry.Register(registry, typeof(TView), null, name);

        public static void RegisterForNavigation<TView, TViewModel>(this IContainerRegistry registry, string name = null) =>
            ViewRegistry.Register(registry, typeof(TView), typeof(TViewModel), name);

        /// <summary>Registers a dialog view (whose view model is IDialogAware) under its type name or the given name.</summary>
        public static void RegisterDialog<TView>(this IContainerRegistry registry, string name = null) =>
            ViewRegistry.Register(registry, typeof(TView), null, name);

        /// <summary>
        /// Prism constrains TViewModel to IDialogAware; here any type is accepted, and a wrong one
        /// fails only when DialogService shows the dialog.
        /// </summary>
        public static void RegisterDialog<TView, TViewModel>(this IContainerRegistry registry, string name = null) =>
            ViewRegistry.Register(registry, typeof(TView), typeof(TViewModel), name);
    }

    /// <summary>Named views and the view model each one gets as its DataContext.</summary>
    internal static class ViewRegistry
    {
        private static readonly ConcurrentDictionary<Type, Type> ViewModels = new ConcurrentDictionary<Type, Type>();

        public static void Register(IContainerRegistry registry, Type view, Type viewModel, string name)
        {
            registry.Register(typeof(object), view, name ?? view.Name);
            if (viewModel != null)
                ViewModels[view] = viewModel;
        }

        public static FrameworkElement CreateView(IContainerProvider container, string name)
        {
            if (!(container.Resolve(typeof(object), name) is FrameworkElement view))
                throw new InvalidOperationException($"No view is registered as '{name}'.");
            // Only a view model registered with the view is used, and only while DataContext is
            // null; Prism's ViewModelLocator also finds one by the Views-to-ViewModels naming
            // convention when none is registered.
            if (view.DataContext == null && ViewModels.TryGetValue(view.GetType(), out var viewModel))
                view.DataContext = container.Resolve(viewModel);
            return view;
        }
    }
}

namespace Prism.Unity
{
    using Prism.Ioc;

    public class UnityContainerExtension : IContainerExtension
    {
        public UnityContainerExtension() : this(new UnityContainer())
        {
        }

        public UnityContainerExtension(IUnityContainer container)
        {
            Instance = container;
            Instance.RegisterInstance(typeof(IContainerExtension), this);
            Instance.RegisterInstance(typeof(IContainerProvider), this);
            Instance.RegisterInstance(typeof(IContainerRegistry), this);
        }

        public IUnityContainer Instance { get; }

        public object Resolve(Type type) => Instance.Resolve(type);

        public object Resolve(Type type, string name) => Instance.Resolve(type, name);

        public IContainerRegistry RegisterInstance(Type type, object instance)
        {
            Instance.RegisterInstance(type, instance);
            return this;
        }

        public IContainerRegistry RegisterSingleton(Type from, Type to)
        {
            Instance.RegisterSingleton(from, to);
            return this;
        }

        public IContainerRegistry Register(Type from, Type to)
        {
            Instance.RegisterType(from, to);
            return this;
        }

        public IContainerRegistry Register(Type from, Type to, string name)
        {
            Instance.RegisterType(from, to, name);
            return this;
        }

        public bool IsRegistered(Type type) => Instance.IsRegistered(type);
    }

    /// <summary>CommonServiceLocator's provider, answered by the Unity container.</summary>
    public class UnityServiceLocatorAdapter : ServiceLocatorImplBase
    {
        private readonly IUnityContainer _container;

        public UnityServiceLocatorAdapter(IUnityContainer container) => _container = container;

        protected override object DoGetInstance(Type serviceType, string key) => _container.Resolve(serviceType, key);

        protected override IEnumerable<object> DoGetAllInstances(Type serviceType) => _container.ResolveAll(serviceType);
    }
}
