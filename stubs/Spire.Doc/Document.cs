// Stand-in for Spire.Doc's Document, Section and HeaderFooter (a commercial Word library that is not to be had
// here): only the members clsJFLtoIceDOCX calls. The work on .docx files is handed on to DocumentFormat.OpenXml.
// A section is the run of body elements ended by a section break (w:sectPr), as in Word.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Spire.Doc.Collections;
using Spire.Doc.Documents;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Spire.Doc
{
    public class Document : System.IDisposable
    {
        WordprocessingDocument _pkg;
        uint _lastPicId;

        public Document()
        {
            Open(null);
        }

        internal MainDocumentPart Main => _pkg.MainDocumentPart;
        internal W.Body WBody => Main.Document.Body;

        public void LoadFromFile(string fileName)
        {
            Open(File.ReadAllBytes(fileName));
        }

        void Open(byte[] bytes)
        {
            _pkg?.Dispose();
            var ms = new MemoryStream();
            if (bytes == null)
            {
                _pkg = WordprocessingDocument.Create(ms, WordprocessingDocumentType.Document);
                _pkg.AddMainDocumentPart().Document = new W.Document(new W.Body());
            }
            else
            {
                ms.Write(bytes, 0, bytes.Length);
                _pkg = WordprocessingDocument.Open(ms, true);
            }
            if (!WBody.Elements<W.SectionProperties>().Any()) WBody.AppendChild(new W.SectionProperties());
            _lastPicId = Main.Document.Descendants<DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties>()
                .Select(d => d.Id?.Value ?? 0U).DefaultIfEmpty(0U).Max();
        }

        internal uint NextPictureId() => ++_lastPicId;

        /// <summary>Every section break of the body in order; the last is the body's own w:sectPr.</summary>
        internal List<W.SectionProperties> Breaks() =>
            WBody.Elements<W.Paragraph>().Select(p => p.ParagraphProperties?.SectionProperties).Where(s => s != null)
                .Concat(WBody.Elements<W.SectionProperties>()).ToList();

        /// <summary>The body element a break belongs to: its paragraph, or itself for the last section.</summary>
        internal static OpenXmlElement Holder(W.SectionProperties s) => s.Parent is W.Body ? (OpenXmlElement)s : s.Parent.Parent;

        internal List<OpenXmlElement> SectionElements(W.SectionProperties s)
        {
            var breaks = Breaks();
            int i = breaks.IndexOf(s);
            OpenXmlElement start = i > 0 ? Holder(breaks[i - 1]) : null, end = Holder(s);
            var list = new List<OpenXmlElement>();
            bool on = start == null;
            foreach (var e in WBody.ChildElements)
            {
                if (!on) { on = e == start; continue; }
                if (e is W.SectionProperties) break;
                if (e == end) { if (!IsBareBreak(e)) list.Add(e); break; }
                list.Add(e);
            }
            return list;
        }

        /// <summary>A paragraph holding nothing but a section break: Spire's sections have no such paragraph.</summary>
        internal static bool IsBareBreak(OpenXmlElement e) =>
            e is W.Paragraph p && p.ParagraphProperties?.SectionProperties != null && p.ChildElements.Count == 1;

        /// <summary>Removes a body element; a paragraph that ends a section keeps the break and loses its content.</summary>
        internal static void RemoveElement(OpenXmlElement e)
        {
            if (e is W.Paragraph p && p.ParagraphProperties?.SectionProperties != null)
                p.ChildElements.Where(c => !(c is W.ParagraphProperties)).ToList().ForEach(c => c.Remove());
            else
                e.Remove();
        }

        public SectionCollection Sections => new SectionCollection(Breaks().Select(s => new Section(s, this)));

        public TextBoxCollection TextBoxes => new TextBoxCollection(
            WBody.Descendants<W.TextBoxContent>().Select(t => new Fields.TextBox(new Body(t, this, Main))));

        internal void RemoveSection(W.SectionProperties s)
        {
            var breaks = Breaks();
            int i = breaks.IndexOf(s);
            bool last = s.Parent is W.Body;
            var holder = Holder(s);
            foreach (var e in SectionElements(s)) e.Remove();
            if (!last && holder.Parent != null) holder.Remove();
            if (!last || i == 0) return;
            // the last section goes: the section before it becomes the last one
            var prev = breaks[i - 1];
            var prevHolder = Holder(prev);
            bool bare = IsBareBreak(prevHolder);
            prev.Remove();
            if (bare) prevHolder.Remove();
            s.InsertBeforeSelf(prev);
            s.Remove();
        }

        public Section AddSection()
        {
            var last = WBody.Elements<W.SectionProperties>().Last();
            last.InsertBeforeSelf(new W.Paragraph(new W.ParagraphProperties(last.CloneNode(true))));
            return new Section(last, this);
        }

        /// <summary>Appends every section of the other document as new sections, with the pictures, links,
        /// headers and styles they use.</summary>
        public void ImportContent(Document doc)
        {
            CopyStyles(doc);
            foreach (var src in doc.Breaks())
            {
                var breaks = Breaks();
                bool emptyDoc = breaks.Count == 1 && SectionElements(breaks[0]).Count == 0;
                var target = emptyDoc ? breaks[0] : AddSection().El as W.SectionProperties;
                foreach (var e in doc.SectionElements(src))
                {
                    var c = e.CloneNode(true);
                    c.Descendants<W.SectionProperties>().ToList().ForEach(x => x.Remove());
                    CopyRelations(c, doc.Main, Main);
                    foreach (var pic in c.Descendants<DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties>()) pic.Id = NextPictureId();
                    target.InsertBeforeSelf(c);
                }
                var props = (W.SectionProperties)src.CloneNode(true);
                CopyRelations(props, doc.Main, Main);
                target.InsertBeforeSelf(props);
                target.Remove();
            }
        }

        void CopyStyles(Document doc)
        {
            var from = doc.Main.StyleDefinitionsPart?.Styles;
            if (from == null) return;
            var part = Main.StyleDefinitionsPart ?? Main.AddNewPart<StyleDefinitionsPart>();
            if (part.Styles == null) part.Styles = new W.Styles();
            var have = new HashSet<string>(part.Styles.Elements<W.Style>().Select(s => s.StyleId?.Value));
            foreach (var s in from.Elements<W.Style>().Where(s => !have.Contains(s.StyleId?.Value)))
                part.Styles.AppendChild(s.CloneNode(true));
        }

        const string RelNs = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";

        /// <summary>Re-points the relationship ids (pictures, hyperlinks, headers) of a copied element at copies
        /// of their targets in this document.</summary>
        internal static void CopyRelations(OpenXmlElement copy, OpenXmlPart from, OpenXmlPart to)
        {
            foreach (var e in new[] { copy }.Concat(copy.Descendants()))
                foreach (var a in e.GetAttributes().Where(a => a.NamespaceUri == RelNs))
                {
                    string id = null;
                    var part = from.Parts.Where(p => p.RelationshipId == a.Value).Select(p => p.OpenXmlPart).FirstOrDefault();
                    if (part != null) id = to.GetIdOfPart(to.AddPart(part));
                    var link = from.HyperlinkRelationships.FirstOrDefault(h => h.Id == a.Value);
                    if (link != null) id = to.AddHyperlinkRelationship(link.Uri, link.IsExternal).Id;
                    var ext = from.ExternalRelationships.FirstOrDefault(x => x.Id == a.Value);
                    if (ext != null) id = to.AddExternalRelationship(ext.RelationshipType, ext.Uri).Id;
                    if (id != null) e.SetAttribute(new OpenXmlAttribute(a.Prefix, a.LocalName, RelNs, id));
                }
        }

        public void SaveToFile(string fileName)
        {
            // Word wants a paragraph in every table cell (rows added here start with none)
            var roots = new OpenXmlElement[] { Main.Document }.Concat(Main.HeaderParts.Select(h => (OpenXmlElement)h.Header))
                .Concat(Main.FooterParts.Select(f => (OpenXmlElement)f.Footer));
            foreach (var cell in roots.SelectMany(r => r.Descendants<W.TableCell>()))
                if (!cell.Elements<W.Paragraph>().Any() && !cell.Elements<W.Table>().Any()) cell.AppendChild(new W.Paragraph());
            _pkg.Save();
            using (_pkg.Clone(fileName, true)) { }
        }

        public void Close()
        {
            _pkg?.Dispose();
            _pkg = null;
        }

        public void Dispose() => Close();
    }

    public class Section : DocumentObject
    {
        internal Section(W.SectionProperties breakProps, Document doc) : base(breakProps, doc, doc.Main) { }

        public Body Body => new SectionBody(this);
        public ParagraphCollection Paragraphs => Body.Paragraphs;
        public TableCollection Tables => Body.Tables;
        public Paragraph AddParagraph() => Body.AddParagraph();

        public HeadersFooters HeadersFooters => new HeadersFooters(
            El.Elements<W.HeaderFooterReferenceType>().Select(r => Doc.Main.GetPartById(r.Id))
                .Select(p => new HeaderFooter(p.RootElement, Doc, p)));
    }

    /// <summary>The body of a section: the elements up to its break; new paragraphs go before the break.</summary>
    class SectionBody : Body
    {
        internal SectionBody(Section s) : base(s.El, s.Doc, s.Part) { }
        internal override IEnumerable<OpenXmlElement> Children => Doc.SectionElements((W.SectionProperties)El);
        internal override void Add(OpenXmlElement e) => Document.Holder((W.SectionProperties)El).InsertBeforeSelf(e);
    }

    public class HeaderFooter : Body
    {
        internal HeaderFooter(OpenXmlElement root, Document doc, OpenXmlPart part) : base(root, doc, part) { }
    }

    public class HeadersFooters : DocList<HeaderFooter>
    {
        internal HeadersFooters(IEnumerable<HeaderFooter> items) : base(items) { }
    }
}
