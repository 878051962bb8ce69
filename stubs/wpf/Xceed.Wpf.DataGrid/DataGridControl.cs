// Stand-in for Xceed DataGrid for WPF (Xceed.Wpf.DataGrid): compile-level replacement, called members only.
// The grid stores its columns, view and settings; it builds no rows or cells and draws nothing.
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Xceed.Wpf.DataGrid.MarkupConfiguration;
using Xceed.Wpf.DataGrid.Settings;
using Xceed.Wpf.DataGrid.Views;
using ViewBase = Xceed.Wpf.DataGrid.Views.ViewBase;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/datagrid", "Xceed.Wpf.DataGrid")]
[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/datagrid", "Xceed.Wpf.DataGrid.MarkupConfiguration")]
[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/datagrid", "Xceed.Wpf.DataGrid.Views")]
[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/datagrid", "Xceed.Wpf.DataGrid.Stats")]
[assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/datagrid", "xcdg")]

namespace Xceed.Wpf.DataGrid
{
    public enum ShowDetailsMode
    {
        None
    }

    public enum DataGridSelectionMode
    {
        Row,
        Cell
    }

    public class DataGridControl : ItemsControl
    {
        public static readonly DependencyProperty ViewProperty = DependencyProperty.Register(
            nameof(View), typeof(ViewBase), typeof(DataGridControl), new PropertyMetadata(null));
        public static readonly DependencyProperty ShowDetailsModeProperty = DependencyProperty.Register(
            nameof(ShowDetailsMode), typeof(ShowDetailsMode), typeof(DataGridControl), new PropertyMetadata(ShowDetailsMode.None));
        public static readonly DependencyProperty CanUserAddRowsProperty = DependencyProperty.Register(
            nameof(CanUserAddRows), typeof(bool), typeof(DataGridControl), new PropertyMetadata(true));
        public static readonly DependencyProperty CanUserDeleteRowsProperty = DependencyProperty.Register(
            nameof(CanUserDeleteRows), typeof(bool), typeof(DataGridControl), new PropertyMetadata(true));
        /// <summary>
        /// Whatever this value is, the stub never creates columns from ItemsSource; Columns holds
        /// only what the caller adds. Xceed's grid can create its columns from the item properties.
        /// </summary>
        public static readonly DependencyProperty AutoGenerateColumnsProperty = DependencyProperty.Register(
            nameof(AutoGenerateColumns), typeof(bool), typeof(DataGridControl), new PropertyMetadata(true));
        public static readonly DependencyProperty FieldChooserDialogOpacityProperty = DependencyProperty.Register(
            nameof(FieldChooserDialogOpacity), typeof(double), typeof(DataGridControl), new PropertyMetadata(1d));
        public static readonly DependencyProperty SelectionModeProperty = DependencyProperty.Register(
            nameof(SelectionMode), typeof(DataGridSelectionMode), typeof(DataGridControl), new PropertyMetadata(DataGridSelectionMode.Row));
        public static readonly DependencyProperty AllowMultiColumnSortingProperty = DependencyProperty.Register(
            nameof(AllowMultiColumnSorting), typeof(bool), typeof(DataGridControl), new PropertyMetadata(false));
        public static readonly DependencyProperty RowHeightProperty = DependencyProperty.Register(
            nameof(RowHeight), typeof(double), typeof(DataGridControl), new PropertyMetadata(double.NaN));
        public static readonly DependencyProperty CellEditTemplateProperty = DependencyProperty.Register(
            nameof(CellEditTemplate), typeof(DataTemplate), typeof(DataGridControl), new PropertyMetadata(null));
        public static readonly DependencyProperty CellContentTemplateProperty = DependencyProperty.Register(
            nameof(CellContentTemplate), typeof(DataTemplate), typeof(DataGridControl), new PropertyMetadata(null));
        public static readonly DependencyProperty RowEditTemplateProperty = DependencyProperty.Register(
            nameof(RowEditTemplate), typeof(DataTemplate), typeof(DataGridControl), new PropertyMetadata(null));
        public static readonly DependencyProperty ColumnSizerProperty = DependencyProperty.Register(
            nameof(ColumnSizer), typeof(SmartColumnSizer), typeof(DataGridControl), new PropertyMetadata(null));
        public static readonly DependencyProperty SortConfigurationProperty = DependencyProperty.Register(
            nameof(SortConfiguration), typeof(SortConfiguration), typeof(DataGridControl), new PropertyMetadata(null));

        public DataGridControl()
        {
            SetCurrentValue(ViewProperty, new TableView());
        }

        public ColumnCollection Columns { get; } = new ColumnCollection();
        public ObservableCollection<GroupByInfo> GroupByInfos { get; } = new ObservableCollection<GroupByInfo>();

        public ViewBase View { get => (ViewBase)GetValue(ViewProperty); set => SetValue(ViewProperty, value); }
        public ShowDetailsMode ShowDetailsMode { get => (ShowDetailsMode)GetValue(ShowDetailsModeProperty); set => SetValue(ShowDetailsModeProperty, value); }
        public bool CanUserAddRows { get => (bool)GetValue(CanUserAddRowsProperty); set => SetValue(CanUserAddRowsProperty, value); }
        public bool CanUserDeleteRows { get => (bool)GetValue(CanUserDeleteRowsProperty); set => SetValue(CanUserDeleteRowsProperty, value); }
        public bool AutoGenerateColumns { get => (bool)GetValue(AutoGenerateColumnsProperty); set => SetValue(AutoGenerateColumnsProperty, value); }
        public double FieldChooserDialogOpacity { get => (double)GetValue(FieldChooserDialogOpacityProperty); set => SetValue(FieldChooserDialogOpacityProperty, value); }
        public DataGridSelectionMode SelectionMode { get => (DataGridSelectionMode)GetValue(SelectionModeProperty); set => SetValue(SelectionModeProperty, value); }
        public bool AllowMultiColumnSorting { get => (bool)GetValue(AllowMultiColumnSortingProperty); set => SetValue(AllowMultiColumnSortingProperty, value); }
        public double RowHeight { get => (double)GetValue(RowHeightProperty); set => SetValue(RowHeightProperty, value); }
        public DataTemplate CellEditTemplate { get => (DataTemplate)GetValue(CellEditTemplateProperty); set => SetValue(CellEditTemplateProperty, value); }
        public DataTemplate CellContentTemplate { get => (DataTemplate)GetValue(CellContentTemplateProperty); set => SetValue(CellContentTemplateProperty, value); }
        public DataTemplate RowEditTemplate { get => (DataTemplate)GetValue(RowEditTemplateProperty); set => SetValue(RowEditTemplateProperty, value); }
        public SmartColumnSizer ColumnSizer { get => (SmartColumnSizer)GetValue(ColumnSizerProperty); set => SetValue(ColumnSizerProperty, value); }
        public SortConfiguration SortConfiguration { get => (SortConfiguration)GetValue(SortConfigurationProperty); set => SetValue(SortConfigurationProperty, value); }

        /// <summary>Raised before a column's sort direction changes; handlers may change NextSortDirection.</summary>
        public event EventHandler<ColumnSortDirectionChangingEventArgs> SortDirectionChanging;

        /// <summary>
        /// Nothing in this stub calls this method, so SortDirectionChanging is never raised, even
        /// though the handlers may change NextSortDirection.
        /// </summary>
        protected virtual void OnSortDirectionChanging(ColumnSortDirectionChangingEventArgs e) =>
            SortDirectionChanging?.Invoke(this, e);

        /// <summary>Writes the chosen column settings, one entry per field name.</summary>
        public void SaveUserSettings(SettingsRepository settingsRepository, UserSettings settings)
        {
            // Only the ColumnWidths, ColumnVisibilities and ColumnPositions flags have an effect
            // here; Xceed's grid also saves the other settings the flags ask for, such as sorting
            // and grouping. A field name not yet in the repository gets a new entry holding all
            // three values, whatever flags were passed. Columns with an empty or null FieldName
            // are skipped.
            if (settingsRepository == null) throw new ArgumentNullException(nameof(settingsRepository));
            foreach (var column in Columns.Where(c => !string.IsNullOrEmpty(c.FieldName)))
            {
                var entry = settingsRepository.Columns.FirstOrDefault(c => c.FieldName == column.FieldName);
                if (entry == null)
                {
                    entry = new ColumnSettings { FieldName = column.FieldName, Width = column.Width, Visible = column.Visible, VisiblePosition = column.VisiblePosition };
                    settingsRepository.Columns.Add(entry);
                }
                if (settings.HasFlag(UserSettings.ColumnWidths)) entry.Width = column.Width;
                if (settings.HasFlag(UserSettings.ColumnVisibilities)) entry.Visible = column.Visible;
                if (settings.HasFlag(UserSettings.ColumnPositions)) entry.VisiblePosition = column.VisiblePosition;
            }
        }

        /// <summary>Applies the chosen column settings to the columns of the same field name.</summary>
        public void LoadUserSettings(SettingsRepository settingsRepository, UserSettings settings)
        {
            if (settingsRepository == null) throw new ArgumentNullException(nameof(settingsRepository));
            // Entries are applied in repository order and only to the first column with the same
            // field name. Entries that match no column are skipped. Only widths, visibilities and
            // positions are restored here, unlike Xceed's grid.
            foreach (var entry in settingsRepository.Columns)
            {
                var column = Columns.FirstOrDefault(c => c.FieldName == entry.FieldName);
                if (column == null) continue;
                if (settings.HasFlag(UserSettings.ColumnWidths)) column.Width = entry.Width;
                if (settings.HasFlag(UserSettings.ColumnVisibilities)) column.Visible = entry.Visible;
                if (settings.HasFlag(UserSettings.ColumnPositions)) column.VisiblePosition = entry.VisiblePosition;
            }
        }
    }

    public enum SortDirection
    {
        None,
        Ascending,
        Descending
    }

    public class ColumnSortDirectionChangingEventArgs : EventArgs
    {
        public ColumnSortDirectionChangingEventArgs(ColumnBase column, SortDirection currentSortDirection, SortDirection nextSortDirection)
        {
            Column = column;
            CurrentSortDirection = currentSortDirection;
            NextSortDirection = nextSortDirection;
        }

        public ColumnBase Column { get; }
        public SortDirection CurrentSortDirection { get; }
        public SortDirection NextSortDirection { get; set; }
    }

    public class DataGridInternalException : Exception
    {
        public DataGridInternalException() { }
        public DataGridInternalException(string message) : base(message) { }
        public DataGridInternalException(string message, Exception innerException) : base(message, innerException) { }
    }
}
