// Stand-in for Prism 7.2 (Prism.Wpf) regions: a ContentControl named as a region shows the registered
// views that RequestNavigate asks for, reusing a view that says it is the target, and tells
// INavigationAware views and view models when they are navigated to and from. As in Prism, a region
// whose host has not found its manager yet is looked for again when a navigation asks for it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Prism.Common;
using Prism.Ioc;

namespace Prism.Regions
{
    public class NavigationParameters : ParametersBase
    {
    }

    public class NavigationContext
    {
        public NavigationContext(Uri uri, NavigationParameters parameters)
        {
            Uri = uri;
            // Unlike Prism, whose NavigationContext also adds the Uri's query-string parameters to
            // Parameters, this stub keeps only the parameters passed in, so values written after
            // '?' in the Uri are not readable from Parameters.
            Parameters = parameters ?? new NavigationParameters();
        }

        public Uri Uri { get; }

        public NavigationParameters Parameters { get; }
    }

    public class NavigationResult
    {
        public NavigationResult(NavigationContext context, bool? result)
        {
            Context = context;
            Result = result;
        }

        public NavigationResult(NavigationContext context, Exception error) : this(context, false) => Error = error;

        public NavigationContext Context { get; }

        public bool? Result { get; }

        public Exception Error { get; }
    }

    public interface INavigationAware
    {
        void OnNavigatedTo(NavigationContext navigationContext);
        bool IsNavigationTarget(NavigationContext navigationContext);
        void OnNavigatedFrom(NavigationContext navigationContext);
    }

    public interface IRegionManager
    {
        IRegionManager CreateRegionManager();
        void RequestNavigate(string regionName, Uri source);
        void RequestNavigate(string regionName, Uri source, NavigationParameters navigationParameters);
        void RequestNavigate(string regionName, Uri source, Action<NavigationResult> navigationCallback, NavigationParameters navigationParameters);
    }

    public class RegionManager : IRegionManager
    {
        public static readonly DependencyProperty RegionNameProperty = DependencyProperty.RegisterAttached(
            "RegionName", typeof(string), typeof(RegionManager), new PropertyMetadata(null, OnRegionNameChanged));

        public static readonly DependencyProperty RegionManagerProperty = DependencyProperty.RegisterAttached(
            "RegionManager", typeof(IRegionManager), typeof(RegionManager), new PropertyMetadata(null));

        private static readonly List<WeakReference<ContentControl>> Pending = new List<WeakReference<ContentControl>>();

        private readonly IContainerProvider _container;
        private readonly Dictionary<string, Region> _regions = new Dictionary<string, Region>();

        public RegionManager(IContainerProvider container) => _container = container;

        /// <summary>The manager of regions whose element has no manager above it (the application's own).</summary>
        public static IRegionManager Default { get; set; }

        public static string GetRegionName(DependencyObject element) => (string)element.GetValue(RegionNameProperty);

        public static void SetRegionName(DependencyObject element, string value) => element.SetValue(RegionNameProperty, value);

        public static IRegionManager GetRegionManager(DependencyObject element) => (IRegionManager)element.GetValue(RegionManagerProperty);

        public static void SetRegionManager(DependencyObject element, IRegionManager value) => element.SetValue(RegionManagerProperty, value);

        public IRegionManager CreateRegionManager() => new RegionManager(_container);

        public void RequestNavigate(string regionName, Uri source) => RequestNavigate(regionName, source, null, null);

        public void RequestNavigate(string regionName, Uri source, NavigationParameters navigationParameters) =>
            RequestNavigate(regionName, source, null, navigationParameters);

        public void RequestNavigate(string regionName, Uri source, Action<NavigationResult> navigationCallback, NavigationParameters navigationParameters)
        {
            var context = new NavigationContext(source, navigationParameters);
            NavigationResult result;
            if (!_regions.ContainsKey(regionName))
                AttachPending();
            if (!_regions.TryGetValue(regionName, out var region))
                result = new NavigationResult(context, new InvalidOperationException($"No region is named '{regionName}'."));
            else
            {
                try
                {
                    region.Navigate(_container, context);
                    result = new NavigationResult(context, true);
                }
                catch (Exception e)
                {
                    result = new NavigationResult(context, e);
                }
            }
            navigationCallback?.Invoke(result);
        }

        private static void OnRegionNameChanged(DependencyObject element, DependencyPropertyChangedEventArgs e)
        {
            if (!(element is ContentControl host) || e.NewValue == null)
                return;
            if (!Attach(host))
            {
                Pending.Add(new WeakReference<ContentControl>(host));
                host.Loaded += (s, a) => Attach(host);
            }
        }

        private static void AttachPending() =>
            Pending.RemoveAll(p => !p.TryGetTarget(out var host) || Attach(host));

        // The region belongs to the nearest manager set on the element or above it, else to the default one.
        private static bool Attach(ContentControl host)
        {
            DependencyObject node = host;
            while (node != null && GetRegionManager(node) == null)
                node = (node is Visual ? VisualTreeHelper.GetParent(node) : null) ?? LogicalTreeHelper.GetParent(node);
            var manager = (node != null ? GetRegionManager(node) : Default) as RegionManager;
            if (manager == null || node == null && !host.IsLoaded)
                return false;
            var name = GetRegionName(host);
            if (!manager._regions.TryGetValue(name, out var region) || region.Host != host)
                manager._regions[name] = new Region(host);
            return true;
        }

        private class Region
        {
            private readonly List<KeyValuePair<string, FrameworkElement>> _views = new List<KeyValuePair<string, FrameworkElement>>();

            public Region(ContentControl host) => Host = host;

            public ContentControl Host { get; }

            /// <summary>
            /// Unlike Prism, no IConfirmNavigationRequest is asked before the current view is left,
            /// so navigation here cannot be vetoed, and no navigation journal is kept.
            /// </summary>
            public void Navigate(IContainerProvider container, NavigationContext context)
            {
                var name = context.Uri.OriginalString.Split('?')[0];
                if (Host.Content is FrameworkElement current)
                    Aware(current)?.OnNavigatedFrom(context);

                var view = _views.Where(v => v.Key == name).Select(v => v.Value)
                    .FirstOrDefault(v => Aware(v)?.IsNavigationTarget(context) ?? true);
                if (view == null)
                {
                    view = ViewRegistry.CreateView(container, name);
                    _views.Add(new KeyValuePair<string, FrameworkElement>(name, view));
                }
                Host.Content = view;
                Aware(view)?.OnNavigatedTo(context);
            }

            /// <summary>
            /// Prism calls OnNavigatedTo and OnNavigatedFrom on both the view and its DataContext
            /// when each implements INavigationAware, and reuses a view only if both agree in
            /// IsNavigationTarget; this stub picks just one, the view first, so a view model behind
            /// an aware view is never asked or told.
            /// </summary>
            private static INavigationAware Aware(FrameworkElement view) => view as INavigationAware ?? view.DataContext as INavigationAware;
        }
    }
}
