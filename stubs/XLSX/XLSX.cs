// Stand-in for the XLSX writer library (Workbook, Worksheet, Zip) that Finanzmanager.Excel.Converter
// uses; that library is not served. Only the members Finanzmanager.Excel.Converter calls; the work is handed on to ClosedXML.
using System;
using System.Collections.Generic;
using System.IO;
using ClosedXML.Excel;

namespace XLSX
{
    /// <summary>A workbook that is written to an .xlsx file by Save.</summary>
    public sealed class Workbook : IDisposable
    {
        private readonly XLWorkbook mWorkbook = new XLWorkbook();

        public Workbook()
        {
            WorkSheets = new WorksheetCollection(mWorkbook);
        }

        public WorksheetCollection WorkSheets { get; }

        public void Save(string Path)
        {
            mWorkbook.SaveAs(Path);
        }

        public void Dispose()
        {
            mWorkbook.Dispose();
        }
    }

    /// <summary>The worksheets of a workbook, by name.</summary>
    public sealed class WorksheetCollection
    {
        private readonly XLWorkbook mWorkbook;
        private readonly Dictionary<string, Worksheet> mSheets = new Dictionary<string, Worksheet>();

        internal WorksheetCollection(XLWorkbook Workbook)
        {
            mWorkbook = Workbook;
        }

        public void Add(string Name)
        {
            mSheets.Add(Name, new Worksheet(mWorkbook.Worksheets.Add(Name)));
        }

        public Worksheet this[string Name] => mSheets[Name];
    }

    public sealed class Worksheet
    {
        internal Worksheet(IXLWorksheet Sheet)
        {
            CellCollection = new CellCollection(Sheet);
        }

        public CellCollection CellCollection { get; }
    }

    /// <summary>
    /// Cells by (row, column) the way Finanzmanager.Excel.Converter counts them: the row as numbered in the sheet (1 = first row),
    /// the column as an index from 0 (0 = column A), the position of a DataColumn in its table.
    /// </summary>
    public sealed class CellCollection
    {
        private readonly IXLWorksheet mSheet;

        internal CellCollection(IXLWorksheet Sheet)
        {
            mSheet = Sheet;
        }

        public Cell this[int Row, int Column] => new Cell(mSheet.Cell(Row, Column + 1));
    }

    public sealed class Cell
    {
        private readonly IXLCell mCell;

        internal Cell(IXLCell Cell)
        {
            mCell = Cell;
        }

        /// <summary>Strings stay text, DBNull leaves the cell empty, numbers and dates keep their type.</summary>
        public object Value
        {
            set
            {
                switch (value)
                {
                    case null:
                    case DBNull _:
                        mCell.Clear(XLClearOptions.Contents);
                        break;
                    case string lText:
                        mCell.SetValue(lText);
                        break;
                    default:
                        mCell.Value = value;
                        break;
                }
            }
        }
    }

    /// <summary>Packs a small workbook in memory to find out whether .xlsx files can be written here.</summary>
    public sealed class Zip
    {
        public bool CanCreateXLSX
        {
            get
            {
                try
                {
                    using (var lWorkbook = new XLWorkbook())
                    using (var lStream = new MemoryStream())
                    {
                        lWorkbook.Worksheets.Add("Test");
                        lWorkbook.SaveAs(lStream);
                        return lStream.Length > 0;
                    }
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }
    }
}
