// Stand-in for Welnovel.Lucene.Net.Documents (Document, Field, DateTools) of the module's renamed
// Lucene.Net 2.9: 2.9's Field.Store/Index/TermVector flags made into a Lucene.Net 4.8 FieldType.
using System;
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

        /// <summary>TOKENIZED and UN_TOKENIZED are 2.9's older names of ANALYZED and NOT_ANALYZED.</summary>
        public enum Index { NO, ANALYZED, NOT_ANALYZED, TOKENIZED = ANALYZED, UN_TOKENIZED = NOT_ANALYZED }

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

    public static class DateTools
    {
        public enum Resolution
        {
            YEAR = LD.DateResolution.YEAR,
            MONTH = LD.DateResolution.MONTH,
            DAY = LD.DateResolution.DAY,
            HOUR = LD.DateResolution.HOUR,
            MINUTE = LD.DateResolution.MINUTE,
            SECOND = LD.DateResolution.SECOND,
            MILLISECOND = LD.DateResolution.MILLISECOND,
        }

        /// <summary>The date as text that sorts in time order, cut to the resolution (MINUTE: yyyyMMddHHmm).
        /// As in 2.9 the date is written as given; 4.8 would first turn a local date into UTC.</summary>
        public static string DateToString(DateTime date, Resolution resolution) =>
            LD.DateTools.DateToString(DateTime.SpecifyKind(date, DateTimeKind.Utc), (LD.DateResolution)resolution);
    }
}
