// Stand-in for the Infragistics WPF general controls, which no registry serves: only the members
// the client calls, on the nearest WPF controls (tab control, list box, items control). The
// carousel lays its items out as a plain list; the tile manager as a plain items control.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace Infragistics.Windows
{
    public static class Utilities
    {
        // The nearest ancestor of the given type, walking visual parents (when walkVisualTree is
        // set and there is one) or else logical parents; Nothing when none is of that type.
        public static DependencyObject GetAncestorFromType(DependencyObject descendant, Type type, bool walkVisualTree)
        {
            for (DependencyObject d = Parent(descendant, walkVisualTree); d != null; d = Parent(d, walkVisualTree))
                if (type.IsInstanceOfType(d)) return d;
            return null;
        }

        private static DependencyObject Parent(DependencyObject d, bool walkVisualTree) =>
            (walkVisualTree && d is Visual ? VisualTreeHelper.GetParent(d) : null) ?? LogicalTreeHelper.GetParent(d);
    }
}

namespace Infragistics.Windows.Controls
{
    public class XamTabControl : TabControl
    {
    }

    public class TabItemEx : TabItem
    {
    }

    public class XamCarouselListBox : ListBox
    {
        public CarouselViewSettings ViewSettings { get; set; }

        // The scrolling of the panel that holds the items; Nothing until the list is shown.
        public IScrollInfo ScrollInfo => FindItemsHost(this) as IScrollInfo;

        private static Panel FindItemsHost(DependencyObject parent)
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                Panel found = child is Panel panel && panel.IsItemsHost ? panel : FindItemsHost(child);
                if (found != null) return found;
            }
            return null;
        }
    }

    public class CarouselViewSettings : DependencyObject
    {
        public static readonly DependencyProperty ItemPathProperty = DependencyProperty.Register(
            nameof(ItemPath), typeof(object), typeof(CarouselViewSettings));

        public object ItemPath
        {
            get { return GetValue(ItemPathProperty); }
            set { SetValue(ItemPathProperty, value); }
        }

        public int ItemsPerPage { get; set; }
    }

    public class XamTileManager : ItemsControl
    {
    }

    public class XamTile : Infragistics.Controls.Layouts.XamTile
    {
    }

    // The window a grid's field chooser opens in.
    public class ToolWindow : ContentControl
    {
        public double Left { get; set; }
        public double Top { get; set; }
    }
}

namespace Infragistics.Controls.Layouts
{
    public class XamTile : ContentControl
    {
    }
}
