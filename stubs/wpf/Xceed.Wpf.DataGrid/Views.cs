// Stand-in for Xceed DataGrid for WPF (Xceed.Wpf.DataGrid.Views): compile-level replacement, called members only.
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;

namespace Xceed.Wpf.DataGrid.Views
{
    /// <summary>Raises PropertyChanged for each of its dependency properties that changes.</summary>
    public abstract class ViewBase : DependencyObject, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>Templates of the rows shown above the data rows.</summary>
        public ObservableCollection<DataTemplate> FixedHeaders { get; } = new ObservableCollection<DataTemplate>();

        /// <summary>Templates of the rows shown below the data rows.</summary>
        public ObservableCollection<DataTemplate> FixedFooters { get; } = new ObservableCollection<DataTemplate>();

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(e.Property.Name));
        }
    }

    public class TableView : ViewBase
    {
        public static readonly DependencyProperty FixedColumnCountProperty = DependencyProperty.Register(
            nameof(FixedColumnCount), typeof(int), typeof(TableView), new PropertyMetadata(0));

        public int FixedColumnCount { get => (int)GetValue(FixedColumnCountProperty); set => SetValue(FixedColumnCountProperty, value); }
    }
}
