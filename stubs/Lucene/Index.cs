// Stand-in for Welnovel.Lucene.Net.Index (IndexWriter, IndexReader, Term, KeepOnlyLastCommitDeletionPolicy)
// and Welnovel.Lucene.Net.Store (Directory, FSDirectory) of the module's renamed Lucene.Net 2.9, over Lucene.Net 4.8.
using System.IO;
using Welnovel.Lucene.Net.Analysis;
using Welnovel.Lucene.Net.Documents;
using LI = Lucene.Net.Index;
using LS = Lucene.Net.Store;
using LuceneVersion = Lucene.Net.Util.LuceneVersion;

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
        /// <summary>How many terms of one field are indexed: the module indexes them all.</summary>
        public sealed class MaxFieldLength
        {
            public static readonly MaxFieldLength UNLIMITED = new MaxFieldLength();

            private MaxFieldLength()
            {
            }
        }

        private readonly LI.IndexWriter inner;

        /// <summary>Opens the index in d for writing, holding its write lock until Close. With create false
        /// the index must exist (else it throws); with create true a new, empty index replaces whatever is there.</summary>
        public IndexWriter(Directory d, Analyzer a, bool create, KeepOnlyLastCommitDeletionPolicy deletionPolicy, MaxFieldLength mfl)
        {
            var config = new LI.IndexWriterConfig(LuceneVersion.LUCENE_48, a.Inner)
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
        internal readonly LI.DirectoryReader Inner;

        private IndexReader(Directory directory)
        {
            Inner = LI.DirectoryReader.Open(directory.Inner);
        }

        /// <summary>The index as last committed; throws when the folder holds no index. 4.8's readers are
        /// all read-only, so readOnly changes nothing.</summary>
        public static IndexReader Open(Directory directory, bool readOnly) => new IndexReader(directory);

        public void Close() => Inner.Dispose();
    }
}
