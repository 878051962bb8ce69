// Stand-in for Xceed DataGrid for WPF (Xceed.Wpf.DataGrid.Settings): compile-level replacement, called
// members only. The repository is a plain XML-serializable list of column settings.
using System;
using System.Collections.Generic;

namespace Xceed.Wpf.DataGrid.Settings
{
    [Flags]
    public enum UserSettings
    {
        None = 0,
        ColumnWidths = 1,
        ColumnVisibilities = 2,
        ColumnPositions = 4,
        All = ColumnWidths | ColumnVisibilities | ColumnPositions
    }

    public class ColumnSettings
    {
        public string FieldName { get; set; }
        public double Width { get; set; }
        public bool Visible { get; set; } = true;
        public int VisiblePosition { get; set; }
    }

    public class SettingsRepository
    {
        public List<ColumnSettings> Columns { get; set; } = new List<ColumnSettings>();
    }
}
