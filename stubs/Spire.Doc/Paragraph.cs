// Stand-in for Spire.Doc.Documents (Paragraph, HyperlinkType, DocumentObjectType) of Spire.Doc, a commercial Word
// library that is not to be had here: only the members clsJFLtoIceDOCX calls, working on OpenXml paragraphs.
using System;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Spire.Doc.Fields;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Spire.Doc.Documents
{
    public enum HyperlinkType { WebLink }

    public enum DocumentObjectType { Paragraph, Table }

    public class Paragraph : DocumentObject
    {
        internal Paragraph(W.Paragraph p, Document doc, OpenXmlPart part) : base(p, doc, part) { }

        /// <summary>True for what lies in this paragraph itself, not in a text box anchored in it.</summary>
        bool Own(OpenXmlElement e) => e.Ancestors<W.Paragraph>().FirstOrDefault() == El;

        static bool IsGraphic(OpenXmlElement e) =>
            e is W.Drawing || e is W.Picture || e is W.EmbeddedObject || e is AlternateContent;

        /// <summary>The paragraph's text; setting it replaces the text runs by one run with the first run's
        /// formatting (pictures and text boxes in the paragraph stay).</summary>
        public string Text
        {
            get => string.Concat(El.Descendants().Where(e => (e is W.Text || e is W.TabChar) && Own(e))
                .Select(e => e is W.Text t ? t.Text : "\t"));
            set
            {
                var runs = El.Descendants<W.Run>().Where(r => Own(r) && !r.Descendants().Any(IsGraphic)).ToList();
                var format = runs.FirstOrDefault()?.RunProperties;
                var run = new W.Run();
                if (format != null) run.AppendChild(format.CloneNode(true));
                run.AppendChild(new W.Text(value ?? "") { Space = SpaceProcessingModeValues.Preserve });
                var at = runs.Count > 0 ? runs[0].Ancestors().Concat(new[] { runs[0] }).First(a => a.Parent == El) : null;
                if (at != null) at.InsertBeforeSelf(run); else El.AppendChild(run);
                runs.ForEach(r => r.Remove());
                El.ChildElements.Where(c => c.HasChildren && !(c is W.ParagraphProperties) && !(c is W.Run) && !c.Descendants<W.Run>().Any())
                    .ToList().ForEach(c => c.Remove());   // links and fields left empty
            }
        }

        public void AppendText(string text) =>
            El.AppendChild(new W.Run(new W.Text(text) { Space = SpaceProcessingModeValues.Preserve }));

        public DocPicture AppendPicture(byte[] imageBytes)
        {
            var pic = new DocPicture(Doc, Part);
            pic.LoadImage(imageBytes);
            El.AppendChild(pic.El);
            return pic;
        }

        public void AppendHyperlink(string link, string text, HyperlinkType type) =>
            AppendLink(link, new W.Run(new W.RunProperties(new W.Color { Val = "0000FF" }, new W.Underline { Val = W.UnderlineValues.Single }),
                new W.Text(text) { Space = SpaceProcessingModeValues.Preserve }));

        public void AppendHyperlink(string link, DocPicture picture, HyperlinkType type) => AppendLink(link, picture.El);

        void AppendLink(string link, OpenXmlElement content)
        {
            var rel = Part.AddHyperlinkRelationship(new Uri(link, UriKind.RelativeOrAbsolute), true);
            El.AppendChild(new W.Hyperlink(content) { Id = rel.Id });
        }
    }
}
