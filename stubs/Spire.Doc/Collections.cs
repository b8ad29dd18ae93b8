// Stand-in for Spire.Doc.Collections of Spire.Doc, a commercial Word library that is not to be had here: the
// collections clsJFLtoIceDOCX walks (For Each, Count, index, Remove, RemoveAt), each a snapshot of the document.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Spire.Doc.Documents;

namespace Spire.Doc.Collections
{
    public class DocList<T> : IEnumerable<T> where T : DocumentObject
    {
        protected readonly List<T> Items;

        internal DocList(IEnumerable<T> items)
        {
            Items = items.ToList();
        }

        public int Count => Items.Count;
        public T this[int index] => Items[index];

        public virtual void RemoveAt(int index)
        {
            Document.RemoveElement(Items[index].El);
            Items.RemoveAt(index);
        }

        public void Remove(T item)
        {
            Document.RemoveElement(item.El);
            Items.RemoveAll(x => x.El == item.El);
        }

        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class SectionCollection : DocList<Section>
    {
        internal SectionCollection(IEnumerable<Section> items) : base(items) { }

        public override void RemoveAt(int index)
        {
            Items[index].Doc.RemoveSection((DocumentFormat.OpenXml.Wordprocessing.SectionProperties)Items[index].El);
            Items.RemoveAt(index);
        }
    }

    public class ParagraphCollection : DocList<Paragraph> { internal ParagraphCollection(IEnumerable<Paragraph> i) : base(i) { } }
    public class TableCollection : DocList<Table> { internal TableCollection(IEnumerable<Table> i) : base(i) { } }
    public class RowCollection : DocList<TableRow> { internal RowCollection(IEnumerable<TableRow> i) : base(i) { } }
    public class CellCollection : DocList<TableCell> { internal CellCollection(IEnumerable<TableCell> i) : base(i) { } }
    public class DocumentObjectCollection : DocList<DocumentObject> { internal DocumentObjectCollection(IEnumerable<DocumentObject> i) : base(i) { } }
    public class TextBoxCollection : DocList<Fields.TextBox> { internal TextBoxCollection(IEnumerable<Fields.TextBox> i) : base(i) { } }
}
