// Stand-in for Welnovel.Lucene.Net.Search (Searcher, IndexSearcher, Query, Hits, TopDocs, ScoreDoc, Sort,
// SortField) and Welnovel.Lucene.Net.QueryParsers.QueryParser of the module's renamed Lucene.Net 2.9, over Lucene.Net 4.8.
using System;
using Welnovel.Lucene.Net.Analysis;
using Welnovel.Lucene.Net.Documents;
using Welnovel.Lucene.Net.Index;
using LSearch = Lucene.Net.Search;
using Classic = Lucene.Net.QueryParsers.Classic;

namespace Welnovel.Lucene.Net.Search
{
    public sealed class Query
    {
        internal readonly LSearch.Query Inner;

        internal Query(LSearch.Query inner)
        {
            Inner = inner;
        }

        public override string ToString() => Inner.ToString();
    }

    public abstract class Searcher
    {
        internal readonly LSearch.IndexSearcher Inner;

        internal Searcher(LSearch.IndexSearcher inner)
        {
            Inner = inner;
        }

        /// <summary>Every match, best first.</summary>
        public Hits Search(Query query) => new Hits(this, query);

        /// <summary>The first n matches in the sort's order. As in 2.9, sorting by a field computes no scores (NaN).</summary>
        public TopDocs Search(Query query, LSearch.Filter filter, int n, Sort sort) =>
            new TopDocs(Inner.Search(query.Inner, filter, n, sort.Inner));

        public Document Doc(int i) => new Document(Inner.Doc(i));

        /// <summary>A searcher built on a reader leaves the reader open: the caller closes it.</summary>
        public void Close()
        {
        }
    }

    public sealed class IndexSearcher : Searcher
    {
        public IndexSearcher(IndexReader r) : base(new LSearch.IndexSearcher(r.Inner))
        {
        }
    }

    /// <summary>All matches of a query, best first; as in 2.9, scores are scaled down so that none exceeds 1.</summary>
    public sealed class Hits
    {
        private readonly Searcher searcher;
        private readonly LSearch.ScoreDoc[] docs;
        private readonly float scoreNorm;

        internal Hits(Searcher searcher, Query query)
        {
            this.searcher = searcher;
            var top = searcher.Inner.Search(query.Inner, Math.Max(1, searcher.Inner.IndexReader.MaxDoc));
            docs = top.ScoreDocs;
            scoreNorm = top.MaxScore > 1f ? 1f / top.MaxScore : 1f;
        }

        public int Length() => docs.Length;

        public Document Doc(int n) => searcher.Doc(docs[n].Doc);

        public float Score(int n) => docs[n].Score * scoreNorm;
    }

    public sealed class TopDocs
    {
        public int totalHits;
        public ScoreDoc[] scoreDocs;

        internal TopDocs(LSearch.TopDocs inner)
        {
            totalHits = inner.TotalHits;
            scoreDocs = Array.ConvertAll(inner.ScoreDocs, d => new ScoreDoc { doc = d.Doc, score = d.Score });
        }
    }

    public sealed class ScoreDoc
    {
        public int doc;
        public float score;
    }

    public sealed class Sort
    {
        internal readonly LSearch.Sort Inner;

        public Sort(SortField field)
        {
            Inner = new LSearch.Sort(field.Inner);
        }
    }

    public sealed class SortField
    {
        /// <summary>Sort by the field's terms read as integers.</summary>
        public static readonly LSearch.SortFieldType INT = LSearch.SortFieldType.INT32;

        internal readonly LSearch.SortField Inner;

        public SortField(string field, LSearch.SortFieldType type, bool reverse)
        {
            Inner = new LSearch.SortField(field, type, reverse);
        }
    }
}

namespace Welnovel.Lucene.Net.QueryParsers
{
    using Welnovel.Lucene.Net.Search;

    /// <summary>The classic query syntax (field:term, AND/OR/NOT, "phrases", prefix*, [a TO b]).</summary>
    public class QueryParser
    {
        private readonly Classic.QueryParser inner;

        public QueryParser(string field, Analyzer analyzer) : this(Util.Version.LUCENE_29, field, analyzer)
        {
        }

        public QueryParser(Util.Version matchVersion, string field, Analyzer analyzer)
        {
            inner = new Classic.QueryParser(matchVersion.Value, field, analyzer.Inner);
        }

        /// <summary>Throws ParseException on text that is not a query.</summary>
        public Query Parse(string query) => new Query(inner.Parse(query));

        /// <summary>Puts a backslash before each character the syntax treats as an operator.</summary>
        public static string Escape(string s) => Classic.QueryParserBase.Escape(s);
    }
}
