// Stand-in for SpreadsheetGear (not served here), with only the members that 002 and 007 call. The
// work goes to NPOI: workbooks are opened from .xls/.xlsx files or made new with one sheet "Sheet1",
// ranges are read into DataTables as displayed text, DataTables are written into sheets, sheets are
// copied between books, and books are saved as Excel 97-2003 (.xls).
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;

namespace SpreadsheetGear
{
    public enum FileFormat { Excel8 }

    public static class Factory
    {
        public static IWorkbookSet GetWorkbookSet() { return new WorkbookSet(); }
    }

    public interface IWorkbookSet { IWorkbooks Workbooks { get; } }

    public interface IWorkbooks
    {
        IWorkbook Open(string filename);
        IWorkbook Add();
    }

    public interface IWorkbook
    {
        IWorksheets Worksheets { get; }
        void SaveToStream(Stream stream, FileFormat fileFormat);
    }

    public interface IWorksheets
    {
        IWorksheet this[int index] { get; }
        IWorksheet this[string name] { get; }
        int Count { get; }
    }

    public interface IWorksheet
    {
        string Name { get; set; }
        IRange Cells { get; }
        IRange UsedRange { get; }
        IWorksheet CopyAfter(IWorksheet sheet);
        void Delete();
    }

    public interface IRange
    {
        IRange this[int row1, int column1, int row2, int column2] { get; }
        IRange this[string address] { get; }
        IRange EntireColumn { get; }
        IRange Columns { get; }
        string NumberFormat { set; }
        void AutoFit();
        DataTable GetDataTable(Data.GetDataFlags flags);
        void CopyFromDataTable(DataTable dataTable, Data.SetDataFlags flags);
    }

    internal class WorkbookSet : IWorkbookSet, IWorkbooks
    {
        public IWorkbooks Workbooks { get { return this; } }

        public IWorkbook Open(string filename)
        {
            using (var fs = File.OpenRead(filename))
                return new Workbook(WorkbookFactory.Create(fs));
        }

        public IWorkbook Add()
        {
            var wb = new HSSFWorkbook();
            wb.CreateSheet("Sheet1");
            return new Workbook(wb);
        }
    }

    internal class Workbook : IWorkbook, IWorksheets
    {
        internal readonly NPOI.SS.UserModel.IWorkbook Wb;

        internal Workbook(NPOI.SS.UserModel.IWorkbook wb) { Wb = wb; }

        public IWorksheets Worksheets { get { return this; } }

        public IWorksheet this[int index] { get { return new Worksheet(this, Wb.GetSheetAt(index)); } }

        public IWorksheet this[string name]
        {
            get
            {
                ISheet sheet = Wb.GetSheet(name);
                return sheet == null ? null : new Worksheet(this, sheet);
            }
        }

        public int Count { get { return Wb.NumberOfSheets; } }

        public void SaveToStream(Stream stream, FileFormat fileFormat)
        {
            var xls = Wb as HSSFWorkbook;
            // Only a workbook opened from an .xls file or made by Add can be saved here, and one
            // opened from .xlsx throws; SpreadsheetGear writes any open workbook in the Excel8
            // format.
            if (xls == null) throw new NotSupportedException("Excel8 is written only from an .xls workbook.");
            xls.Write(stream, true);
        }
    }

    internal class Worksheet : IWorksheet
    {
        internal readonly Workbook Book;
        internal readonly ISheet Sheet;

        internal Worksheet(Workbook book, ISheet sheet) { Book = book; Sheet = sheet; }

        public string Name
        {
            get { return Sheet.SheetName; }
            set { Book.Wb.SetSheetName(Book.Wb.GetSheetIndex(Sheet), value); }
        }

        public IRange Cells
        {
            get
            {
                var v = Book.Wb.SpreadsheetVersion;
                return new Range(this, 0, 0, v.LastRowIndex, v.LastColumnIndex);
            }
        }

