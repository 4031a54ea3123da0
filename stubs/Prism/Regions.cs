// Stand-in for Prism 4's regions and navigation (Microsoft.Practices.Prism.Regions), which NuGet does
// not serve here: only the members that 002 calls. Elements name their regions with the attached
// RegionName; UpdateRegions adds each named element's region to the region manager the element
// inherits (SetRegionManager) and takes it out again once that manager is gone. A ContentControl
// shows its region's active view, an ItemsControl all the region's views. Navigation asks the active
// views (and their DataContext) to confirm, finds or creates the target view (by its name in the
// region, its type name, or through the service locator under that contract name), activates it and
// calls the navigation hooks.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Practices.ServiceLocation;

namespace Microsoft.Practices.Prism.Regions
{
    public class NavigationContext
    {
        public NavigationContext(IRegion region, Uri uri)
        {
            Region = region;
            Uri = uri;
            var text = uri?.OriginalString ?? "";
            Parameters = new UriQuery(text.Contains("?") ? text.Substring(text.IndexOf('?')) : "");
        }
        public IRegion Region { get; }
        public Uri Uri { get; }
        public UriQuery Parameters { get; }
    }

    public class NavigationResult
    {
        public NavigationResult(NavigationContext context, bool? result) { Context = context; Result = result; }
        public NavigationResult(NavigationContext context, Exception error) { Context = context; Error = error; Result = false; }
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

    public interface IConfirmNavigationRequest : INavigationAware
    {
        void ConfirmNavigationRequest(NavigationContext navigationContext, Action<bool> continuationCallback);
    }

    public interface IViewsCollection : IEnumerable<object>, INotifyCollectionChanged
    {
        bool Contains(object value);
    }

    public interface IRegion
    {
        string Name { get; }
        IViewsCollection Views { get; }
        IViewsCollection ActiveViews { get; }
        IRegionManager RegionManager { get; set; }
        IRegionManager Add(object view);
        IRegionManager Add(object view, string viewName);
        void Remove(object view);
        void Activate(object view);
        void Deactivate(object view);
        object GetView(string viewName);
        void RequestNavigate(Uri target, Action<NavigationResult> navigationCallback);
    }

    public interface IRegionCollection : IEnumerable<IRegion>, INotifyCollectionChanged
    {
        IRegion this[string regionName] { get; }
        void Add(IRegion region);
        bool Remove(string regionName);
        bool ContainsRegionWithName(string regionName);
    }

    public interface IRegionManager
    {
        IRegionCollection Regions { get; }
        void RequestNavigate(string regionName, Uri source, Action<NavigationResult> navigationCallback);
    }

    internal class ViewsCollection : IViewsCollection
    {
        private readonly Func<IEnumerable<object>> mobjSource;
        public ViewsCollection(Func<IEnumerable<object>> source) { mobjSource = source; }
        public event NotifyCollectionChangedEventHandler CollectionChanged;
        public bool Contains(object value) => mobjSource().Contains(value);
        public IEnumerator<object> GetEnumerator() => mobjSource().ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        /// <summary>
        /// Every change is reported as a Reset with no items, whereas Prism's views collection
        /// raises Add and Remove events that name the views.
        /// </summary>
        internal void Changed() => CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
    }

    public class Region : IRegion
    {
        private sealed class Item { public object View; public string Name; public bool Active; }
        private readonly List<Item> mobjItems = new List<Item>();
        private readonly ViewsCollection mobjViews, mobjActiveViews;

        /// <param name="singleActive">Activating a view deactivates the others (a ContentControl's region).</param>
        public Region(string name, bool singleActive = false)
        {
            Name = name;
            SingleActive = singleActive;
            mobjViews = new ViewsCollection(() => mobjItems.Select(i => i.View));
            mobjActiveViews = new ViewsCollection(() => mobjItems.Where(i => i.Active).Select(i => i.View));
        }

        public string Name { get; }
        public bool SingleActive { get; }
        public IRegionManager RegionManager { get; set; }
        public IViewsCollection Views => mobjViews;
        public IViewsCollection ActiveViews => mobjActiveViews;

        public IRegionManager Add(object view) => Add(view, null);

        public IRegionManager Add(object view, string viewName)
        {
            if (view == null) throw new ArgumentNullException(nameof(view));
            if (!string.IsNullOrEmpty(viewName) && GetView(viewName) != null)
                throw new InvalidOperationException($"Region '{Name}' already holds a view named '{viewName}'.");
            mobjItems.Add(new Item { View = view, Name = viewName });
            mobjViews.Changed();
            return RegionManager;
        }

