// Stand-in for Spire.Xls (e-iceblue's commercial spreadsheet library), which is not to be had here:
// cell ranges with their text, values, styles, comments, data validation and formulas, only the
// members the product calls, handed on to NPOI. Members that read or write one cell use the range's
// top left cell.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;

namespace Spire.Xls
{
    public class CellRange
    {
        internal readonly Worksheet Sheet;
        internal readonly int Row, Column, LastRow, LastColumn;

        internal CellRange(Worksheet sheet, int row, int column, int lastRow, int lastColumn)
        {
            Sheet = sheet; Row = row; Column = column; LastRow = lastRow; LastColumn = lastColumn;
        }

        public Worksheet Worksheet => Sheet;

        internal ICell FindCell() => Sheet.Sheet.GetRow(Row - 1)?.GetCell(Column - 1);

        internal ICell Cell()
        {
            IRow r = Sheet.Sheet.GetRow(Row - 1) ?? Sheet.Sheet.CreateRow(Row - 1);
            return r.GetCell(Column - 1) ?? r.CreateCell(Column - 1);
        }

        /// <summary>The text of a text cell; Nothing for an empty cell and for numbers, which Value gives.</summary>
        public string Text
        {
            get
            {
                ICell c = FindCell();
                if (c == null) return null;
                if (c.CellType == CellType.String) return c.StringCellValue;
                if (c.CellType == CellType.Formula && c.CachedFormulaResultType == CellType.String) return c.StringCellValue;
                return null;
            }
            set => Cell().SetCellValue(value);
        }