        public IRange UsedRange
        {
            get
            {
                int firstCol = int.MaxValue, lastCol = -1;
                for (int r = Sheet.FirstRowNum; r <= Sheet.LastRowNum; r++)
                {
                    IRow row = Sheet.GetRow(r);
                    if (row == null || row.FirstCellNum < 0) continue;
                    firstCol = Math.Min(firstCol, row.FirstCellNum);
                    lastCol = Math.Max(lastCol, row.LastCellNum - 1);
                }
                if (lastCol < 0) return new Range(this, 0, 0, 0, 0);
                return new Range(this, Sheet.FirstRowNum, firstCol, Sheet.LastRowNum, lastCol);
            }
        }

        // Copies this sheet, cells, styles and formulas, into the book of the given sheet, right after it.
        public IWorksheet CopyAfter(IWorksheet sheet)
        {
            var after = (Worksheet)sheet;
            var wb = after.Book.Wb;
            Sheet.CopyTo(wb, Sheet.SheetName, true, true);
            wb.SetSheetOrder(Sheet.SheetName, wb.GetSheetIndex(after.Sheet) + 1);
            return new Worksheet(after.Book, wb.GetSheet(Sheet.SheetName));
        }

        public void Delete() { Book.Wb.RemoveSheetAt(Book.Wb.GetSheetIndex(Sheet)); }
    }

    internal class Range : IRange
    {
        private readonly Worksheet _ws;
        private readonly int _r1, _c1, _r2, _c2;

        internal Range(Worksheet ws, int r1, int c1, int r2, int c2)
        {
            _ws = ws; _r1 = r1; _c1 = c1; _r2 = r2; _c2 = c2;
        }

        private ISheet Sheet { get { return _ws.Sheet; } }
        private NPOI.SS.UserModel.IWorkbook Wb { get { return _ws.Book.Wb; } }

        public IRange this[int row1, int column1, int row2, int column2]
        {
            get { return new Range(_ws, _r1 + row1, _c1 + column1, _r1 + row2, _c1 + column2); }
        }

        // A1-style address ("C3", "A1:B4", "C:C"), relative to this range.
        public IRange this[string address]
        {
            get
            {
                string[] parts = address.Split(':');
                var first = new CellReference(parts[0]);
                var last = new CellReference(parts[parts.Length - 1]);
                var v = Wb.SpreadsheetVersion;
                int r1 = first.Row < 0 ? 0 : first.Row, r2 = last.Row < 0 ? v.LastRowIndex : last.Row;
                int c1 = first.Col < 0 ? 0 : first.Col, c2 = last.Col < 0 ? v.LastColumnIndex : last.Col;
                return this[r1, c1, r2, c2];
            }
        }

        public IRange EntireColumn
        {
            get { return new Range(_ws, 0, _c1, Wb.SpreadsheetVersion.LastRowIndex, _c2); }
        }

        public IRange Columns { get { return this; } }

        public string NumberFormat
        {
            set
            {
                // Only cells that already exist in the range get the format, and cells made later
                // keep their default style; SpreadsheetGear formats the whole range, empty cells
                // included.
                short format = Wb.CreateDataFormat().GetFormat(value);
                var styles = new Dictionary<short, ICellStyle>();
                foreach (ICell cell in ExistingCells())
                    cell.CellStyle = WithFormat(cell.CellStyle, format, styles);
            }
        }

        public void AutoFit()
        {
            for (int c = _c1; c <= LastUsedColumn(); c++) Sheet.AutoSizeColumn(c);
        }

        // The first row gives the column names; the other rows the values as displayed.
        public DataTable GetDataTable(Data.GetDataFlags flags)
        {
            // The flags argument is not read. Every column is a string column holding the cells'
            // displayed text, which in SpreadsheetGear is what FormattedText asks for.
            var formatter = new DataFormatter();
            var evaluator = Wb.GetCreationHelper().CreateFormulaEvaluator();
            var dt = new DataTable();
            for (int c = _c1; c <= _c2; c++)
            {
                string name = formatter.FormatCellValue(Sheet.GetRow(_r1)?.GetCell(c), evaluator);
                if (name.Length == 0 || dt.Columns.Contains(name)) name = "Column" + (c - _c1 + 1);
                dt.Columns.Add(name, typeof(string));
            }
            for (int r = _r1 + 1; r <= _r2; r++)
            {
                DataRow dr = dt.NewRow();
                IRow row = Sheet.GetRow(r);
                for (int c = _c1; row != null && c <= _c2; c++)
                {
                    ICell cell = row.GetCell(c);
                    if (cell != null) dr[c - _c1] = formatter.FormatCellValue(cell, evaluator);
                }
                dt.Rows.Add(dr);
            }
            return dt;
        }

