// Stand-in for Welnovel.Lucene.Net.Analysis (Analyzer, Standard.StandardAnalyzer, Snowball.SnowballAnalyzer)
// and Welnovel.Lucene.Net.Util.Version of the module's renamed Lucene.Net 2.9, over Lucene.Net 4.8's analyzers.
using LuceneVersion = Lucene.Net.Util.LuceneVersion;
using LA = Lucene.Net.Analysis;

namespace Welnovel.Lucene.Net.Util
{
    public sealed class Version
    {
        /// <summary>4.8 knows no version before 3.0, and 3.0 is 2.9 with its deprecated members taken out:
        /// the tokenizer and query parser then behave as in 2.9.</summary>
        public static readonly Version LUCENE_29 = new Version(LuceneVersion.LUCENE_30);

        internal readonly LuceneVersion Value;

        private Version(LuceneVersion value)
        {
            Value = value;
        }
    }
}

namespace Welnovel.Lucene.Net.Analysis
{
    public abstract class Analyzer
    {
        internal readonly LA.Analyzer Inner;

        internal Analyzer(LA.Analyzer inner)
        {
            Inner = inner;
        }
    }
}

namespace Welnovel.Lucene.Net.Analysis.Standard
{
    /// <summary>Standard tokenizer, lower-casing, English stop words.</summary>
    public class StandardAnalyzer : Analyzer
    {
        public StandardAnalyzer(Util.Version matchVersion)
            : base(new LA.Standard.StandardAnalyzer(matchVersion.Value))
        {
        }
    }
}

namespace Welnovel.Lucene.Net.Analysis.Snowball
{
    /// <summary>Standard tokenizer, lower-casing and the Snowball stemmer of the language named ("English", "German", …).</summary>
    public class SnowballAnalyzer : Analyzer
    {
        public SnowballAnalyzer(string name)
            : base(new LA.Snowball.SnowballAnalyzer(Util.Version.LUCENE_29.Value, name))
        {
        }
    }
}
