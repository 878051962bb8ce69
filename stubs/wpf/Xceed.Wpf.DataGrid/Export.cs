// Stand-in for Xceed DataGrid for WPF (Xceed.Wpf.DataGrid.Export): compile-level replacement, called
// members only. ExcelExporter writes the grid's visible columns and items as an Excel XML
// spreadsheet (SpreadsheetML 2003, which Excel opens as .xls).
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Data;
using System.Xml;

namespace Xceed.Wpf.DataGrid.Export
{
    public abstract class ExporterBase
    {
        protected ExporterBase(DataGridControl dataGridControl)
        {
            DataGridControl = dataGridControl;
        }

        public DataGridControl DataGridControl { get; }

        public void Export(string fileName)
        {
            using (var stream = File.Create(fileName))
            {
                Export(stream);
            }
        }

        public abstract void Export(Stream stream);

        protected IList<ColumnBase> VisibleColumns =>
            DataGridControl.Columns.Where(c => c.Visible).OrderBy(c => c.VisiblePosition).ToList();

        /// <summary>Reads a column's value from an item through a binding on the column's value path.</summary>
        protected object GetValue(object item, ColumnBase column)
        {
            var path = column.FieldName;
            var property = (DataGridControl.ItemsSource as DataGridCollectionView)?.ItemProperties
                .FirstOrDefault(p => p.Name == column.FieldName);
            if (!string.IsNullOrEmpty(property?.ValuePath)) path = property.ValuePath;
            if (string.IsNullOrEmpty(path)) return null;

            var reader = new ValueReader();
            BindingOperations.SetBinding(reader, ValueReader.ValueProperty, new Binding(path) { Source = item, Mode = BindingMode.OneTime });
            var value = reader.GetValue(ValueReader.ValueProperty);
            BindingOperations.ClearBinding(reader, ValueReader.ValueProperty);
            return value;
        }

        private sealed class ValueReader : DependencyObject
        {
            public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
                "Value", typeof(object), typeof(ValueReader), new PropertyMetadata(null));
        }
    }

    public class ExcelExporter : ExporterBase
    {
        private const string Ss = "urn:schemas-microsoft-com:office:spreadsheet";

        public ExcelExporter(DataGridControl dataGridControl) : base(dataGridControl) { }

        public override void Export(Stream stream)
        {
            var columns = VisibleColumns;
            var settings = new XmlWriterSettings { Encoding = new UTF8Encoding(false), Indent = true };
            using (var w = XmlWriter.Create(stream, settings))
            {
                w.WriteStartDocument();
                w.WriteProcessingInstruction("mso-application", "progid=\"Excel.Sheet\"");
                w.WriteStartElement("Workbook", Ss);
                w.WriteAttributeString("xmlns", "ss", null, Ss);
                w.WriteStartElement("Worksheet", Ss);
                w.WriteAttributeString("Name", Ss, "Export");
                w.WriteStartElement("Table", Ss);

                w.WriteStartElement("Row", Ss);
                foreach (var column in columns)
                    WriteCell(w, (column.Title ?? column.Header ?? column.FieldName)?.ToString());
                w.WriteEndElement();

                foreach (var item in DataGridControl.Items)
                {
                    w.WriteStartElement("Row", Ss);
                    foreach (var column in columns)
                        WriteCell(w, GetValue(item, column));
                    w.WriteEndElement();
                }

                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndDocument();
            }
        }

        private static void WriteCell(XmlWriter w, object value)
        {
            w.WriteStartElement("Cell", Ss);
            w.WriteStartElement("Data", Ss);
            switch (value)
            {
                case byte _: case short _: case int _: case long _: case float _: case double _: case decimal _:
                    w.WriteAttributeString("Type", Ss, "Number");
                    w.WriteString(System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
                    break;
                default:
                    w.WriteAttributeString("Type", Ss, "String");
                    w.WriteString(value?.ToString() ?? "");
                    break;
            }
            w.WriteEndElement();
            w.WriteEndElement();
        }
    }
}
