// Stand-in for Welnovel.Lucene.Net.Search (Searcher, IndexSearcher, Query, TopDocs, ScoreDoc, Sort,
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
    }

    public abstract class Searcher
    {
        internal readonly LSearch.IndexSearcher Inner;

        internal Searcher(LSearch.IndexSearcher inner)
        {
            Inner = inner;
        }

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
