// Stand-in for the Infragistics WPF data grid (XamDataGrid), which no registry serves: only the
// members the client calls. The grid keeps its data as records (one per DataSource item, sorted
// by the field layout's SortedFields) and saves/loads its field layout as XML text, but it draws
// no rows: it is a plain Control.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Xml.Linq;
using Infragistics.Windows.DataPresenter.Events;

namespace Infragistics.Windows.DataPresenter
{
    public class DataPresenterBase : Control
    {
        public static readonly DependencyProperty DataSourceProperty = DependencyProperty.Register(
            nameof(DataSource), typeof(IEnumerable), typeof(DataPresenterBase),
            new PropertyMetadata(null, (d, e) => ((DataPresenterBase)d).OnDataSourceChanged((IEnumerable)e.OldValue, (IEnumerable)e.NewValue)));

        public static readonly DependencyProperty SelectedItemProperty = DependencyProperty.Register(
            nameof(SelectedItem), typeof(object), typeof(DataPresenterBase),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        private Record activeRecord;

        public DataPresenterBase()
        {
            FieldLayouts = new FieldLayoutCollection(this);
            Records = new RecordCollection(this);
            RecordManager = new RecordManager(this);
            SelectedItems = new SelectedItemHolder(this);
        }

        // Sorting, FieldChooserOpening, FieldPositionChanged and Grouped follow a user's clicks on
        // a drawn grid; this one draws none, so they are declared for the client's handlers only.
#pragma warning disable CS0067
        public event EventHandler<SortingEventArgs> Sorting;
        public event EventHandler<FieldChooserOpeningEventArgs> FieldChooserOpening;
        public event EventHandler<InitializeRecordEventArgs> InitializeRecord;
        public event EventHandler<RecordActivatedEventArgs> RecordActivatedDirect;
        public event EventHandler<FieldPositionChangedEventArgs> FieldPositionChanged;
        public event EventHandler<GroupedEventArgs> Grouped;
        public event EventHandler<RecordExpandedEventArgs> RecordExpanded;
        public event EventHandler<RecordCollapsedEventArgs> RecordCollapsed;
#pragma warning restore CS0067

        public IEnumerable DataSource
        {
            get { return (IEnumerable)GetValue(DataSourceProperty); }
            set { SetValue(DataSourceProperty, value); }
        }

        public object SelectedItem
        {
            get { return GetValue(SelectedItemProperty); }
            set { SetValue(SelectedItemProperty, value); }
        }

        public FieldLayoutCollection FieldLayouts { get; }
        public FieldLayoutSettings FieldLayoutSettings { get; set; }
        /// <summary>
        /// These are only stored in this stub, which applies no style, selection mode or theme. The
        /// Infragistics grid uses them when it draws cells and records.
        /// </summary>
        public StyleSelector CellValuePresenterStyleSelector { get; set; }
        public string SelectionTypeRecord { get; set; }
        public bool UseOptimisticLoading { get; set; }
        public string Theme { get; set; }

        public RecordCollection Records { get; }
        public RecordManager RecordManager { get; }
        public SelectedItemHolder SelectedItems { get; }
        public Cell ActiveCell { get; set; }

        public Record ActiveRecord
        {
            get { return activeRecord; }
            set
            {
                if (activeRecord == value) return;
                activeRecord = value;
                if (value != null) RecordActivatedDirect?.Invoke(this, new RecordActivatedEventArgs(value));
            }
        }

        // Layout text: the root element is "xamDataPresenter" with a "formatVersion" attribute, as
        // the client's clsLayoutsHolder expects; below it each field layout's fields (visibility,
        // position) and sorted fields.
        public string SaveCustomizations()
        {
            return new XElement("xamDataPresenter", new XAttribute("formatVersion", "1"),
                FieldLayouts.Select(layout => new XElement("fieldLayout",
                    layout.Fields.Select(f => new XElement("field",
                        new XAttribute("name", f.Name ?? ""),
                        new XAttribute("visibility", f.Visibility),
                        new XAttribute("column", f.ActualPosition.Column),
                        new XAttribute("row", f.ActualPosition.Row),
                        new XAttribute("columnSpan", f.ActualPosition.ColumnSpan),
                        new XAttribute("rowSpan", f.ActualPosition.RowSpan))),
                    layout.SortedFields.Select(s => new XElement("sortedField",
                        new XAttribute("name", s.FieldName ?? ""),
                        new XAttribute("direction", s.Direction),
                        new XAttribute("isGroupBy", s.IsGroupBy)))))).ToString();
        }

        public void SaveCustomizations(Stream stream)
        {
            using (var writer = new StreamWriter(stream, new UTF8Encoding(false), 1024, true))
                writer.Write(SaveCustomizations());
        }

        public void LoadCustomizations(string customizations)
        {
            var layouts = XElement.Parse(customizations).Elements("fieldLayout").ToList();
            for (int i = 0; i < layouts.Count && i < FieldLayouts.Count; i++)
            {
                FieldLayout layout = FieldLayouts[i];
                foreach (XElement saved in layouts[i].Elements("field"))
                {
                    Field field = layout.Fields[(string)saved.Attribute("name")];
                    if (field == null) continue;
                    field.Visibility = (Visibility)Enum.Parse(typeof(Visibility), (string)saved.Attribute("visibility"));
                    field.ActualPosition = new FieldPosition((int)saved.Attribute("column"), (int)saved.Attribute("row"),
                        (int)saved.Attribute("columnSpan"), (int)saved.Attribute("rowSpan"));
                }
                layout.SortedFields.Clear();
                foreach (XElement saved in layouts[i].Elements("sortedField"))
                    layout.SortedFields.Add(new FieldSortDescription((string)saved.Attribute("name"),
                        (ListSortDirection)Enum.Parse(typeof(ListSortDirection), (string)saved.Attribute("direction")),
                        (bool)saved.Attribute("isGroupBy")));
            }
        }

        internal void OnRecordExpandedChanged(Record record)
        {
            if (record.IsExpanded) RecordExpanded?.Invoke(this, new RecordExpandedEventArgs(record));
            else RecordCollapsed?.Invoke(this, new RecordCollapsedEventArgs(record));
        }

        // Records ordered by the first field layout's SortedFields, in their order of precedence.
        internal IEnumerable<Record> Sort(IEnumerable<Record> records)
        {
            IOrderedEnumerable<Record> sorted = null;
            // IsGroupBy plays no part here: a group-by field only sorts the flat list, while the
            // Infragistics grid gathers the records under group-by records. Only the first field
            // layout's SortedFields count.
            foreach (FieldSortDescription sort in FieldLayouts.Count > 0 ? FieldLayouts[0].SortedFields : new ObservableCollection<FieldSortDescription>())
            {
                Func<Record, object> key = r => (r as DataRecord)?.GetValue(sort.FieldName);
                bool up = sort.Direction == ListSortDirection.Ascending;
                sorted = sorted == null
                    ? (up ? records.OrderBy(key, Comparer<object>.Default) : records.OrderByDescending(key, Comparer<object>.Default))
                    : (up ? sorted.ThenBy(key, Comparer<object>.Default) : sorted.ThenByDescending(key, Comparer<object>.Default));
            }
            return sorted ?? records;
        }

        private void OnDataSourceChanged(IEnumerable oldSource, IEnumerable newSource)
        {
            if (oldSource is INotifyCollectionChanged oldItems) oldItems.CollectionChanged -= OnSourceCollectionChanged;
            if (newSource is INotifyCollectionChanged newItems) newItems.CollectionChanged += OnSourceCollectionChanged;
            LoadRecords();
        }

        private void OnSourceCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) => LoadRecords();