        /// <summary>Any cell content as text ("" when empty); a number written here is stored as a number.</summary>
        public string Value
        {
            get
            {
                ICell c = FindCell();
                if (c == null) return "";
                CellType t = c.CellType == CellType.Formula ? c.CachedFormulaResultType : c.CellType;
                switch (t)
                {
                    case CellType.String: return c.StringCellValue;
                    case CellType.Numeric: return c.NumericCellValue.ToString(CultureInfo.InvariantCulture);
                    case CellType.Boolean: return c.BooleanCellValue ? "TRUE" : "FALSE";
                    default: return "";
                }
            }
            set
            {
                if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out double d)) Cell().SetCellValue(d);
                else Cell().SetCellValue(value);
            }
        }

        public CellStyleObject Style => new CellStyleObject(this);

        public bool HasFormula => FindCell()?.CellType == CellType.Formula;

        /// <summary>Works out again every formula in the range and stores its result.</summary>
        public void ReparseFormulaString()
        {
            IFormulaEvaluator ev = Sheet.Owner.Book.GetCreationHelper().CreateFormulaEvaluator();
            for (int r = Row - 1; r <= Math.Min(LastRow - 1, Sheet.Sheet.LastRowNum); r++)
            {
                IRow row = Sheet.Sheet.GetRow(r);
                if (row == null) continue;
                foreach (ICell c in row.Cells)
                {
                    if (c.ColumnIndex < Column - 1 || c.ColumnIndex > LastColumn - 1 || c.CellType != CellType.Formula) continue;
                    try { ev.EvaluateFormulaCell(c); }
                    catch (Exception) { } // a function NPOI cannot evaluate keeps its stored result
                }
            }
        }

        /// <summary>Stops Excel marking the cell (for instance a number stored as text); .xlsx only.</summary>
        public IgnoreErrorType IgnoreErrorOptions
        {
            set
            {
                if (Sheet.Sheet is XSSFSheet xs)
                    xs.AddIgnoredErrors(new CellReference(Row - 1, Column - 1), (IgnoredErrorType[])Enum.GetValues(typeof(IgnoredErrorType)));
            }
        }

        public ExcelComment AddComment()
        {
            var c = new ExcelComment(this);
            Sheet.Owner.Comments.Add(c);
            return c;
        }

        public Validation DataValidation => new Validation(this);

        internal void ChangeStyle(string change, Action<ICellStyle> apply)
        {
            ICell c = Cell();
            c.CellStyle = Sheet.Owner.DerivedStyle(c.CellStyle, change, apply);
        }

        internal ICellStyle CurrentStyle => FindCell()?.CellStyle ?? Sheet.Owner.Book.GetCellStyleAt(0);
    }

    public class CellStyleObject
    {
        internal readonly CellRange Range;
        internal CellStyleObject(CellRange range) { Range = range; }

        /// <summary>The solid fill colour; Color.Empty when the cell has no fill.</summary>
        public Color Color
        {
            get
            {
                ICellStyle st = Range.CurrentStyle;
                if (st.FillPattern != FillPattern.SolidForeground) return Color.Empty;
                if (st is XSSFCellStyle xs) return Workbook.ToColor(xs.FillForegroundXSSFColor?.RGB);
                return Workbook.ToColor(st.FillForegroundColorColor?.RGB);
            }
            set
            {
                Workbook owner = Range.Sheet.Owner;
                Range.ChangeStyle("fill" + value.ToArgb(), st =>
                {
                    if (st is XSSFCellStyle xs) xs.SetFillForegroundColor(new XSSFColor(new[] { value.R, value.G, value.B }));
                    else st.FillForegroundColor = owner.PaletteIndex(value);
                    st.FillPattern = FillPattern.SolidForeground;
                });
            }
        }

        public ExcelFont Font => new ExcelFont(Range);
    }

    /// <summary>A cell's font (changes go to that cell), or a free font made by Workbook.CreateFont.</summary>
    public class ExcelFont
    {
        readonly CellRange _range;
        bool _bold;
        Color _color = Color.Black;
        internal ExcelFont(CellRange range) { _range = range; }

        void Change(string change, Action<IFont> apply)
        {
            Workbook owner = _range.Sheet.Owner;
            _range.ChangeStyle("font" + change, st => st.SetFont(owner.DerivedFont(st.GetFont(owner.Book), change, apply)));
        }

        public bool IsBold
        {
            set { if (_range == null) _bold = value; else Change("bold" + value, f => f.IsBold = value); }
        }

        /// <summary>The colour of a cell's font.</summary>
        public Color Color
        {
            get => _range.Sheet.Owner.FontColor(_range.CurrentStyle.GetFont(_range.Sheet.Owner.Book));
            set => Change("color" + value.ToArgb(), f => _range.Sheet.Owner.SetFontColor(f, value));
        }

        public string FontName { get; set; } = "Calibri";

        public ExcelColors KnownColor { set => _color = Color.Black; }

        internal IFont Make(Workbook owner)
        {
            IFont f = owner.Book.CreateFont();
            f.FontName = FontName;
            f.IsBold = _bold;
            owner.SetFontColor(f, _color);
            return f;
        }
    }

    /// <summary>A cell comment; it is written into the sheet when the workbook is saved, replacing any earlier one.</summary>
    public class ExcelComment
    {
        readonly CellRange _range;
        internal ExcelComment(CellRange range) { _range = range; }

        public string Text { get; set; } = "";
        /// <summary>Box size in pixels.</summary>
        public int Width { get; set; } = 128;
        public int Height { get; set; } = 80;
        public RichText RichText { get; } = new RichText();

        internal void Write()
        {
            Workbook owner = _range.Sheet.Owner;
            ICreationHelper helper = owner.Book.GetCreationHelper();
            ICell cell = _range.Cell();
            cell.RemoveCellComment();
            IClientAnchor a = helper.CreateClientAnchor();
            a.Col1 = _range.Column;
            a.Row1 = _range.Row - 1;
            a.Col2 = a.Col1 + (int)Math.Ceiling(Width / 64.0);
            a.Row2 = a.Row1 + (int)Math.Ceiling(Height / 20.0);
            IComment comment = _range.Sheet.Drawing.CreateCellComment(a);
            IRichTextString text = helper.CreateRichTextString(Text);
            foreach (var part in RichText.Fonts) text.ApplyFont(part.Item1, part.Item2, part.Item3.Make(owner));
            comment.String = text;
            cell.CellComment = comment;
        }
    }

    public class RichText
    {
        internal readonly List<Tuple<int, int, ExcelFont>> Fonts = new List<Tuple<int, int, ExcelFont>>();

        /// <summary>Gives the characters from start up to (not including) end the font.</summary>
        public void SetFont(int start, int end, ExcelFont font) => Fonts.Add(Tuple.Create(start, end, font));
    }

    /// <summary>Data validation of a range: a drop-down list taken from the cells of DataRange (on the same sheet).</summary>
    public class Validation
    {
        readonly CellRange _target;
        internal Validation(CellRange target) { _target = target; }

        public CellRange DataRange
        {
            set
            {
                ISheet sheet = _target.Sheet.Sheet;
                string source = new CellRangeAddress(value.Row - 1, value.LastRow - 1, value.Column - 1, value.LastColumn - 1)
                    .FormatAsString(null, true);
                IDataValidationHelper helper = sheet.GetDataValidationHelper();
                IDataValidationConstraint list = helper.CreateFormulaListConstraint(source);
                sheet.AddValidationData(helper.CreateValidation(list,
                    new CellRangeAddressList(_target.Row - 1, _target.LastRow - 1, _target.Column - 1, _target.LastColumn - 1)));
            }
        }
    }
}
