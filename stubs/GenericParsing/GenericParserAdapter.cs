// Replaces GenericParsing.GenericParserAdapter (the GenericParsing package is not served): the
// members CSVImporter calls, over the framework's Microsoft.VisualBasic.FileIO.TextFieldParser.
// Reads a delimited text file (quoted fields allowed) into a DataTable of string columns, named by
// the first row when FirstRowHasHeader is set, else Column1, Column2, ...; rows with more fields
// than columns add columns. MaxRows limits the data rows read; MaxBufferSize is the longest row
// (in characters) accepted.
using System;
using System.Data;
using System.IO;
using System.Linq;
using Microsoft.VisualBasic.FileIO;

namespace GenericParsing
{
    public class GenericParserAdapter : IDisposable
    {
        private readonly string _fileName;

        public GenericParserAdapter(string fileName)
        {
            _fileName = fileName;
        }

        public char ColumnDelimiter { get; set; } = ',';
        public bool FirstRowHasHeader { get; set; }
        public int MaxBufferSize { get; set; } = 4096;
        public int MaxRows { get; set; }

        public DataTable GetDataTable()
        {
            var table = new DataTable(Path.GetFileNameWithoutExtension(_fileName));
            using (var parser = new TextFieldParser(_fileName))
            {
                parser.TextFieldType = FieldType.Delimited;
                parser.SetDelimiters(ColumnDelimiter.ToString());
                parser.HasFieldsEnclosedInQuotes = true;
                parser.TrimWhiteSpace = false;
                bool header = FirstRowHasHeader;
                int rows = 0;
                while (!parser.EndOfData)
                {
                    var fields = parser.ReadFields();
                    if (fields == null) continue;
                    if (MaxBufferSize > 0 && fields.Sum(f => f.Length + 1) - 1 > MaxBufferSize)
                        throw new InvalidDataException($"Row {parser.LineNumber} of {_fileName} is longer than {MaxBufferSize} characters");
                    if (header)
                    {
                        foreach (var name in fields) table.Columns.Add(UniqueName(table, name));
                        header = false;
                        continue;
                    }
                    if (MaxRows > 0 && rows >= MaxRows) break;
                    while (table.Columns.Count < fields.Length)
                        table.Columns.Add(UniqueName(table, "Column" + (table.Columns.Count + 1)));
                    table.Rows.Add(fields.Cast<object>().ToArray());
                    rows++;
                }
            }
            return table;
        }

        private static string UniqueName(DataTable table, string name)
        {
            if (string.IsNullOrEmpty(name)) name = "Column" + (table.Columns.Count + 1);
            var unique = name;
            for (int i = 2; table.Columns.Contains(unique); i++) unique = name + i;
            return unique;
        }

        public void Dispose()
        {
        }
    }
}
