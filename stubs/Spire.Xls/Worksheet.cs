// Stand-in for Spire.Xls (e-iceblue's commercial spreadsheet library), which is not to be had here:
// the worksheet with its hyperlinks and pictures collections, only the members the product calls,
// handed on to NPOI. Rows and columns are numbered from 1, as in Spire.Xls.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using Spire.Xls.Collections;

namespace Spire.Xls
{
    public class Worksheet
    {
        internal readonly Workbook Owner;
        internal readonly ISheet Sheet;

        internal Worksheet(Workbook owner, ISheet sheet)
        {
            Owner = owner;
            Sheet = sheet;
            HyperLinks = new HyperLinksCollection();
            Pictures = new PicturesCollection(this);
        }

        public string Name => Sheet.SheetName;
        /// <summary>The sheet's position in the workbook, from 0.</summary>
        public int Index => Owner.Book.GetSheetIndex(Sheet);
        public Workbook Workbook => Owner;
        public HyperLinksCollection HyperLinks { get; }
        public PicturesCollection Pictures { get; }

        /// <summary>The last row holding anything, from 1; 0 for an empty sheet.</summary>
        public int LastRow => Sheet.PhysicalNumberOfRows == 0 ? 0 : Sheet.LastRowNum + 1;

        /// <summary>The last column holding anything in any row, from 1; 0 for an empty sheet.</summary>
        internal int LastColumn
        {
            get
            {
                int last = 0;
                for (int r = Sheet.FirstRowNum; r <= Sheet.LastRowNum; r++)
                {
                    IRow row = Sheet.GetRow(r);
                    if (row != null && row.LastCellNum > last) last = row.LastCellNum;
                }
                return last;
            }
        }

        public CellRange Range(int row, int column) => new CellRange(this, row, column, row, column);
        public CellRange Range(int row, int column, int lastRow, int lastColumn) => new CellRange(this, row, column, lastRow, lastColumn);

        public CellRange Range(string address)
        {
            CellRangeAddress a = CellRangeAddress.ValueOf(address);
            return new CellRange(this, a.FirstRow + 1, a.FirstColumn + 1, a.LastRow + 1, a.LastColumn + 1);
        }

        /// <summary>One range per row of the used area.</summary>
        public CellRange[] Rows
        {
            get
            {
                int cols = LastColumn;
                return Enumerable.Range(1, LastRow).Select(r => Range(r, 1, r, Math.Max(cols, 1))).ToArray();
            }
        }

        /// <summary>One range per column of the used area.</summary>
        public CellRange[] Columns
        {
            get
            {
                int rows = LastRow;
                return Enumerable.Range(1, LastColumn).Select(c => Range(1, c, Math.Max(rows, 1), c)).ToArray();
            }
        }

        /// <summary>Every cell that holds something.</summary>
        public CellRange[] Cells =>
            Enumerable.Range(Sheet.FirstRowNum, Math.Max(0, Sheet.LastRowNum - Sheet.FirstRowNum + 1))
                .Select(r => Sheet.GetRow(r)).Where(row => row != null)
                .SelectMany(row => row.Cells).Select(c => Range(c.RowIndex + 1, c.ColumnIndex + 1)).ToArray();

        public void AutoFitColumn(int column) => Sheet.AutoSizeColumn(column - 1);

        /// <summary>Moves the cells of this column and those right of it one column to the right (.xlsx,
        /// which every new Workbook is).</summary>
        public void InsertColumn(int column)
        {
            int last = LastColumn;
            if (last >= column) ((NPOI.XSSF.UserModel.XSSFSheet)Sheet).ShiftColumns(column - 1, last - 1, 1);
        }

        /// <summary>Row height in points.</summary>
        public double GetRowHeight(int row) => Sheet.GetRow(row - 1)?.HeightInPoints ?? Sheet.DefaultRowHeightInPoints;

        public void SetRowHeight(int row, double height) =>
            (Sheet.GetRow(row - 1) ?? Sheet.CreateRow(row - 1)).HeightInPoints = (float)height;

        internal IDrawing Drawing => Sheet.DrawingPatriarch ?? Sheet.CreateDrawingPatriarch();
    }

    public class HyperLink
    {
        readonly CellRange _range;
        IHyperlink _link;
        internal HyperLink(CellRange range) { _range = range; }

        /// <summary>The text shown in the cell.</summary>
        public string TextToDisplay { set => _range.Text = value; }

        public HyperLinkType Type { get; set; }

        public string Address
        {
            set
            {
                if (_link == null)
                {
                    _link = _range.Sheet.Owner.Book.GetCreationHelper().CreateHyperlink(NPOI.SS.UserModel.HyperlinkType.Url);
                    _link.Address = value;
                    _range.Cell().Hyperlink = _link;
                }
                else _link.Address = value;
            }
        }
    }

    /// <summary>A picture placed at a cell; the offsets move it right and down within that cell, in pixels.</summary>
    public class ExcelPicture
    {
        readonly Worksheet _sheet;
        readonly IPicture _picture;
        int _left, _top;

        internal ExcelPicture(Worksheet sheet, IPicture picture)
        {
            _sheet = sheet;
            _picture = picture;
        }

        public int LeftColumnOffset { set { _left = value; Place(); } }
        public int TopRowOffset { set { _top = value; Place(); } }

        void Place()
        {
            IClientAnchor a = _picture.ClientAnchor;
            if (_sheet.Owner.IsXlsx)
            {
                a.Dx1 = _left * NPOI.Util.Units.EMU_PER_PIXEL;
                a.Dy1 = _top * NPOI.Util.Units.EMU_PER_PIXEL;
            }
            else
            {
                // .xls anchors count in 1/1024 of the column width and 1/256 of the row height
                a.Dx1 = (int)Math.Min(1023, _left * 1024.0 / _sheet.Sheet.GetColumnWidthInPixels(a.Col1));
                a.Dy1 = (int)Math.Min(255, _top * 256.0 / (_sheet.GetRowHeight(a.Row1 + 1) * 96 / 72));
            }
            _picture.Resize();
        }
    }
}

namespace Spire.Xls.Collections
{
    public class HyperLinksCollection
    {
        public HyperLink Add(CellRange range) => new HyperLink(range);
    }

    public class PicturesCollection
    {
        readonly Worksheet _sheet;
        internal PicturesCollection(Worksheet sheet) { _sheet = sheet; }

        /// <summary>Places the image at its own pixel size with its top left corner at the cell.</summary>
        public ExcelPicture Add(int topRow, int leftColumn, Image image)
        {
            byte[] png;
            using (var ms = new MemoryStream())
            {
                image.Save(ms, ImageFormat.Png);
                png = ms.ToArray();
            }
            IWorkbook book = _sheet.Owner.Book;
            int index = book.AddPicture(png, PictureType.PNG);
            IClientAnchor anchor = book.GetCreationHelper().CreateClientAnchor();
            anchor.Col1 = leftColumn - 1;
            anchor.Row1 = topRow - 1;
            anchor.AnchorType = AnchorType.MoveDontResize;
            IPicture picture = _sheet.Drawing.CreatePicture(anchor, index);
            picture.Resize();
            return new ExcelPicture(_sheet, picture);
        }
    }
}
