// Stand-in for Welnovel.Lucene.Net.Index (IndexWriter, IndexReader, Term, KeepOnlyLastCommitDeletionPolicy)
// and Welnovel.Lucene.Net.Store (Directory, FSDirectory) of the module's renamed Lucene.Net 2.9, over Lucene.Net 4.8.
using System.IO;
using Welnovel.Lucene.Net.Analysis;
using Welnovel.Lucene.Net.Documents;
using LI = Lucene.Net.Index;
using LS = Lucene.Net.Store;
using LuceneVersion = Lucene.Net.Util.LuceneVersion;
using LimitTokenCountAnalyzer = Lucene.Net.Analysis.Miscellaneous.LimitTokenCountAnalyzer;
using TermQuery = Lucene.Net.Search.TermQuery;

namespace Welnovel.Lucene.Net.Store
{
    public abstract class Directory
    {
        internal readonly LS.Directory Inner;

        internal Directory(LS.Directory inner)
        {
            Inner = inner;
        }
    }

    public sealed class FSDirectory : Directory
    {
        private FSDirectory(LS.Directory inner) : base(inner)
        {
        }

        /// <summary>The index folder at that path (created when a writer first writes to it).</summary>
        public static FSDirectory Open(DirectoryInfo path) => new FSDirectory(LS.FSDirectory.Open(path));
    }
}

namespace Welnovel.Lucene.Net.Index
{
    using Welnovel.Lucene.Net.Store;

    public sealed class Term
    {
        internal readonly LI.Term Inner;

        public Term(string field, string text)
        {
            Inner = new LI.Term(field, text);
        }
    }

    /// <summary>Keeps only the newest commit of the index (4.8's policy of the same name).</summary>
    public sealed class KeepOnlyLastCommitDeletionPolicy
    {
    }

    public sealed class IndexWriter
    {
        /// <summary>How many terms of one field are indexed; the rest of the field is left out.</summary>
        public sealed class MaxFieldLength
        {
            public static readonly MaxFieldLength UNLIMITED = new MaxFieldLength(int.MaxValue);
            /// <summary>2.9's default of 10,000 terms, taken by the constructor that names no limit.</summary>
            public static readonly MaxFieldLength LIMITED = new MaxFieldLength(10000);

            internal readonly int Limit;

            private MaxFieldLength(int limit)
            {
                Limit = limit;
            }
        }

        private readonly LI.IndexWriter inner;

        public IndexWriter(Directory d, Analyzer a, bool create)
            : this(d, a, create, new KeepOnlyLastCommitDeletionPolicy(), MaxFieldLength.LIMITED)
        {
        }

        /// <summary>Opens the index in d for writing, holding its write lock until Close. With create false
        /// the index must exist (else it throws); with create true a new, empty index replaces whatever is there.</summary>
        public IndexWriter(Directory d, Analyzer a, bool create, KeepOnlyLastCommitDeletionPolicy deletionPolicy, MaxFieldLength mfl)
        {
            var analyzer = mfl == MaxFieldLength.UNLIMITED ? a.Inner : new LimitTokenCountAnalyzer(a.Inner, mfl.Limit);
            var config = new LI.IndexWriterConfig(LuceneVersion.LUCENE_48, analyzer)
            {
                OpenMode = create ? LI.OpenMode.CREATE : LI.OpenMode.APPEND,
                IndexDeletionPolicy = new LI.KeepOnlyLastCommitDeletionPolicy(),
            };
            inner = new LI.IndexWriter(d.Inner, config);
        }

        public void AddDocument(Document doc) => inner.AddDocument(doc.Inner);

        public void DeleteDocuments(Term term) => inner.DeleteDocuments(term.Inner);

        public void Commit() => inner.Commit();

        /// <summary>Commits and releases the write lock.</summary>
        public void Close() => inner.Dispose();
    }

    public sealed class IndexReader
    {
        private readonly Directory directory;
        internal readonly LI.DirectoryReader Inner;

        private IndexReader(Directory directory)
        {
            this.directory = directory;
            Inner = LI.DirectoryReader.Open(directory.Inner);
        }

        /// <summary>The index as last committed; throws when the folder holds no index.</summary>
        public static IndexReader Open(Directory directory) => new IndexReader(directory);

        /// <summary>4.8's readers are all read-only, so readOnly changes nothing.</summary>
        public static IndexReader Open(Directory directory, bool readOnly) => new IndexReader(directory);

        /// <summary>Deletes the documents holding the term and returns how many there were. 4.8's readers
        /// cannot delete, so a writer on the same folder deletes and commits at once (in 2.9 the reader
        /// deleted and committed on Close); like 2.9's, it needs the index's write lock.</summary>
        public int DeleteDocuments(Term term)
        {
            int count = new global::Lucene.Net.Search.IndexSearcher(Inner).Search(new TermQuery(term.Inner), 1).TotalHits;
            var config = new LI.IndexWriterConfig(LuceneVersion.LUCENE_48, null) { OpenMode = LI.OpenMode.APPEND };
            using (var writer = new LI.IndexWriter(directory.Inner, config))
                writer.DeleteDocuments(term.Inner);
            return count;
        }

        public void Close() => Inner.Dispose();
    }
}