        // One record per DataSource item; an item that already had a record keeps it. Without
        // field layouts, and unless AutoGenerateFields is off, the fields are the item's properties.
        private void LoadRecords()
        {
            List<object> items = DataSource?.Cast<object>().ToList() ?? new List<object>();
            if (FieldLayouts.Count == 0 && items.Count > 0 && (FieldLayoutSettings?.AutoGenerateFields ?? true))
            {
                var layout = new FieldLayout();
                foreach (PropertyDescriptor property in TypeDescriptor.GetProperties(items[0]))
                    layout.Fields.Add(new Field { Name = property.Name, Label = property.DisplayName });
                FieldLayouts.Add(layout);
            }
            List<Record> old = Records.ToList();
            Records.Clear();
            foreach (object item in items)
            {
                Record record = old.FirstOrDefault(r => Equals(((DataRecord)r).DataItem, item));
                old.Remove(record);
                Records.Add(record ?? new DataRecord(this, item));
                if (record == null) InitializeRecord?.Invoke(this, new InitializeRecordEventArgs(Records[Records.Count - 1]));
            }
            Records.RefreshSort();
        }
    }

    public class XamDataGrid : DataPresenterBase
    {
    }

    public class FieldLayoutCollection : ObservableCollection<FieldLayout>
    {
        private readonly DataPresenterBase owner;