        public void Remove(object view)
        {
            var item = Find(view) ?? throw new ArgumentException("The view is not in the region.", nameof(view));
            mobjItems.Remove(item);
            mobjViews.Changed();
            if (item.Active) mobjActiveViews.Changed();
        }

        public void Activate(object view)
        {
            var item = Find(view) ?? throw new ArgumentException("The view is not in the region.", nameof(view));
            if (SingleActive) mobjItems.ForEach(i => i.Active = false);
            item.Active = true;
            mobjActiveViews.Changed();
        }

        public void Deactivate(object view)
        {
            var item = Find(view) ?? throw new ArgumentException("The view is not in the region.", nameof(view));
            item.Active = false;
            mobjActiveViews.Changed();
        }

        public object GetView(string viewName) => mobjItems.FirstOrDefault(i => i.Name == viewName)?.View;

        private Item Find(object view) => mobjItems.FirstOrDefault(i => ReferenceEquals(i.View, view));

        private static IEnumerable<T> Parts<T>(object view) where T : class =>
            new[] { view as T, (view as FrameworkElement)?.DataContext as T }.Where(p => p != null).Distinct();

        /// <summary>
        /// No navigation history is kept here, whereas Prism 4's region navigation service records
        /// each navigation in a journal for going back and forward.
        /// </summary>
        public void RequestNavigate(Uri target, Action<NavigationResult> navigationCallback)
        {
            var context = new NavigationContext(this, target);
            var callback = navigationCallback ?? (_ => { });
            try
            {
                var confirmers = ActiveViews.SelectMany(Parts<IConfirmNavigationRequest>).ToList();
                Confirm(confirmers, 0, context, ok =>
                {
                    try
                    {
                        if (!ok) { callback(new NavigationResult(context, false)); return; }
                        Navigate(context);
                        callback(new NavigationResult(context, true));
                    }
                    catch (Exception ex) { callback(new NavigationResult(context, ex)); }
                });
            }
            catch (Exception ex) { callback(new NavigationResult(context, ex)); }
        }

        private static void Confirm(IList<IConfirmNavigationRequest> confirmers, int index, NavigationContext context, Action<bool> done)
        {
            if (index == confirmers.Count) { done(true); return; }
            confirmers[index].ConfirmNavigationRequest(context, ok => { if (ok) Confirm(confirmers, index + 1, context, done); else done(false); });
        }

        private void Navigate(NavigationContext context)
        {
            var text = context.Uri.OriginalString;
            var name = text.Contains("?") ? text.Substring(0, text.IndexOf('?')) : text;
            var view = mobjItems.Where(i => i.Name == name || i.View.GetType().FullName == name || i.View.GetType().Name == name)
                                .Select(i => i.View)
                                .FirstOrDefault(v => Parts<INavigationAware>(v).All(n => n.IsNavigationTarget(context)));
            if (view == null)
            {
                view = ServiceLocator.Current.GetInstance(typeof(object), name)
                       ?? throw new InvalidOperationException($"No view '{name}' can be found for region '{Name}'.");
                Add(view, name);
            }
            foreach (var active in ActiveViews.Where(v => !ReferenceEquals(v, view)).ToList())
                foreach (var aware in Parts<INavigationAware>(active)) aware.OnNavigatedFrom(context);
            Activate(view);
            foreach (var aware in Parts<INavigationAware>(view)) aware.OnNavigatedTo(context);
        }
    }

    public class RegionCollection : IRegionCollection
    {
        private readonly List<IRegion> mobjRegions = new List<IRegion>();
        private readonly IRegionManager mobjOwner;

        public RegionCollection(IRegionManager owner) { mobjOwner = owner; }

        public event NotifyCollectionChangedEventHandler CollectionChanged;

        public IRegion this[string regionName] =>
            mobjRegions.FirstOrDefault(r => r.Name == regionName) ?? throw new KeyNotFoundException($"The region manager does not contain the region '{regionName}'.");

        public bool ContainsRegionWithName(string regionName) => mobjRegions.Any(r => r.Name == regionName);

        public void Add(IRegion region)
        {
            if (region?.Name == null) throw new InvalidOperationException("A region needs a name.");
            if (ContainsRegionWithName(region.Name)) throw new ArgumentException($"The region '{region.Name}' is already registered.");
            mobjRegions.Add(region);
            region.RegionManager = mobjOwner;
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, region, mobjRegions.Count - 1));
        }

