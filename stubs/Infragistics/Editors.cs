// Stand-in for the Infragistics WPF editors, which no registry serves: only the members the client
// calls, on the nearest WPF controls (the combo editor is a ComboBox, the numeric input a TextBox,
// the date input a DatePicker). The colour picker and busy indicator are plain controls.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Infragistics.Windows.Editors
{
    public class XamComboEditor : ComboBox
    {
        private ComboBoxItemsProvider itemsProvider;

        public event RoutedPropertyChangedEventHandler<object> SelectedItemChanged;
        public event RoutedPropertyChangedEventHandler<object> ValueChanged;

        public string ValueMember { get; set; }
        public bool AllowTab { get; set; }
        public CharacterCasing CharacterCasing { get; set; }

        // The items come from the provider; a combo given only ItemsSource gets a provider over
        // its own items.
        public ComboBoxItemsProvider ItemsProvider
        {
            get { return itemsProvider ?? (itemsProvider = new ComboBoxItemsProvider { ItemsSource = Items }); }
            set
            {
                itemsProvider = value;
                AddLogicalChild(value);
                if (!string.IsNullOrEmpty(value.DisplayMemberPath)) DisplayMemberPath = value.DisplayMemberPath;
                ItemsSource = value.Items;
            }
        }

        // A ComboBoxDataItem's Value, else the ValueMember property of the item, else the item.
        public object Value => ValueOf(SelectedItem);

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            object old = e.RemovedItems.Count > 0 ? e.RemovedItems[0] : null;
            SelectedItemChanged?.Invoke(this, new RoutedPropertyChangedEventArgs<object>(old, SelectedItem));
            ValueChanged?.Invoke(this, new RoutedPropertyChangedEventArgs<object>(ValueOf(old), Value));
        }

        private object ValueOf(object item)
        {
            if (item is ComboBoxDataItem dataItem) return dataItem.Value;
            if (item == null || string.IsNullOrEmpty(ValueMember)) return item;
            return item.GetType().GetProperty(ValueMember)?.GetValue(item);
        }
    }

    // Holds a combo's items, given in XAML (Items) or bound (ItemsSource).
    public class ComboBoxItemsProvider : ItemsControl
    {
    }

    public class ComboBoxDataItem
    {
        public object Value { get; set; }
        public string DisplayText { get; set; }

        public override string ToString() => DisplayText;
    }

    public class XamBusyIndicator : ContentControl
    {
        public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register(
            nameof(IsBusy), typeof(bool), typeof(XamBusyIndicator));

        public bool IsBusy
        {
            get { return (bool)GetValue(IsBusyProperty); }
            set { SetValue(IsBusyProperty, value); }
        }

        public string ViewStyle { get; set; }
    }
}

namespace Infragistics.Controls.Editors
{
    // A text box whose Value is the number typed (Nothing when the text is no number). Mask and
    // SpinIncrement are kept, not enforced.
    public class XamNumericInput : TextBox
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
            nameof(Value), typeof(object), typeof(XamNumericInput),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                (d, e) => ((XamNumericInput)d).OnValueChanged(e)));

        private bool syncing;

        public event RoutedPropertyChangedEventHandler<object> ValueChanged;

        public object Value
        {
            get { return GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        public string Mask { get; set; }
        public double SpinIncrement { get; set; } = 1;

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            if (syncing) return;
            syncing = true;
            Value = double.TryParse(Text, NumberStyles.Number, CultureInfo.CurrentCulture, out double number) ? number : (object)null;
            syncing = false;
        }

        private void OnValueChanged(DependencyPropertyChangedEventArgs e)
        {
            if (!syncing)
            {
                syncing = true;
                Text = Convert.ToString(e.NewValue, CultureInfo.CurrentCulture);
                syncing = false;
            }
            ValueChanged?.Invoke(this, new RoutedPropertyChangedEventArgs<object>(e.OldValue, e.NewValue));
        }
    }

    public class XamDateTimeInput : DatePicker
    {
        public object Value
        {
            get { return SelectedDate; }
            set { SelectedDate = value as DateTime?; }
        }
    }

    public class XamColorPicker : Control
    {
        public static readonly DependencyProperty SelectedColorProperty = DependencyProperty.Register(
            nameof(SelectedColor), typeof(Color), typeof(XamColorPicker));

        public Color SelectedColor
        {
            get { return (Color)GetValue(SelectedColorProperty); }
            set { SetValue(SelectedColorProperty, value); }
        }
    }
}
