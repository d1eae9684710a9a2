// Stands in for the Excel host program reached through Microsoft.Office.Interop.Excel, with the members that
// 014_WindowsApplication1 calls. There is no COM and no Excel: `New Application` makes this class, and the
// workbook is read with EPPlus. Values come back as Excel gives them: a 1-based Object(,) for a range of
// more than one cell, the cell value for one cell, Nothing for an empty sheet.
using System;
using System.IO;
using OfficeOpenXml;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlRangeValueDataType
    {
        xlRangeValueDefault = 10
    }

    public class Application
    {
        public Workbooks Workbooks { get; } = new Workbooks();
    }

    public class Workbooks
    {
        public Workbook Open(string Filename)
        {
            // Read through a FileStream, which follows Mono's MONO_IOMAP path mapping (FileInfo.Exists does not).
            using (FileStream stream = File.OpenRead(Filename))
                return new Workbook(new ExcelPackage(stream));
        }
    }

    public class Workbook
    {
        private readonly ExcelPackage package;

        internal Workbook(ExcelPackage package)
        {
            this.package = package;
            Sheets = new Sheets(package.Workbook);
        }

        public Sheets Sheets { get; }

        public void Close()
        {
            package.Dispose();
        }
    }

    public class Sheets
    {
        private readonly ExcelWorkbook workbook;

        internal Sheets(ExcelWorkbook workbook)
        {
            this.workbook = workbook;
        }

        // Index is 1-based, as in Excel.
        public object this[object Index]
        {
            get
            {
                return new Worksheet(workbook.Worksheets[Convert.ToInt32(Index)]);
            }
        }
    }

    public class Worksheet
    {
        private readonly ExcelWorksheet sheet;

        internal Worksheet(ExcelWorksheet sheet)
        {
            this.sheet = sheet;
        }

        public Range UsedRange
        {
            get { return new Range(sheet); }
        }
    }

    public class Range
    {
        private readonly ExcelWorksheet sheet;

        internal Range(ExcelWorksheet sheet)
        {
            this.sheet = sheet;
        }

        public object Value(object RangeValueDataType = null)
        {
            ExcelAddressBase used = sheet.Dimension;
            if (used == null)
                return null;
            int rows = used.End.Row - used.Start.Row + 1, cols = used.End.Column - used.Start.Column + 1;
            if (rows == 1 && cols == 1)
                return sheet.Cells[used.Start.Row, used.Start.Column].Value;
            Array values = Array.CreateInstance(typeof(object), new[] { rows, cols }, new[] { 1, 1 });
            for (int r = 1; r <= rows; r++)
                for (int c = 1; c <= cols; c++)
                    values.SetValue(sheet.Cells[used.Start.Row + r - 1, used.Start.Column + c - 1].Value, r, c);
            return values;
        }
    }
}