        internal FieldLayoutCollection(DataPresenterBase owner)
        {
            this.owner = owner;
        }

        protected override void InsertItem(int index, FieldLayout item)
        {
            item.Owner = owner;
            base.InsertItem(index, item);
        }
    }

    [ContentProperty(nameof(Fields))]
    public class FieldLayout
    {
        public FieldLayout()
        {
            SortedFields.CollectionChanged += (s, e) => Owner?.Records.RefreshSort();
        }

        public FieldCollection Fields { get; } = new FieldCollection();
        public ObservableCollection<FieldSortDescription> SortedFields { get; } = new ObservableCollection<FieldSortDescription>();
        internal DataPresenterBase Owner { get; set; }
    }

    public class FieldCollection : ObservableCollection<Field>
    {
        public Field this[string name] => this.FirstOrDefault(f => f.Name == name);

        // A field takes the next column unless a position was given.
        protected override void InsertItem(int index, Field item)
        {
            if (item.ActualPosition == null) item.ActualPosition = new FieldPosition(Count, 0, 1, 1);
            base.InsertItem(index, item);
        }
    }

    public class Field : DependencyObject
    {
        public static readonly DependencyProperty VisibilityProperty = DependencyProperty.Register(
            nameof(Visibility), typeof(Visibility), typeof(Field), new PropertyMetadata(Visibility.Visible));

        public string Name { get; set; }
        public object Label { get; set; }
        public GridLength Width { get; set; }
        public bool IsReadOnly { get; set; }
        public FieldSettings Settings { get; set; } = new FieldSettings();
        public FieldPosition ActualPosition { get; set; }

        public Visibility Visibility
        {
            get { return (Visibility)GetValue(VisibilityProperty); }
            set { SetValue(VisibilityProperty, value); }
        }
    }

    public class UnboundField : Field
    {
    }

    public class FieldPosition
    {
        public FieldPosition(int column, int row, int columnSpan, int rowSpan)
        {
            Column = column;
            Row = row;
            ColumnSpan = columnSpan;
            RowSpan = rowSpan;
        }

        public int Column { get; }
        public int Row { get; }
        public int ColumnSpan { get; }
        public int RowSpan { get; }
    }

    public enum AllowFieldHiding { Default, Never }

    public class FieldSettings
    {
        public Style CellValuePresenterStyle { get; set; }
        public bool AllowEdit { get; set; } = true;
        public AllowFieldHiding AllowHiding { get; set; }
    }

    public class FieldLayoutSettings
    {
        public bool AutoGenerateFields { get; set; } = true;
        /// <summary>
        /// Apart from AutoGenerateFields, which LoadRecords reads, these settings are only stored
        /// in this stub. The Infragistics grid acts on them, for example by showing an add-new row,
        /// a group-by area or record selectors.
        /// </summary>
        public bool AllowAddNew { get; set; }
        public bool AllowDelete { get; set; }
        public bool AllowGroupBy { get; set; }
        public string SummariesPosition { get; set; }
        public string RecordSelectorLocation { get; set; }
        public string FieldNameDisplayMode { get; set; }
        public Style RecordPresenterStyle { get; set; }
    }

    public class FieldSortDescription
    {
        public FieldSortDescription()
        {
        }

        public FieldSortDescription(string fieldName, ListSortDirection direction, bool isGroupBy)
        {
            FieldName = fieldName;
            Direction = direction;
            IsGroupBy = isGroupBy;
        }

        public string FieldName { get; set; }
        public ListSortDirection Direction { get; set; }
        public bool IsGroupBy { get; set; }
    }

    public abstract class Record
    {
        private bool isExpanded;

        protected Record(DataPresenterBase dataPresenter)
        {
            DataPresenter = dataPresenter;
        }

        public DataPresenterBase DataPresenter { get; }
        public bool IsSelected { get; set; }

        public bool IsExpanded
        {
            get { return isExpanded; }
            set
            {
                if (isExpanded == value) return;
                isExpanded = value;
                DataPresenter.OnRecordExpandedChanged(this);
            }
        }

        public void RefreshSortPosition() => DataPresenter.Records.RefreshSort();
    }

