// Stand-in for Welnovel.Lucene.Net.Documents (Document, Field) of the module's renamed
// Lucene.Net 2.9: 2.9's Field.Store/Index/TermVector flags made into a Lucene.Net 4.8 FieldType.
using LD = Lucene.Net.Documents;

namespace Welnovel.Lucene.Net.Documents
{
    public sealed class Document
    {
        internal readonly LD.Document Inner;

        public Document() : this(new LD.Document())
        {
        }

        internal Document(LD.Document inner)
        {
            Inner = inner;
        }

        public void Add(Field field) => Inner.Add(field.Inner);

        /// <summary>The stored value of the first field of that name, or null.</summary>
        public string Get(string name) => Inner.Get(name);
    }

    public sealed class Field
    {
        public enum Store { NO, YES }

        /// <summary>
        /// Offers fewer modes than Lucene.Net 2.9, whose Index also has ANALYZED_NO_NORMS and
        /// NOT_ANALYZED_NO_NORMS, and whose TermVector also has YES, WITH_POSITIONS and
        /// WITH_OFFSETS.
        /// </summary>
        public enum Index { NO, ANALYZED, NOT_ANALYZED }

        public enum TermVector { NO, WITH_POSITIONS_OFFSETS }

        internal readonly LD.Field Inner;

        public Field(string name, string value, Store store, Index index)
            : this(name, value, store, index, TermVector.NO)
        {
        }

        public Field(string name, string value, Store store, Index index, TermVector termVector)
        {
            bool vectors = termVector == TermVector.WITH_POSITIONS_OFFSETS;
            var type = new LD.FieldType
            {
                IsStored = store == Store.YES,
                IsIndexed = index != Index.NO,
                IsTokenized = index == Index.ANALYZED,
                StoreTermVectors = vectors,
                StoreTermVectorPositions = vectors,
                StoreTermVectorOffsets = vectors,
            };
            type.Freeze();
            Inner = new LD.Field(name, value, type);
        }
    }
}
