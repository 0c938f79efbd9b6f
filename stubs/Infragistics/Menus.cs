// Stand-in for the Infragistics WPF data tree, org chart and context menu, which no registry
// serves: only the members the client calls. The tree and the org chart keep their items but
// draw none (plain controls); the context menu is WPF's, set on the element it is attached to.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Infragistics.Controls.Menus
{
    public class XamDataTree : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register(
            nameof(ItemsSource), typeof(IEnumerable), typeof(XamDataTree));

        private readonly Dictionary<object, XamDataTreeNode> nodes = new Dictionary<object, XamDataTreeNode>();

        // Raised when the user activates a node in a drawn tree; this one draws none.
#pragma warning disable CS0067
        public event EventHandler<ActiveNodeChangedEventArgs> ActiveNodeChanged;
#pragma warning restore CS0067

        public IEnumerable ItemsSource
        {
            get { return (IEnumerable)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        public ObservableCollection<NodeLayout> GlobalNodeLayouts { get; } = new ObservableCollection<NodeLayout>();

        // One node per top-level item; an item keeps its node between reads.
        public IEnumerable<XamDataTreeNode> Nodes =>
            (ItemsSource ?? new object[0]).Cast<object>()
                .Select(item => nodes.TryGetValue(item, out XamDataTreeNode node) ? node : nodes[item] = new XamDataTreeNode(item))
                .ToList();
    }

    public class NodeLayout
    {
        public string Key { get; set; }
        public string TargetTypeName { get; set; }
        public string DisplayMemberPath { get; set; }
    }

    public class XamDataTreeNode
    {
        internal XamDataTreeNode(object data)
        {
            Data = data;
        }

        public object Data { get; }
        public bool IsSelected { get; set; }
    }

    public class ActiveNodeChangedEventArgs : EventArgs
    {
        public ActiveNodeChangedEventArgs(XamDataTreeNode newActiveTreeNode)
        {
            NewActiveTreeNode = newActiveTreeNode;
        }

        public XamDataTreeNode NewActiveTreeNode { get; }
    }

    public static class ContextMenuService
    {
        public static readonly DependencyProperty ManagerProperty = DependencyProperty.RegisterAttached(
            "Manager", typeof(ContextMenuManager), typeof(ContextMenuService),
            new PropertyMetadata(null, (d, e) => ((FrameworkElement)d).ContextMenu = ((ContextMenuManager)e.NewValue)?.ContextMenu));

        public static ContextMenuManager GetManager(DependencyObject d) => (ContextMenuManager)d.GetValue(ManagerProperty);
        public static void SetManager(DependencyObject d, ContextMenuManager value) => d.SetValue(ManagerProperty, value);
    }

    public class ContextMenuManager
    {
        public XamContextMenu ContextMenu { get; set; }
    }

    public class XamContextMenu : ContextMenu
    {
    }

    public class XamMenuItem : MenuItem
    {
    }
}

namespace Infragistics.Controls.Maps
{
    // Keeps the zoom level; it draws no chart, so there is nothing to scale to fit.
    public class XamOrgChart : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register(
            nameof(ItemsSource), typeof(IEnumerable), typeof(XamOrgChart));

        public IEnumerable ItemsSource
        {
            get { return (IEnumerable)GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        public ObservableCollection<OrgChartNodeLayout> GlobalNodeLayouts { get; } = new ObservableCollection<OrgChartNodeLayout>();
        public double ZoomLevel { get; set; } = 100;

        public void ScaleToFit()
        {
        }
    }

    public class OrgChartNodeLayout
    {
        public string TargetTypeName { get; set; }
        public DataTemplate ItemTemplate { get; set; }
    }
}
