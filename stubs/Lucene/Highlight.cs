// Stand-in for Welnovel.Lucene.Net.Highlight (Highlighter, QueryScorer, SimpleHTMLFormatter, SimpleFragmenter)
// of the module's renamed Lucene.Net 2.9, over Lucene.Net 4.8's highlighter.
using Welnovel.Lucene.Net.Analysis;
using Welnovel.Lucene.Net.Search;
using LH = Lucene.Net.Search.Highlight;

namespace Welnovel.Lucene.Net.Highlight
{
    public sealed class SimpleHTMLFormatter
    {
        internal readonly LH.SimpleHTMLFormatter Inner;

        public SimpleHTMLFormatter(string preTag, string postTag)
        {
            Inner = new LH.SimpleHTMLFormatter(preTag, postTag);
        }
    }

    /// <summary>Scores text fragments by the query's terms (in any field), phrases counted where they stand together.</summary>
    public sealed class QueryScorer
    {
        internal readonly LH.QueryScorer Inner;

        public QueryScorer(Query query)
        {
            Inner = new LH.QueryScorer(query.Inner);
        }
    }

    public sealed class SimpleFragmenter
    {
        internal readonly LH.SimpleFragmenter Inner;

        public SimpleFragmenter(int fragmentSize)
        {
            Inner = new LH.SimpleFragmenter(fragmentSize);
        }
    }

    public sealed class Highlighter
    {
        private readonly LH.Highlighter inner;

        public Highlighter(SimpleHTMLFormatter formatter, QueryScorer scorer)
        {
            inner = new LH.Highlighter(formatter.Inner, scorer.Inner);
        }

        public void SetTextFragmenter(SimpleFragmenter fragmenter) => inner.TextFragmenter = fragmenter.Inner;

        /// <summary>Up to max fragments of the text, best first, with the query's terms marked; the text is
        /// split by the analyzer as an unnamed field ("field", as 2.9's overload did).</summary>
        public string[] GetBestFragments(Analyzer analyzer, string text, int maxNumFragments) =>
            inner.GetBestFragments(analyzer.Inner, "field", text, maxNumFragments);
    }
}
