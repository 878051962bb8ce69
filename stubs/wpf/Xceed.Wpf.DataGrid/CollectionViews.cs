// Stand-in for Xceed DataGrid for WPF (Xceed.Wpf.DataGrid collection views, item properties, groups):
// compile-level replacement, called members only.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using Xceed.Wpf.DataGrid.Stats;

namespace Xceed.Wpf.DataGrid
{
    public enum AutoFilterMode
    {
        None,
        And,
        Or
    }

    /// <summary>Describes one value of the grid's items: its name, the path it is read from and its type.</summary>
    public class DataGridItemProperty
    {
        public DataGridItemProperty() { }

        public DataGridItemProperty(string name, string valuePath, Type dataType) : this(name, valuePath, dataType, false) { }

        public DataGridItemProperty(string name, string valuePath, Type dataType, bool isReadOnly)
        {
            Name = name;
            ValuePath = valuePath;
            DataType = dataType;
            IsReadOnly = isReadOnly;
        }

        public string Name { get; set; }
        public string ValuePath { get; set; }
        public Type DataType { get; set; }
        public bool IsReadOnly { get; set; }
        public IComparer SortComparer { get; set; }
        public IComparer GroupSortStatResultComparer { get; set; }
    }

    public class DataGridCollectionView : ListCollectionView
    {
        public DataGridCollectionView(IEnumerable source)
            : base(source as IList ?? (source ?? Enumerable.Empty<object>()).Cast<object>().ToList())
        {
        }

        /// <summary>
        /// Nothing fills this list here, even when AutoCreateItemProperties is true. Xceed's view
        /// creates an item property for each property of the source items.
        /// </summary>
        public ObservableCollection<DataGridItemProperty> ItemProperties { get; } = new ObservableCollection<DataGridItemProperty>();
    }

    /// <summary>A CollectionViewSource whose views are DataGridCollectionViews.</summary>
    public class DataGridCollectionViewSource : CollectionViewSource
    {
        public static readonly DependencyProperty AutoCreateItemPropertiesProperty = DependencyProperty.Register(
            nameof(AutoCreateItemProperties), typeof(bool), typeof(DataGridCollectionViewSource), new PropertyMetadata(true));

        public static readonly DependencyProperty AutoFilterModeProperty = DependencyProperty.Register(
            nameof(AutoFilterMode), typeof(AutoFilterMode), typeof(DataGridCollectionViewSource), new PropertyMetadata(AutoFilterMode.None));

        public DataGridCollectionViewSource()
        {
            CollectionViewType = typeof(DataGridCollectionView);
        }

        public bool AutoCreateItemProperties { get => (bool)GetValue(AutoCreateItemPropertiesProperty); set => SetValue(AutoCreateItemPropertiesProperty, value); }
        public AutoFilterMode AutoFilterMode { get => (AutoFilterMode)GetValue(AutoFilterModeProperty); set => SetValue(AutoFilterModeProperty, value); }

        public ObservableCollection<DataGridItemProperty> ItemProperties { get; } = new ObservableCollection<DataGridItemProperty>();
        /// <summary>
        /// Stat functions are only stored here and no results are computed. AutoFilterMode is also
        /// stored without filtering anything.
        /// </summary>
        public ObservableCollection<StatFunction> StatFunctions { get; } = new ObservableCollection<StatFunction>();
    }

    /// <summary>
    /// Adds nothing to CollectionViewSource in this stub. Xceed's virtualizing source fetches items
    /// on demand through its query events.
    /// </summary>
    public class DataGridVirtualizingCollectionViewSource : CollectionViewSource
    {
    }

    /// <summary>Groups by the PropertyName path, like PropertyGroupDescription.</summary>
    public class DataGridGroupDescription : PropertyGroupDescription
    {
        public DataGridGroupDescription() { }

        public DataGridGroupDescription(string propertyName) : base(propertyName) { }

        public IComparer SortComparer { get; set; }
    }

    /// <summary>One group of the grid's view.</summary>
    public class Group
    {
        private readonly CollectionViewGroup _group;

        public Group(CollectionViewGroup group)
        {
            _group = group ?? throw new ArgumentNullException(nameof(group));
        }

        public object Value => _group.Name;

        /// <summary>The data items of this group and of all its subgroups.</summary>
        public IList<object> GetItems()
        {
            var items = new List<object>();
            Collect(_group, items);
            return items;
        }

        private static void Collect(CollectionViewGroup group, List<object> items)
        {
            foreach (var item in group.Items)
            {
                if (item is CollectionViewGroup sub) Collect(sub, items);
                else items.Add(item);
            }
        }
    }
}
