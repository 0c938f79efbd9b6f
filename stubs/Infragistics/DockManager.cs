// Stand-in for the Infragistics WPF dock manager, which no registry serves: only the members the
// client calls. Panes are kept in plain WPF containers (a split pane lists its panes, a tab group
// is a tab control) and a split pane added as floating opens in a window of its own; docked split
// panes are held but not laid out.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Xml.Linq;

namespace Infragistics.Windows.DockManager
{
    // Unknown: not in a floating window nor in the dock manager's document area.
    public enum PaneLocation { Unknown, Document, Floating }

    public enum PaneNavigationOrder { VisibleOrder }

    public enum InitialPaneLocation { DockableFloating }

    public class XamDockManager : ContentControl
    {
        public static readonly DependencyProperty FloatingSizeProperty = DependencyProperty.RegisterAttached(
            "FloatingSize", typeof(Size), typeof(XamDockManager), new PropertyMetadata(Size.Empty));

        public static readonly DependencyProperty InitialLocationProperty = DependencyProperty.RegisterAttached(
            "InitialLocation", typeof(InitialPaneLocation?), typeof(XamDockManager));

        public XamDockManager()
        {
            Panes.CollectionChanged += OnPanesChanged;
        }

        public ObservableCollection<SplitPane> Panes { get; } = new ObservableCollection<SplitPane>();

        public static Size GetFloatingSize(DependencyObject d) => (Size)d.GetValue(FloatingSizeProperty);
        public static void SetFloatingSize(DependencyObject d, Size value) => d.SetValue(FloatingSizeProperty, value);
        public static InitialPaneLocation? GetInitialLocation(DependencyObject d) => (InitialPaneLocation?)d.GetValue(InitialLocationProperty);
        public static void SetInitialLocation(DependencyObject d, InitialPaneLocation? value) => d.SetValue(InitialLocationProperty, value);

        // The content panes by name and location, as XML text.
        public string SaveLayout() =>
            new XElement("xamDockManager", GetPanes(PaneNavigationOrder.VisibleOrder).Select(pane => new XElement("contentPane",
                new XAttribute("name", pane.Name), new XAttribute("location", pane.PaneLocation)))).ToString();

        // Raised by LoadLayout for a pane of the layout that the dock manager doesn't hold: the
        // handler gives the new pane its content (and may place it); a pane left empty is dropped.
        public event EventHandler<InitializePaneContentEventArgs> InitializePaneContent;

        // Puts the content panes where a SaveLayout text has them: floating, or back in the tab group
        // a LoadLayout floated them from.
        public void LoadLayout(string layout)
        {
            var panes = GetPanes(PaneNavigationOrder.VisibleOrder).ToList();
            foreach (XElement element in XElement.Parse(layout).Elements("contentPane"))
            {
                string name = (string)element.Attribute("name");
                Enum.TryParse((string)element.Attribute("location"), out PaneLocation location);
                ContentPane pane = panes.FirstOrDefault(p => p.Name == name);
                if (pane == null)
                {
                    pane = new ContentPane { Name = name };
                    InitializePaneContent?.Invoke(this, new InitializePaneContentEventArgs(pane));
                    if (pane.Content == null) continue;
                }
                if (location == PaneLocation.Floating && pane.PaneLocation != PaneLocation.Floating)
                {
                    var home = LogicalTreeHelper.GetParent(pane) as ItemsControl;
                    if (home != null)
                    {
                        home.Items.Remove(pane);
                        homes[pane] = home;
                    }
                    var split = new SplitPane();
                    SetInitialLocation(split, InitialPaneLocation.DockableFloating);
                    Panes.Add(split);
                    split.Panes.Add(pane);
                }
                else if (location == PaneLocation.Document && pane.PaneLocation == PaneLocation.Floating && homes.TryGetValue(pane, out ItemsControl home))
                {
                    var split = (ItemsControl)LogicalTreeHelper.GetParent(pane);
                    split.Items.Remove(pane);
                    if (split.Items.Count == 0) (LogicalTreeHelper.GetParent(split) as PaneToolWindow)?.Close();
                    home.Items.Add(pane);
                    homes.Remove(pane);
                }
            }
        }

        private readonly Dictionary<ContentPane, ItemsControl> homes = new Dictionary<ContentPane, ItemsControl>();

        // Every content pane in the document area and in the split panes, in tree order.
        public IEnumerable<ContentPane> GetPanes(PaneNavigationOrder order) =>
            new object[] { Content }.Concat(Panes).OfType<DependencyObject>().SelectMany(Descendants).OfType<ContentPane>();

        private static IEnumerable<DependencyObject> Descendants(DependencyObject d) =>
            new[] { d }.Concat(LogicalTreeHelper.GetChildren(d).OfType<DependencyObject>().SelectMany(Descendants));

        private void OnPanesChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            foreach (SplitPane pane in (IEnumerable)e.NewItems ?? new SplitPane[0])
            {
                if (GetInitialLocation(pane) != InitialPaneLocation.DockableFloating)
                {
                    AddLogicalChild(pane);
                    continue;
                }
                Size size = GetFloatingSize(pane);
                var window = new Window { Content = new PaneToolWindow { Content = pane }, Owner = Window.GetWindow(this) };
                if (!size.IsEmpty)
                {
                    window.Width = size.Width;
                    window.Height = size.Height;
                }
                window.Show();
            }
        }
    }

    public class InitializePaneContentEventArgs : EventArgs
    {
        public InitializePaneContentEventArgs(ContentPane newPane) { NewPane = newPane; }
        public ContentPane NewPane { get; }
    }

    public class ContentPane : HeaderedContentControl
    {
        public PaneLocation PaneLocation
        {
            get
            {
                DependencyObject child = this;
                for (DependencyObject d = LogicalTreeHelper.GetParent(this); d != null; child = d, d = LogicalTreeHelper.GetParent(d))
                {
                    if (d is PaneToolWindow) return PaneLocation.Floating;
                    if (d is XamDockManager manager) return manager.Content == child ? PaneLocation.Document : PaneLocation.Unknown;
                }
                return PaneLocation.Unknown;
            }
        }

        // Brings the pane forward: selects its tab, activates its window and focuses it.
        public void Activate()
        {
            if (Parent is Selector tabs) tabs.SelectedItem = this;
            Window.GetWindow(this)?.Activate();
            Focus();
        }
    }

    public class SplitPane : ItemsControl
    {
        public ItemCollection Panes => Items;
    }

    public class TabGroupPane : TabControl
    {
    }

    public class UnpinnedTabArea : ItemsControl
    {
    }

    // The content of a floating pane's window.
    public class PaneToolWindow : ContentControl
    {
        public WindowState WindowState
        {
            get { return Window.GetWindow(this)?.WindowState ?? WindowState.Normal; }
            set { Window window = Window.GetWindow(this); if (window != null) window.WindowState = value; }
        }

        public void Close() => Window.GetWindow(this)?.Close();
    }
}
