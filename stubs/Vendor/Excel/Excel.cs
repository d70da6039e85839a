// Stand-in for the maker's Excel automation library (Bentley.General.Excel): no Excel is driven; a
// workbook keeps its cells in memory and Close writes it to its file as an XML Spreadsheet 2003
// (SpreadsheetML) document, one Worksheet with its rows, bold rows marked by a style.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace Bentley.General.Excel
{
    public enum FileFormats { XLSX, XLS, XLSB, XLSM }

    public static class ExcelApplication
    {
        public static bool IsRunning { get; private set; }
        public static void Start() { IsRunning = true; }
        public static void Stop() { IsRunning = false; }
    }

    public class ExcelFont
    {
        public bool Bold { get; set; }
    }

    public class ExcelRow
    {
        private readonly ExcelFont m_font = new ExcelFont();
        public ExcelFont Font { get { return m_font; } }
    }

    public class ExcelColumns
    {
        public void AutoFit() { }
    }

    /// <summary>A cell by its 1-based row and column; its address is "R{row}C{column}".</summary>
    public class ExcelCell
    {
        internal ExcelCell(int row, int column)
        {
            Row = row;
            Column = column;
        }

        public int Row { get; private set; }
        public int Column { get; private set; }
        public string Address { get { return string.Format(CultureInfo.InvariantCulture, "R{0}C{1}", Row, Column); } }

        internal static ExcelCell Parse(string address)
        {
            int c = address.IndexOf('C');
            return new ExcelCell(int.Parse(address.Substring(1, c - 1), CultureInfo.InvariantCulture),
                int.Parse(address.Substring(c + 1), CultureInfo.InvariantCulture));
        }
    }

    public class ExcelRange
    {
        private readonly ExcelWorksheet m_sheet;
        private readonly ExcelCell m_topLeft;

        internal ExcelRange(ExcelWorksheet sheet, ExcelCell topLeft)
        {
            m_sheet = sheet;
            m_topLeft = topLeft;
        }

        /// <summary>Sets the cells from the top-left cell on, one array element a cell.</summary>
        public void SetValue(object[,] values)
        {
            for (int r = 0; r < values.GetLength(0); r++)
                for (int c = 0; c < values.GetLength(1); c++)
                    m_sheet.Cells[Tuple.Create(m_topLeft.Row + r, m_topLeft.Column + c)] = values[r, c];
        }
    }

    public class ExcelWorksheet
    {
        internal readonly SortedDictionary<Tuple<int, int>, object> Cells = new SortedDictionary<Tuple<int, int>, object>();
        internal readonly Dictionary<int, ExcelRow> Rows = new Dictionary<int, ExcelRow>();
        private readonly ExcelColumns m_columns = new ExcelColumns();

        public ExcelColumns Columns { get { return m_columns; } }

        public ExcelCell GetCell(int row, int column) { return new ExcelCell(row, column); }

        public ExcelRange GetRange(string topLeft, string bottomRight)
        {
            return new ExcelRange(this, ExcelCell.Parse(topLeft));
        }

        public ExcelRow GetRow(int row)
        {
            ExcelRow excelRow;
            if (!Rows.TryGetValue(row, out excelRow))
                Rows.Add(row, excelRow = new ExcelRow());
            return excelRow;
        }
    }

    public class ExcelWorkbook
    {
        private readonly string m_fileName;
        private readonly List<ExcelWorksheet> m_sheets = new List<ExcelWorksheet>();

        private ExcelWorkbook(string fileName, FileFormats format)
        {
            m_fileName = fileName;
            Format = format;
            m_sheets.Add(new ExcelWorksheet());
        }

        public FileFormats Format { get; private set; }

        public static ExcelWorkbook Create(string fileName, FileFormats format)
        {
            if (!ExcelApplication.IsRunning)
                throw new InvalidOperationException("Excel is not started.");
            return new ExcelWorkbook(fileName, format);
        }

        /// <summary>The sheet of that 1-based index.</summary>
        public ExcelWorksheet GetSheet(int index) { return m_sheets[index - 1]; }

        /// <summary>Writes the workbook to its file.</summary>
        public void Close()
        {
            const string ss = "urn:schemas-microsoft-com:office:spreadsheet";
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            using (XmlWriter writer = XmlWriter.Create(m_fileName, settings))
            {
                writer.WriteProcessingInstruction("mso-application", "progid=\"Excel.Sheet\"");
                writer.WriteStartElement("Workbook", ss);
                writer.WriteAttributeString("xmlns", "ss", null, ss);
                writer.WriteStartElement("Styles", ss);
                writer.WriteStartElement("Style", ss);
                writer.WriteAttributeString("ss", "ID", ss, "bold");
                writer.WriteStartElement("Font", ss);
                writer.WriteAttributeString("ss", "Bold", ss, "1");
                writer.WriteEndElement();
                writer.WriteEndElement();
                writer.WriteEndElement();
                for (int i = 0; i < m_sheets.Count; i++)
                {
                    ExcelWorksheet sheet = m_sheets[i];
                    writer.WriteStartElement("Worksheet", ss);
                    writer.WriteAttributeString("ss", "Name", ss, "Sheet" + (i + 1).ToString(CultureInfo.InvariantCulture));
                    writer.WriteStartElement("Table", ss);
                    int currentRow = 0;
                    foreach (KeyValuePair<Tuple<int, int>, object> cell in sheet.Cells)
                    {
                        if (cell.Key.Item1 != currentRow)
                        {
                            if (currentRow != 0)
                                writer.WriteEndElement();
                            currentRow = cell.Key.Item1;
                            writer.WriteStartElement("Row", ss);
                            writer.WriteAttributeString("ss", "Index", ss, currentRow.ToString(CultureInfo.InvariantCulture));
                            ExcelRow row;
                            if (sheet.Rows.TryGetValue(currentRow, out row) && row.Font.Bold)
                                writer.WriteAttributeString("ss", "StyleID", ss, "bold");
                        }
                        writer.WriteStartElement("Cell", ss);
                        writer.WriteAttributeString("ss", "Index", ss, cell.Key.Item2.ToString(CultureInfo.InvariantCulture));
                        writer.WriteStartElement("Data", ss);
                        writer.WriteAttributeString("ss", "Type", ss, "String");
                        writer.WriteString(Convert.ToString(cell.Value, CultureInfo.InvariantCulture));
                        writer.WriteEndElement();
                        writer.WriteEndElement();
                    }
                    if (currentRow != 0)
                        writer.WriteEndElement();
                    writer.WriteEndElement();
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
        }
    }
}
