// Stand-in for Crystal Reports' ReportDocument (not served here). It is no report engine: it writes
// the title of the report file and then every table of the data source, row by row as
// "column: value" lines, into a plain PDF through PDFsharp. Hidden columns (the relation keys that
// DataSet.ReadXml adds) and binary ones (the logo) are left out.
// Report file format: a text file (UTF-8), for example cfdi.rpt; its first non-empty line is the
// report's title, and the rest is ignored.
using System;
using System.Data;
using System.IO;
using System.Linq;
using CrystalDecisions.Shared;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportDocument : IDisposable
    {
        private const double Margin = 40;
        private string _title;
        private DataSet _data;

        static ReportDocument()
        {
            // PDFsharp finds no system fonts on Linux; this resolver serves the fonts in its own package.
            GlobalFontSettings.FontResolver = new PdfSharp.Snippets.Font.FailsafeFontResolver();
        }

        public void Load(string filename)
        {
            _title = File.ReadAllLines(filename).Select(l => l.Trim()).FirstOrDefault(l => l.Length > 0) ?? string.Empty;
        }

        public void SetDataSource(DataSet dataSet) { _data = dataSet; }

        public Stream ExportToStream(ExportFormatType formatType)
        {
            var ms = new MemoryStream();
            Render().Save(ms, false);
            ms.Position = 0;
            return ms;
        }

        public void ExportToDisk(ExportFormatType formatType, string fileName)
        {
            Render().Save(fileName);
        }

        public void Close()
        {
            _title = null;
            _data = null;
        }

        public void Dispose() { Close(); }

        private PdfDocument Render()
        {
            if (_title == null) throw new InvalidOperationException("No report is loaded.");
            var doc = new PdfDocument();
            doc.Info.Title = _title;
            var page = new Page(doc);
            page.Write(_title, new XFont("Arial", 14, XFontStyleEx.Bold));
            var heading = new XFont("Arial", 11, XFontStyleEx.Bold);
            var text = new XFont("Arial", 8);
            foreach (DataTable table in _data == null ? new DataTable[0] : _data.Tables.Cast<DataTable>())
            {
                page.Write(table.TableName, heading);
                var columns = table.Columns.Cast<DataColumn>()
                    .Where(c => c.ColumnMapping != MappingType.Hidden && c.DataType != typeof(byte[])).ToList();
                foreach (DataRow row in table.Rows)
                {
                    foreach (DataColumn column in columns)
                        page.Write(column.ColumnName + ": " + row[column], text);
                    page.Write(string.Empty, text);
                }
            }
            page.Dispose();
            return doc;
        }

        // Writes lines top down, cut every so many characters as wide as "W" fit the width, starting new pages as needed.
        private sealed class Page : IDisposable
        {
            private readonly PdfDocument _doc;
            private XGraphics _g;
            private double _y;

            public Page(PdfDocument doc) { _doc = doc; NewPage(); }

            public void Write(string text, XFont font)
            {
                int chars = Math.Max(1, (int)((_g.PageSize.Width - 2 * Margin) / _g.MeasureString("W", font).Width));
                double height = font.GetHeight() * 1.2;
                for (int start = 0; start == 0 || start < text.Length; start += chars)
                {
                    if (_y + height > _g.PageSize.Height - Margin) NewPage();
                    _g.DrawString(text.Substring(start, Math.Min(chars, text.Length - start)), font, XBrushes.Black, Margin, _y, XStringFormats.TopLeft);
                    _y += height;
                }
            }

            private void NewPage()
            {
                _g?.Dispose();
                _g = XGraphics.FromPdfPage(_doc.AddPage());
                _y = Margin;
            }

            public void Dispose() { _g.Dispose(); }
        }
    }
}