    public class DataRecord : Record
    {
        private List<Cell> cells;

        internal DataRecord(DataPresenterBase dataPresenter, object dataItem) : base(dataPresenter)
        {
            DataItem = dataItem;
        }

        public object DataItem { get; }

        public IEnumerable<Cell> Cells => cells ?? (cells = (DataPresenter.FieldLayouts.FirstOrDefault()?.Fields
            ?? Enumerable.Empty<Field>()).Select(f => new Cell(this, f)).ToList());

        internal object GetValue(string fieldName) =>
            DataItem == null ? null : TypeDescriptor.GetProperties(DataItem)[fieldName]?.GetValue(DataItem);
    }

    public class Cell
    {
        internal Cell(DataRecord record, Field field)
        {
            Record = record;
            Field = field;
        }

        public DataRecord Record { get; }
        public Field Field { get; }
    }

    public class RecordCollection : ObservableCollection<Record>
    {
        private readonly DataPresenterBase owner;

        internal RecordCollection(DataPresenterBase owner)
        {
            this.owner = owner;
        }

        public void RefreshSort()
        {
            List<Record> sorted = owner.Sort(this.ToList()).ToList();
            for (int i = 0; i < sorted.Count; i++)
                if (this[i] != sorted[i]) Move(IndexOf(sorted[i]), i);
        }
    }

    public class RecordManager
    {
        private readonly DataPresenterBase owner;

        internal RecordManager(DataPresenterBase owner)
        {
            this.owner = owner;
        }

        public IEnumerable<DataRecord> Sorted => owner.Sort(owner.Records).OfType<DataRecord>();
    }

    public class SelectedItemHolder
    {
        private readonly DataPresenterBase owner;

        internal SelectedItemHolder(DataPresenterBase owner)
        {
            this.owner = owner;
        }

        public IEnumerable<Record> Records => owner.Records.Where(r => r.IsSelected);
    }

    // The presenters of a row and of a cell; their DataContext is the record they show.
    public class DataRecordPresenter : ContentControl
    {
        public Record Record => DataContext as Record;
        public DataRecord DataRecord => DataContext as DataRecord;
        public DataPresenterBase DataPresenter => Record?.DataPresenter;

        public bool IsActive
        {
            get { return Record != null && Record == DataPresenter.ActiveRecord; }
            set { if (value && Record != null) DataPresenter.ActiveRecord = Record; }
        }

        public bool IsSelected
        {
            get { return Record?.IsSelected == true; }
            set { if (Record != null) Record.IsSelected = value; }
        }
    }

    public class CellValuePresenter : ContentControl
    {
        public Record Record => DataContext as Record;
        public object DataItem => (DataContext as DataRecord)?.DataItem;
        public Field Field { get; set; }

        // This stand-in draws no cells, so no presenter shows one.
        public static CellValuePresenter FromCell(Cell cell) => null;
    }
}

namespace Infragistics.Windows.DataPresenter.Events
{
    public class FieldChooserOpeningEventArgs : RoutedEventArgs
    {
        public FieldChooserOpeningEventArgs(object source, Infragistics.Windows.Controls.ToolWindow toolWindow) : base(null, source)
        {
            ToolWindow = toolWindow;
        }

        public Infragistics.Windows.Controls.ToolWindow ToolWindow { get; }
    }

    public class SortingEventArgs : CancelEventArgs
    {
    }

    public class GroupedEventArgs : EventArgs
    {
        public GroupedEventArgs(IEnumerable<FieldSortDescription> groups)
        {
            Groups = groups;
        }

        public IEnumerable<FieldSortDescription> Groups { get; }
    }

    public class FieldPositionChangedEventArgs : EventArgs
    {
    }

    public class RecordEventArgs : EventArgs
    {
        public RecordEventArgs(Record record)
        {
            Record = record;
        }

        public Record Record { get; }
    }

    public class InitializeRecordEventArgs : RecordEventArgs
    {
        public InitializeRecordEventArgs(Record record) : base(record) { }
    }

    public class RecordActivatedEventArgs : RecordEventArgs
    {
        public RecordActivatedEventArgs(Record record) : base(record) { }
    }

    public class RecordExpandedEventArgs : RecordEventArgs
    {
        public RecordExpandedEventArgs(Record record) : base(record) { }
    }

    public class RecordCollapsedEventArgs : RecordEventArgs
    {
        public RecordCollapsedEventArgs(Record record) : base(record) { }
    }
}
