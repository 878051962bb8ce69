// Stand-in for Xceed DataGrid for WPF: the sorting, grouping and sizing settings the grid's XAML sets
// (dg:SortConfiguration, dg:SortDescription, dg:GroupByInfo, dg:SmartColumnSizer). Compile-level
// replacement, set values only. They sit in their own CLR namespace, mapped to the datagrid XAML
// namespace, so that SortDescription does not clash with System.ComponentModel.SortDescription in code.
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Markup;

namespace Xceed.Wpf.DataGrid.MarkupConfiguration
{
    public class SmartColumnSizer
    {
    }

    [ContentProperty(nameof(SortDescriptions))]
    public class SortConfiguration
    {
        public ListSortDirection FirstSortOrder { get; set; } = ListSortDirection.Ascending;
        public ObservableCollection<SortDescription> SortDescriptions { get; } = new ObservableCollection<SortDescription>();
    }

    public class SortDescription
    {
        public string PropertyName { get; set; }
    }

    public class GroupByInfo
    {
        public string PropertyName { get; set; }
        public string Category { get; set; }
        /// <summary>The group evaluator the XAML puts here.</summary>
        public object GroupBy { get; set; }
    }
}
