// Stand-in for the Infragistics WPF dock manager, which no registry serves: only the members the
// client calls. Panes are kept in plain WPF containers (a split pane lists its panes, a tab group
// is a tab control whose tabs have close buttons) and a split pane added as floating opens in a
// window of its own; docked split panes are held but not laid out.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Xml.Linq;

namespace Infragistics.Windows.DockManager
{
    // Unknown: not in a floating window nor in the dock manager's document area.
    public enum PaneLocation { Unknown, Document, Floating }

    public enum PaneNavigationOrder { VisibleOrder }

    public enum InitialPaneLocation { DockableFloating }

    // What a pane's close button does: hide the pane (the client shows it again by making it
    // visible) or take it out of its container.
    public enum PaneCloseAction { HidePane, RemovePane }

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
        // The header goes to the tab of its tab group (TabGroupPane), not above the content.
        static ContentPane()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ContentPane), new FrameworkPropertyMetadata(typeof(ContentControl)));
        }

        public PaneCloseAction CloseAction { get; set; }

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

        // The close button: hides or removes the pane as CloseAction says; a tab group then shows
        // another visible pane.
        internal void Close()
        {
            var container = LogicalTreeHelper.GetParent(this) as ItemsControl;
            if (CloseAction == PaneCloseAction.RemovePane) container?.Items.Remove(this);
            else Visibility = Visibility.Collapsed;
            if (container is Selector tabs && (tabs.SelectedItem == null || tabs.SelectedItem == this))
                tabs.SelectedItem = tabs.Items.OfType<ContentPane>().FirstOrDefault(p => p.Visibility == Visibility.Visible);
        }
    }

    public class SplitPane : ItemsControl
    {
        public ItemCollection Panes => Items;
    }

    // Each pane's tab shows its header and a close button; the tab is hidden with its pane.
    public class TabGroupPane : TabControl
    {
        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            if (!(element is TabItem tab) || !(item is ContentPane pane)) return;
            var header = new TextBlock { VerticalAlignment = VerticalAlignment.Center };
            header.SetBinding(TextBlock.TextProperty, new Binding("Header") { Source = pane });
            var close = new Button { Content = "\u00d7", Padding = new Thickness(3, 0, 3, 0), Margin = new Thickness(4, 0, 0, 0) };
            close.Click += (s, e) => pane.Close();
            tab.Header = new StackPanel { Orientation = Orientation.Horizontal, Children = { header, close } };
            tab.SetBinding(VisibilityProperty, new Binding("Visibility") { Source = pane });
        }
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
