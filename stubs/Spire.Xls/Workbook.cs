// Stand-in for Spire.Xls (e-iceblue's commercial spreadsheet library), which is not to be had here.
// It holds only the members the product calls (Workbook, the worksheets collection and the enums) and
// hands the work on to NPOI, which reads and writes .xlsx (XSSF) and .xls (HSSF).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using Spire.Xls.Collections;

namespace Spire.Xls
{
    public enum ExcelVersion { Version2013 }
    public enum FileFormat { Version2010 }
    public enum HyperLinkType { Url }
    public enum IgnoreErrorType { All }
    public enum ExcelColors { Black }

    public class Workbook
    {
        internal IWorkbook Book;
        internal readonly List<ExcelComment> Comments = new List<ExcelComment>();
        readonly Dictionary<ISheet, Worksheet> _sheets = new Dictionary<ISheet, Worksheet>();
        readonly Dictionary<string, ICellStyle> _styles = new Dictionary<string, ICellStyle>();
        readonly Dictionary<string, IFont> _fonts = new Dictionary<string, IFont>();

        /// <summary>A new workbook has no sheets (every caller clears the sheets of a new one or loads a file).</summary>
        public Workbook()
        {
            Book = new XSSFWorkbook();
            Worksheets = new WorksheetsCollection(this);
        }

        public WorksheetsCollection Worksheets { get; }

        /// <summary>Reads .xlsx or .xls (told apart by content); the file is not held open.</summary>
        public void LoadFromFile(string fileName)
        {
            Book = WorkbookFactory.Create(new MemoryStream(File.ReadAllBytes(fileName)));
            _sheets.Clear(); _styles.Clear(); _fonts.Clear(); Comments.Clear();
        }

        // Both versions ask for the Office Open XML workbook format (.xlsx). A workbook read from .xls is
        // written in the .xls format still, because NPOI cannot turn one format into the other.
        public void SaveToFile(string fileName, ExcelVersion version) => Save(fileName);
        public void SaveToFile(string fileName, FileFormat fileFormat) => Save(fileName);

        public ExcelFont CreateFont() => new ExcelFont(null);

        void Save(string fileName)
        {
            foreach (ExcelComment c in Comments) c.Write();
            Comments.Clear();
            foreach (Worksheet ws in Worksheets) ws.Sheet.ForceFormulaRecalculation = true;
            if (Book is XSSFWorkbook x) x.WorkbookType = XSSFWorkbookType.XLSX; // a macro workbook (.xlsm) is saved as .xlsx
            using (FileStream fs = File.Create(fileName)) Book.Write(fs);
        }

        internal Worksheet Sheet(ISheet sheet)
        {
            if (!_sheets.TryGetValue(sheet, out Worksheet ws)) _sheets[sheet] = ws = new Worksheet(this, sheet);
            return ws;
        }

        internal bool IsXlsx => Book is XSSFWorkbook;

        /// <summary>A copy of a cell style with one change, made once per style and change.</summary>
        internal ICellStyle DerivedStyle(ICellStyle from, string change, Action<ICellStyle> apply)
        {
            string key = from.Index + "|" + change;
            if (!_styles.TryGetValue(key, out ICellStyle st))
            {
                st = Book.CreateCellStyle();
                st.CloneStyleFrom(from);
                apply(st);
                _styles[key] = st;
            }
            return st;
        }

        /// <summary>A copy of a font with one change, made once per font and change.</summary>
        internal IFont DerivedFont(IFont from, string change, Action<IFont> apply)
        {
            string key = from.Index + "|" + change;
            if (!_fonts.TryGetValue(key, out IFont f))
            {
                f = Book.CreateFont();
                f.FontName = from.FontName;
                f.FontHeight = from.FontHeight;
                f.IsBold = from.IsBold;
                f.IsItalic = from.IsItalic;
                f.IsStrikeout = from.IsStrikeout;
                f.Underline = from.Underline;
                f.TypeOffset = from.TypeOffset;
                f.Color = from.Color;
                if (from is XSSFFont xf && xf.GetXSSFColor() != null) ((XSSFFont)f).SetColor(xf.GetXSSFColor());
                apply(f);
                _fonts[key] = f;
            }
            return f;
        }

        internal static Color ToColor(byte[] rgb)
        {
            if (rgb == null || rgb.Length < 3) return Color.Empty;
            int o = rgb.Length - 3; // ARGB arrays carry alpha first
            return Color.FromArgb(255, rgb[o], rgb[o + 1], rgb[o + 2]);
        }

        /// <summary>The .xls palette index of a colour, added to the palette when it is not there.</summary>
        internal short PaletteIndex(Color c)
        {
            HSSFPalette pal = ((HSSFWorkbook)Book).GetCustomPalette();
            return (pal.FindColor(c.R, c.G, c.B) ?? pal.AddColor(c.R, c.G, c.B)).Indexed;
        }

        internal Color FontColor(IFont f)
        {
            if (f is XSSFFont xf) return ToColor(xf.GetXSSFColor()?.RGB);
            return ToColor(((HSSFFont)f).GetHSSFColor((HSSFWorkbook)Book)?.RGB);
        }

        internal void SetFontColor(IFont f, Color c)
        {
            if (f is XSSFFont xf) xf.SetColor(new XSSFColor(new[] { c.R, c.G, c.B }));
            else f.Color = PaletteIndex(c);
        }
    }
}

namespace Spire.Xls.Collections
{
    public class WorksheetsCollection : IEnumerable<Worksheet>
    {
        readonly Workbook _owner;
        internal WorksheetsCollection(Workbook owner) { _owner = owner; }

        public int Count => _owner.Book.NumberOfSheets;
        public Worksheet this[int index] => _owner.Sheet(_owner.Book.GetSheetAt(index));
        public Worksheet Add(string name) => _owner.Sheet(_owner.Book.CreateSheet(name));

        public void Clear()
        {
            while (_owner.Book.NumberOfSheets > 0) _owner.Book.RemoveSheetAt(0);
        }

        public IEnumerator<Worksheet> GetEnumerator()
        {
            for (int i = 0; i < Count; i++) yield return this[i];
        }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
