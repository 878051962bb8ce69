// Stand-in for Xceed DataGrid for WPF (Xceed.Wpf.DataGrid columns, rows and cells): compile-level
// replacement, called members only.
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace Xceed.Wpf.DataGrid
{
    public abstract class ColumnBase : DependencyObject
    {
        public static readonly DependencyProperty FieldNameProperty = Register(nameof(FieldName), typeof(string), null);
        public static readonly DependencyProperty NameProperty = Register(nameof(Name), typeof(string), null);
        public static readonly DependencyProperty TitleProperty = Register(nameof(Title), typeof(object), null);
        public static readonly DependencyProperty HeaderProperty = Register(nameof(Header), typeof(object), null);
        public static readonly DependencyProperty TagProperty = Register(nameof(Tag), typeof(object), null);
        public static readonly DependencyProperty WidthProperty = Register(nameof(Width), typeof(double), 125d);
        public static readonly DependencyProperty VisibleProperty = Register(nameof(Visible), typeof(bool), true);
        public static readonly DependencyProperty VisiblePositionProperty = Register(nameof(VisiblePosition), typeof(int), 0);
        public static readonly DependencyProperty ShowInFilterListProperty = Register(nameof(ShowInFilterList), typeof(bool), true);
        public static readonly DependencyProperty GroupDescriptionProperty = Register(nameof(GroupDescription), typeof(GroupDescription), null);
        public static readonly DependencyProperty AllowAdvancedFilterProperty = Register(nameof(AllowAdvancedFilter), typeof(bool), true);
        public static readonly DependencyProperty AllowAutoFilterProperty = Register(nameof(AllowAutoFilter), typeof(bool), true);
        public static readonly DependencyProperty AllowGroupProperty = Register(nameof(AllowGroup), typeof(bool), true);
        public static readonly DependencyProperty AllowSortProperty = Register(nameof(AllowSort), typeof(bool), true);
        public static readonly DependencyProperty CellContentTemplateSelectorProperty = Register(nameof(CellContentTemplateSelector), typeof(DataTemplateSelector), null);

        /// <summary>
        /// Every column property is a plain dependency property with a fixed default and no change
        /// callback. Setting Width, Visible, VisiblePosition or the Allow flags only changes stored
        /// values here; in Xceed's grid these settings resize, hide, move, filter, group or sort
        /// the columns shown.
        /// </summary>
        private static DependencyProperty Register(string name, System.Type type, object defaultValue) =>
            DependencyProperty.Register(name, type, typeof(ColumnBase), new PropertyMetadata(defaultValue));

        public string FieldName { get => (string)GetValue(FieldNameProperty); set => SetValue(FieldNameProperty, value); }
        public string Name { get => (string)GetValue(NameProperty); set => SetValue(NameProperty, value); }
        public object Title { get => GetValue(TitleProperty); set => SetValue(TitleProperty, value); }
        public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
        public object Tag { get => GetValue(TagProperty); set => SetValue(TagProperty, value); }
        public double Width { get => (double)GetValue(WidthProperty); set => SetValue(WidthProperty, value); }
        /// <summary>No layout runs here, so the actual width is the set width.</summary>
        public double ActualWidth => Width;
        public bool Visible { get => (bool)GetValue(VisibleProperty); set => SetValue(VisibleProperty, value); }
        public int VisiblePosition { get => (int)GetValue(VisiblePositionProperty); set => SetValue(VisiblePositionProperty, value); }
        public bool ShowInFilterList { get => (bool)GetValue(ShowInFilterListProperty); set => SetValue(ShowInFilterListProperty, value); }
        public GroupDescription GroupDescription { get => (GroupDescription)GetValue(GroupDescriptionProperty); set => SetValue(GroupDescriptionProperty, value); }
        public bool AllowAdvancedFilter { get => (bool)GetValue(AllowAdvancedFilterProperty); set => SetValue(AllowAdvancedFilterProperty, value); }
        public bool AllowAutoFilter { get => (bool)GetValue(AllowAutoFilterProperty); set => SetValue(AllowAutoFilterProperty, value); }
        public bool AllowGroup { get => (bool)GetValue(AllowGroupProperty); set => SetValue(AllowGroupProperty, value); }
        public bool AllowSort { get => (bool)GetValue(AllowSortProperty); set => SetValue(AllowSortProperty, value); }
        public DataTemplateSelector CellContentTemplateSelector { get => (DataTemplateSelector)GetValue(CellContentTemplateSelectorProperty); set => SetValue(CellContentTemplateSelectorProperty, value); }
    }

    public class Column : ColumnBase
    {
    }

    public class ColumnCollection : ObservableCollection<ColumnBase>
    {
    }

    public abstract class Cell : ContentControl
    {
        public static readonly DependencyProperty FieldNameProperty = DependencyProperty.Register(
            nameof(FieldName), typeof(string), typeof(Cell), new PropertyMetadata(null));

        public string FieldName { get => (string)GetValue(FieldNameProperty); set => SetValue(FieldNameProperty, value); }

        /// <summary>The column the cell stands in.</summary>
        public ColumnBase ParentColumn { get; internal set; }
    }

    public class DataCell : Cell
    {
    }

    public class StatCell : Cell
    {
        public static readonly DependencyProperty ResultPropertyNameProperty = DependencyProperty.Register(
            nameof(ResultPropertyName), typeof(string), typeof(StatCell), new PropertyMetadata(null));

        public string ResultPropertyName { get => (string)GetValue(ResultPropertyNameProperty); set => SetValue(ResultPropertyNameProperty, value); }
    }

    public class FilterCell : Cell
    {
        public static readonly DependencyProperty FilterEditorTemplateProperty = DependencyProperty.Register(
            nameof(FilterEditorTemplate), typeof(DataTemplate), typeof(FilterCell), new PropertyMetadata(null));

        public DataTemplate FilterEditorTemplate { get => (DataTemplate)GetValue(FilterEditorTemplateProperty); set => SetValue(FilterEditorTemplateProperty, value); }
    }

    public abstract class Row : Control
    {
        protected abstract Cell CreateCell(ColumnBase column);
        protected abstract bool IsValidCellType(Cell cell);
    }

    public class DataRow : Row
    {
        /// <summary>
        /// The new cell gets neither FieldName nor ParentColumn here, so it stays unconnected to
        /// the column it was made for. In Xceed's grid a row's cells are tied to their columns when
        /// the row is prepared.
        /// </summary>
        protected override Cell CreateCell(ColumnBase column) => new DataCell();
        protected override bool IsValidCellType(Cell cell) => cell is DataCell;
    }
}