        public bool Remove(string regionName)
        {
            var index = mobjRegions.FindIndex(r => r.Name == regionName);
            if (index < 0) return false;
            var region = mobjRegions[index];
            mobjRegions.RemoveAt(index);
            region.RegionManager = null;
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, region, index));
            return true;
        }

        public IEnumerator<IRegion> GetEnumerator() => mobjRegions.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RegionManager : IRegionManager
    {
        public RegionManager() { Regions = new RegionCollection(this); }

        public IRegionCollection Regions { get; }

        public void RequestNavigate(string regionName, Uri source, Action<NavigationResult> navigationCallback)
        {
            IRegion region;
            try { region = Regions[regionName]; }
            catch (Exception ex) { navigationCallback?.Invoke(new NavigationResult(new NavigationContext(null, source), ex)); return; }
            region.RequestNavigate(source, navigationCallback);
        }

        // ---- attached properties: the region an element hosts and the manager it belongs to ----

        public static readonly DependencyProperty RegionNameProperty =
            DependencyProperty.RegisterAttached("RegionName", typeof(string), typeof(RegionManager), new PropertyMetadata(null, OnRegionNameChanged));

        public static readonly DependencyProperty RegionManagerProperty =
            DependencyProperty.RegisterAttached("RegionManager", typeof(IRegionManager), typeof(RegionManager),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.Inherits));

        private static readonly DependencyProperty HostedRegionProperty =
            DependencyProperty.RegisterAttached("HostedRegion", typeof(IRegion), typeof(RegionManager), new PropertyMetadata(null));

        private static readonly List<WeakReference> mobjHosts = new List<WeakReference>();

        public static string GetRegionName(DependencyObject element) => (string)element.GetValue(RegionNameProperty);
        public static void SetRegionName(DependencyObject element, string value) => element.SetValue(RegionNameProperty, value);
        public static IRegionManager GetRegionManager(DependencyObject element) => (IRegionManager)element.GetValue(RegionManagerProperty);
        public static void SetRegionManager(DependencyObject element, IRegionManager value) => element.SetValue(RegionManagerProperty, value);

        /// <summary>
        /// Setting a name only records the element, and no region exists until UpdateRegions is
        /// called; Prism creates the region by itself once the element is loaded and can find its
        /// region manager.
        /// </summary>
        private static void OnRegionNameChanged(DependencyObject element, DependencyPropertyChangedEventArgs e)
        {
            lock (mobjHosts) mobjHosts.Add(new WeakReference(element));
        }

        /// <summary>Registers each named region with the manager its element now inherits, and
        /// unregisters the regions whose element no longer belongs to that manager.</summary>
        public static void UpdateRegions()
        {
            List<DependencyObject> hosts;
            lock (mobjHosts)
            {
                mobjHosts.RemoveAll(w => !w.IsAlive);
                hosts = mobjHosts.Select(w => w.Target as DependencyObject).Where(h => h != null).Distinct().ToList();
            }
            foreach (var host in hosts)
            {
                var manager = GetRegionManager(host);
                var region = (IRegion)host.GetValue(HostedRegionProperty);
                if (region != null && region.RegionManager != manager)
                {
                    region.RegionManager?.Regions.Remove(region.Name);
                    host.ClearValue(HostedRegionProperty);
                    region = null;
                }
                var name = GetRegionName(host);
                if (region != null || manager == null || string.IsNullOrEmpty(name) || manager.Regions.ContainsRegionWithName(name)) continue;
                region = Adapt(host, name);
                manager.Regions.Add(region);
                host.SetValue(HostedRegionProperty, region);
            }
        }

        private static IRegion Adapt(DependencyObject host, string name)
        {
            // Only a ContentControl's region is single-active; an ItemsControl's region here
            // leaves added views inactive until Activate is called and allows Deactivate, whereas
            // Prism's region for an ItemsControl makes each view active as soon as it is added and
            // refuses deactivation.
            var region = new Region(name, host is ContentControl);
            // A host that is neither a ContentControl nor an ItemsControl still gets a region, but
            // its views are shown nowhere; Prism throws for such a host because no region adapter
            // is mapped to its type.
            switch (host)
            {
                case ContentControl content:
                    region.Views.CollectionChanged += (s, e) => { if (!region.ActiveViews.Any() && region.Views.Any()) region.Activate(region.Views.First()); };
                    region.ActiveViews.CollectionChanged += (s, e) => content.Content = region.ActiveViews.FirstOrDefault();
                    break;
                case ItemsControl items:
                    items.ItemsSource = region.Views;
                    break;
            }
            return region;
        }
    }
}