        // Writes the table from the top left cell down, column names first unless NoColumnHeaders.
        // InsertCells moves the rows below this range down when the table needs more rows than it has.
        public void CopyFromDataTable(DataTable dataTable, Data.SetDataFlags flags)
        {
            bool headers = (flags & Data.SetDataFlags.NoColumnHeaders) == 0;
            int rows = dataTable.Rows.Count + (headers ? 1 : 0);
            int extra = rows - (_r2 - _r1 + 1);
            if ((flags & Data.SetDataFlags.InsertCells) != 0 && extra > 0 && Sheet.LastRowNum > _r2)
                Sheet.ShiftRows(_r2 + 1, Sheet.LastRowNum, extra);

            int r = _r1;
            if (headers)
            {
                for (int c = 0; c < dataTable.Columns.Count; c++)
                    Cell(r, _c1 + c).SetCellValue(dataTable.Columns[c].ColumnName);
                r++;
            }
            var dateStyles = new Dictionary<short, ICellStyle>();
            short dateFormat = Wb.CreateDataFormat().GetFormat("dd/mm/yyyy hh:mm:ss");
            foreach (DataRow dr in dataTable.Rows)
            {
                for (int c = 0; c < dataTable.Columns.Count; c++)
                {
                    object value = dr[c];
                    ICell cell = Cell(r, _c1 + c);
                    if (value == DBNull.Value) cell.SetBlank();
                    else if (value is bool) cell.SetCellValue((bool)value);
                    else if (value is DateTime)
                    {
                        cell.SetCellValue((DateTime)value);
                        cell.CellStyle = WithFormat(cell.CellStyle, dateFormat, dateStyles);
                    }
                    else if (value is byte || value is short || value is int || value is long
                             || value is float || value is double || value is decimal)
                        cell.SetCellValue(Convert.ToDouble(value));
                    else cell.SetCellValue(value.ToString());
                }
                r++;
            }
        }

        private ICell Cell(int r, int c)
        {
            IRow row = Sheet.GetRow(r) ?? Sheet.CreateRow(r);
            return row.GetCell(c) ?? row.CreateCell(c);
        }

        private IEnumerable<ICell> ExistingCells()
        {
            for (int r = Math.Max(_r1, Sheet.FirstRowNum); r <= Math.Min(_r2, Sheet.LastRowNum); r++)
            {
                IRow row = Sheet.GetRow(r);
                if (row == null) continue;
                for (int c = _c1; c <= _c2 && c < row.LastCellNum; c++)
                {
                    ICell cell = row.GetCell(c);
                    if (cell != null) yield return cell;
                }
            }
        }

        // The last column of this range that holds a cell, so whole-sheet ranges stay cheap.
        private int LastUsedColumn()
        {
            int last = _c1 - 1;
            foreach (ICell cell in ExistingCells()) last = Math.Max(last, cell.ColumnIndex);
            return Math.Min(last, _c2);
        }

        // A copy of the style with the number format, one copy per original style.
        private ICellStyle WithFormat(ICellStyle style, short format, Dictionary<short, ICellStyle> copies)
        {
            ICellStyle copy;
            if (!copies.TryGetValue(style.Index, out copy))
            {
                copy = Wb.CreateCellStyle();
                copy.CloneStyleFrom(style);
                copy.DataFormat = format;
                copies[style.Index] = copy;
            }
            return copy;
        }
    }
}

namespace SpreadsheetGear.Data
{
    public enum GetDataFlags { FormattedText }

    [Flags]
    public enum SetDataFlags { InsertCells = 1, NoColumnHeaders = 2 }
}
