// Stand-in for Spire.Doc's DocumentObject, Body, Table, TableRow and TableCell (a commercial Word library that is
// not to be had here): only the members clsJFLtoIceDOCX calls, working on the document's OpenXml elements.
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Spire.Doc.Collections;
using Spire.Doc.Documents;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Spire.Doc
{
    public class DocumentObject
    {
        internal readonly OpenXmlElement El;
        internal readonly Document Doc;
        internal readonly OpenXmlPart Part;   // the part holding the element (body, header or footer)

        internal DocumentObject(OpenXmlElement el, Document doc, OpenXmlPart part)
        {
            El = el;
            Doc = doc;
            Part = part;
        }

        public Document Document => Doc;

        /// <summary>Paragraph or Table: the callers ask it of what NextSibling gives.</summary>
        public DocumentObjectType DocumentObjectType => this is Paragraph ? DocumentObjectType.Paragraph : DocumentObjectType.Table;

        /// <summary>The next paragraph or table in the same body; none after the end of a section.</summary>
        public DocumentObject NextSibling
        {
            get
            {
                if (El is W.Paragraph p && p.ParagraphProperties?.SectionProperties != null) return null;
                for (var e = El.NextSibling(); e != null && !(e is W.SectionProperties); e = e.NextSibling())
                {
                    var o = Wrap(e, Doc, Part);
                    if (o != null && !Document.IsBareBreak(e)) return o;
                }
                return null;
            }
        }

        internal static DocumentObject Wrap(OpenXmlElement e, Document doc, OpenXmlPart part) =>
            e is W.Paragraph p ? new Paragraph(p, doc, part) : e is W.Table t ? new Table(t, doc, part) : (DocumentObject)null;
    }

    /// <summary>A container of paragraphs and tables: a section's body, a table cell, a header or footer, a text box.</summary>
    public class Body : DocumentObject
    {
        internal Body(OpenXmlElement container, Document doc, OpenXmlPart part) : base(container, doc, part) { }

        internal virtual IEnumerable<OpenXmlElement> Children => El.ChildElements;
        internal virtual void Add(OpenXmlElement e) => El.AppendChild(e);

        public ParagraphCollection Paragraphs =>
            new ParagraphCollection(Children.OfType<W.Paragraph>().Select(p => new Paragraph(p, Doc, Part)));

        public TableCollection Tables => new TableCollection(Children.OfType<W.Table>().Select(t => new Table(t, Doc, Part)));

        public DocumentObjectCollection ChildObjects =>
            new DocumentObjectCollection(Children.Select(e => Wrap(e, Doc, Part)).Where(o => o != null));

        public Paragraph AddParagraph()
        {
            var p = new W.Paragraph();
            Add(p);
            return new Paragraph(p, Doc, Part);
        }
    }

    public class Table : DocumentObject
    {
        internal Table(W.Table t, Document doc, OpenXmlPart part) : base(t, doc, part) { }

        List<W.TableRow> WRows => El.Elements<W.TableRow>().ToList();

        public RowCollection Rows => new RowCollection(WRows.Select(r => new TableRow(r, Doc, Part)));

        /// <summary>Adds a row with the cell count and formatting of the last row (every caller passes True).</summary>
        public TableRow AddRow(bool isCopyFormat) => AddRow(WRows.LastOrDefault()?.Elements<W.TableCell>().Count() ?? 1);

        /// <summary>Adds a row of columnsNum cells formatted as the last row.</summary>
        public TableRow AddRow(int columnsNum)
        {
            var last = WRows.LastOrDefault();
            var lastCells = last?.Elements<W.TableCell>().ToList() ?? new List<W.TableCell>();
            var row = new W.TableRow();
            if (last?.TableRowProperties != null) row.AppendChild(last.TableRowProperties.CloneNode(true));
            for (int i = 0; i < columnsNum; i++)
            {
                var cell = new W.TableCell();
                var props = lastCells.Count > 0 ? lastCells[System.Math.Min(i, lastCells.Count - 1)].TableCellProperties : null;
                if (props != null)
                {
                    var copy = (W.TableCellProperties)props.CloneNode(true);
                    copy.VerticalMerge = null;
                    cell.AppendChild(copy);
                }
                row.AppendChild(cell);
            }
            El.AppendChild(row);
            return new TableRow(row, Doc, Part);
        }

        public void ApplyVerticalMerge(int columnIndex, int startRowIndex, int endRowIndex)
        {
            var rows = WRows;
            for (int r = startRowIndex; r <= endRowIndex; r++)
            {
                var cell = rows[r].Elements<W.TableCell>().ElementAt(columnIndex);
                var props = cell.TableCellProperties ?? cell.PrependChild(new W.TableCellProperties());
                props.VerticalMerge = new W.VerticalMerge { Val = r == startRowIndex ? W.MergedCellValues.Restart : W.MergedCellValues.Continue };
            }
        }
    }

    public class TableRow : DocumentObject
    {
        internal TableRow(W.TableRow r, Document doc, OpenXmlPart part) : base(r, doc, part) { }

        public CellCollection Cells => new CellCollection(El.Elements<W.TableCell>().Select(c => new TableCell(c, Doc, Part)));
    }

    public class TableCell : Body
    {
        internal TableCell(W.TableCell c, Document doc, OpenXmlPart part) : base(c, doc, part) { }
    }
}
