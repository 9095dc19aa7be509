// Stand-in for Xceed's DataGrid for WPF (Xceed.Wpf.DataGrid), which no registry serves: the
// members that 011's NamaAlert window calls, built on WPF's own DataGrid and CollectionViewSource.
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/datagrid", "Xceed.Wpf.DataGrid")]

namespace Xceed.Wpf.DataGrid
{
    /// <summary>A grid whose Columns hold ColumnBase items, each also put into WPF's column list.</summary>
    public class DataGridControl : System.Windows.Controls.DataGrid
    {
        public DataGridControl()
        {
            Columns = new ColumnCollection(base.Columns);
        }

        public new ColumnCollection Columns { get; }

        public bool AutoCreateColumns
        {
            get { return AutoGenerateColumns; }
            set { AutoGenerateColumns = value; }
        }

        public bool ReadOnly
        {
            get { return IsReadOnly; }
            set { IsReadOnly = value; }
        }
    }

    public class ColumnCollection : Collection<ColumnBase>
    {
        private readonly ObservableCollection<DataGridColumn> gridColumns;

        internal ColumnCollection(ObservableCollection<DataGridColumn> gridColumns)
        {
            this.gridColumns = gridColumns;
        }

        protected override void InsertItem(int index, ColumnBase item)
        {
            base.InsertItem(index, item);
            gridColumns.Insert(index, item);
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            gridColumns.RemoveAt(index);
        }
    }

    /// <summary>A text column bound to the item's FieldName, titled by Title.</summary>
    public abstract class ColumnBase : DataGridTextColumn
    {
        public string FieldName
        {
            get { return (Binding as Binding)?.Path.Path; }
            set { Binding = new Binding(value); }
        }

        public object Title
        {
            get { return Header; }
            set { Header = value; }
        }

        /// <summary>The width in pixels, as laid out.</summary>
        public new double Width
        {
            get { return ActualWidth; }
            set { base.Width = new DataGridLength(value); }
        }

        /// <summary>The column's place on screen, counted from 0.</summary>
        public int VisiblePosition
        {
            get { return DisplayIndex; }
            set { DisplayIndex = value; }
        }

        public bool ReadOnly
        {
            get { return IsReadOnly; }
            set { IsReadOnly = value; }
        }

        public bool Visible
        {
            get { return Visibility == Visibility.Visible; }
            set { Visibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }
    }

    public class Column : ColumnBase
    {
    }

    public class DataGridCollectionViewSource : CollectionViewSource
    {
    }

    /// <summary>Groups by PropertyName (or by an override of GroupNameFromItem); SortComparer orders the groups.</summary>
    public class DataGridGroupDescription : PropertyGroupDescription
    {
        public DataGridGroupDescription()
        {
        }

        public DataGridGroupDescription(string propertyName) : base(propertyName)
        {
        }

        public IComparer SortComparer
        {
            get { return CustomSort; }
            set { CustomSort = value; }
        }
    }
}
