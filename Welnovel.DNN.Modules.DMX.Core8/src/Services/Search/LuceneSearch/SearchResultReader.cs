/*
 * Exposes Lucene search hits as a forward-only IDataReader with five columns: SearchId, EntryId,
 * Rank, Extract and Hits. The constructor opens a read-only index reader, parses the query with
 * the standard analyzer against "contents", and fetches at most MaxContentsSearchResults hits
 * sorted by the entryid field in the configured direction. Read then steps through the hits and
 * skips any hit whose entry id equals the previous row's. The getters read the current document
 * and score, and the Extract column is built on demand by the vector highlighter. Dispose, or
 * Close, releases the searcher and the index reader.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Text.RegularExpressions;

using Lucene.Net.Index;
using Lucene.Net.Analysis;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Search;
using Lucene.Net.Store;
using Lucene.Net.Documents;
using Lucene.Net.QueryParsers;

using Lucene.Net.Search.Vectorhighlight;

namespace Welnovel.DNN.Modules.DMX.Core8.Services.Search.LuceneSearch
{
    public class SearchResultReader : IDataReader
    {

        private IndexReader reader;
        private Searcher searcher;
        private Analyzer analyzer;
        private QueryParser parser;
        private Query query;
        private FieldQuery fieldQuery;
        private FastVectorHighlighter highlighter;

        private int length;
        /// <summary>
        /// Starts at -1 so that the first Read moves to hit 0.
        /// </summary>
        private int current = -1;
        private TopFieldDocs hits;
        private ScoreDoc scoreDoc;
        private Document doc;
        /// <summary>
        /// Markers the highlighter puts around matched terms. GetHighlightedText turns them into
        /// HTML bold tags after encoding the text.
        /// </summary>
        const string HighlightPreTag = "[b]";
        const string HighlightPostTag = "[/b]";
        const string HtmlPreTag = "<b>";
        const string HtmlPostTag = "</b>";
        const int MaxExtractLength = 200;
        const int maxFragmentSize = 75;
        const int maxNrFragments = 4;
        const string fieldName = "contents";
        private string _searchId = "";

        /// <summary>
        /// Entry id of the last row Read returned, compared with the next hit to drop repeats.
        /// </summary>
        private long _lastEntryId = -1;

        /// <summary>
        /// Any failure inside the try, from opening the index to parsing the query, is swallowed
        /// and leaves hits null. Read then returns false at once and RecordsAffected is 0. The
        /// settings are read outside the try, so a settings failure does propagate.
        /// </summary>
        public SearchResultReader(int PortalId, Lucene.Net.Store.Directory IndexDirectory, string queryToParse, string searchId)
        {
            ProviderSettings settings = ProviderSettings.GetProviderSettings(PortalId);
            try
            {
                _searchId = searchId;
                reader= IndexReader.Open(IndexDirectory, true);
                searcher = new IndexSearcher(reader);
                analyzer = new StandardAnalyzer(Lucene.Net.Util.Version.LUCENE_29);
                parser = new QueryParser(Lucene.Net.Util.Version.LUCENE_29, fieldName, analyzer);
                query = parser.Parse(queryToParse);
                // The field query is prepared once from the parsed query and reused for every
                // row's extract. Reading FastHighlighter here also creates the highlighter.
                fieldQuery = FastHighlighter.GetFieldQuery(query);
                // The last argument reverses the sort, so the default SearchDescending of true
                // lists higher entry ids first. Sorting by entry id keeps all hits for one entry
                // next to each other, which Read's duplicate skip depends on.
                var sort = new Sort(new SortField("entryid", SortField.INT, settings.SearchDescending));
                hits = searcher.Search(query, null, settings.MaxContentsSearchResults, sort);

            }
            catch (Exception) { }
        }


        /// <summary>
        /// Close releases the searcher and reader. Dispose calls Close and then clears references.
        /// </summary>
        public void Close()
        {
            if (searcher != null)
            {
                searcher.Dispose();
            }
            if (reader != null)
            {
                reader.Dispose();
            }
        }
        public int Depth
        {
            get
            {
                return 0;
            }

        }

        public DataTable GetSchemaTable()
        {
            return null;
        }

        public bool IsClosed
        {
            get
            {
                return false;
            }
        }

        public bool NextResult()
        {
            // There is only one result set; rows are advanced by Read.
            return false;
        }

        /// <summary>
        /// Advances to the next hit. When that hit's entry id matches the previous row's, Read
        /// recurses to the following hit. Entries indexed twice, or under several versions,
        /// therefore give a single row; for example, sorted ids 9, 9, 7 yield rows 9 and 7.
        /// </summary>
        public bool Read()
        {
            current++;
            if (hits == null){return false;}
            try
            {
                // TotalHits counts every match, while ScoreDocs holds at most the requested number
                // of hits. Indexing past the end of that array throws, and the catch ends reading
                // with false.
                if (current < hits.TotalHits)
                {
                    scoreDoc = hits.ScoreDocs[current];
                    doc = searcher.Doc(scoreDoc.Doc);

                    if (this.GetInt64(1) == _lastEntryId)
                    {
                        return this.Read();
                    }
                    _lastEntryId = this.GetInt64(1);
                    return true;


                }
                else
                {
                    return false;
                }
            }
            catch (Exception){ return false; }
        }

        /// <summary>
        /// Reports Lucene's raw match count, taken before the result cap and before the duplicate
        /// skip.
        /// </summary>
        public int RecordsAffected
        {
            get {
                if (hits == null)
                {
                    return 0;
                }
                else
                {
                    return hits.TotalHits;
                }
            }

        }

        /// <summary>
        /// Column ordinals are fixed: 0 SearchId, 1 EntryId, 2 Rank, 3 Extract, 4 Hits, matching
        /// GetName and GetOrdinal.
        /// </summary>
        public int FieldCount
        {
            get { return 5; }
        }

        public bool GetBoolean(int i)
        {
            return false;
        }

        public byte GetByte(int i)
        {
            return 0;
        }

        public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length)
        {
            return 0;
        }

        public char GetChar(int i)
        {
            return '\0';
        }

        public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length)
        {
            return 0;
        }

        public IDataReader GetData(int i)
        {
            return null;
        }

        /// <summary>
        /// Reports column type names by ordinal. An ordinal outside 0 to 4 gives null.
        /// </summary>
        public string GetDataTypeName(int i)
        {
            switch (i)
            {
                case 0: return typeof(string).ToString();
                case 1: return typeof(Int32).ToString();
                case 2: return typeof(float).ToString();
                case 3: return typeof(string).ToString();
                case 4: return typeof(Int32).ToString();
            }
            return null;

        }

        public DateTime GetDateTime(int i)
        {
            return DateTime.MinValue;
        }

        public decimal GetDecimal(int i)
        {
            return 0;
        }

        /// <summary>
        /// Only the Rank column has a floating-point value. Every other ordinal returns 0.
        /// </summary>
        public Double GetDouble(int i)
        {
            switch (i)
            {
                case 2:
                    return scoreDoc.Score;
            }
            return 0;
        }

        public Type GetFieldType(int i)
        {
            switch (i)
            {
                case 0: return typeof(string);
                case 1: return typeof(Int32);
                case 2: return typeof(float);
                case 3: return typeof(string);
                case 4: return typeof(Int32);
            }
            return null;

        }

        public Single GetFloat(int i)
        {
            switch (i)
            {
                case 2:
                    return scoreDoc.Score;
            }
            return 0;
        }

        public Guid GetGuid(int i)
        {
            return Guid.Empty;
        }

        /// <summary>
        /// Only ordinal 1 is numeric: it parses the stored "entryid" of the current document, and
        /// other ordinals give 0. Int16 parsing throws for ids above 32767.
        /// </summary>
        public Int16 GetInt16(int i)
        {
            switch (i)
            {
                case 1:
                    return Int16.Parse(doc.Get("entryid"));
            }
            return 0;
        }

        public Int32 GetInt32(int i)
        {
            switch (i)
            {
                case 1:
                    return Int32.Parse(doc.Get("entryid"));
            }
            return 0;
        }

        /// <summary>
        /// Read calls this with ordinal 1 to compare entry ids between consecutive rows.
        /// </summary>
        public Int64 GetInt64(int i)
        {
            switch (i)
            {
                case 1:
                    return Int64.Parse(doc.Get("entryid"));
            }
            return 0;
        }

        public string GetName(int i)
        {
            switch (i)
            {
                case 0: return "SearchId";
                case 1: return "EntryId";
                case 2: return "Rank";
                case 3: return "Extract";
                case 4: return "Hits";
            }
            return null;

        }

        /// <summary>
        /// Matches names case-insensitively. An unknown name maps to 0, the SearchId column.
        /// </summary>
        public int GetOrdinal(string name)
        {
            switch (name.ToLower())
            {
                case "searchid": return 0;
                case "entryid": return 1;
                case "rank": return 2;
                case "extract": return 3;
                case "hits": return 4;
            }
            return 0;

        }

        /// <summary>
        /// The Rank text is the score when it is positive and "0" otherwise. The Hits column is
        /// always "1", because each row stands for one entry.
        /// </summary>
        public string GetString(int i)
        {

            switch (i)
            {
                case 0: return _searchId;
                case 1: return doc.Get("entryid");
                case 2:
                    if (scoreDoc.Score > 0)
                    {
                        return scoreDoc.Score.ToString();
                    }
                    return "0";
                case 3: return GetHighlightedText();
                case 4: return "1";
            }
            return null;
        }

        /// <summary>
        /// Uses the same mapping as GetString but returns typed values: EntryId as Int32, Rank as
        /// the float score or 0, and Hits as 1.
        /// </summary>
        public object GetValue(int i)
        {
            switch (i)
            {
                case 0: return _searchId;
                case 1: return Int32.Parse(doc.Get("entryid"));
                case 2:
                    if (scoreDoc.Score > 0)
                    {
                        return scoreDoc.Score;
                    }
                    return 0;
                case 3: return GetHighlightedText();
                case 4: return 1;
            }
            return null;
        }

        /// <summary>
        /// Returns 0 without filling the array.
        /// </summary>
        public int GetValues(object[] values)
        {

            return 0;
        }

        public bool IsDBNull(int i)
        {
            return false;
        }

        /// <summary>
        /// Mirrors GetValue by ordinal.
        /// </summary>
        public object this[int i]
        {
            get
            {
                switch (i)
                {
                    case 0: return _searchId;
                    case 1: return Int32.Parse(doc.Get("entryid"));
                    case 2:
                        if (scoreDoc.Score > 0)
                        {
                            return scoreDoc.Score;
                        }
                        return 0;
                    case 3: return GetHighlightedText();
                    case 4: return 1;
                }
                return null;

            }
        }
        /// <summary>
        /// Mirrors GetValue by case-insensitive column name.
        /// </summary>
        public object this[String name]
        {
            get
            {
                switch (name.ToLower())
                {
                    case "searchid": return _searchId;
                    case "entryid": return Int32.Parse(doc.Get("entryid"));
                    case "rank":
                        if (scoreDoc.Score > 0)
                        {
                            return scoreDoc.Score;
                        }
                        return 0;
                    case "extract": return GetHighlightedText();
                    case "hits": return 1;
                }
                return null;

            }
        }

        //Implement Dispose
        #region IDisposable Support
        private bool disposedValue = false;
        /// <summary>
        /// Closes the Lucene objects on the first call and then drops all references. Later calls
        /// only set the flag again.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Close();

                    highlighter = null;
                    scoreDoc = null;
                    doc = null;
                    hits = null;

                    reader = null;
                    searcher = null;
                    analyzer = null;
                    parser = null;
                    query = null;
                }

            }
            disposedValue = true;
        }
        #endregion
        public void Dispose(){
            Dispose(true);

            GC.SuppressFinalize(this);
        }



        /// <summary>
        /// Joins up to four fragments of at most 75 characters each with " ... ". The text is
        /// HTML-encoded first, and only then are the [b] markers turned into &lt;b&gt; tags, so
        /// that only the highlight markers become markup. The final pattern strips every character
        /// except word characters, whitespace and . , ! ? &lt; &gt; / &amp; # ;.
        /// </summary>
        private string GetHighlightedText()
        {
            List<string> fargments = new List<string>();
            // Fragments are read from the term vectors stored with "contents" for the current
            // hit's document number; the provider records positions and offsets for that field at
            // indexing time. Empty fragments are dropped.
            foreach (string fargment in FastHighlighter.GetBestFragments(fieldQuery, reader, scoreDoc.Doc, fieldName, maxFragmentSize, maxNrFragments))
            {
                if (!string.IsNullOrEmpty(fargment))
                {
                    fargments.Add(
                             HttpUtility.HtmlEncode(fargment)
                             .Replace(HighlightPreTag, HtmlPreTag)
                             .Replace(HighlightPostTag, HtmlPostTag)
                        );
                }
            }
            return Regex.Replace(string.Join(" ... ", fargments), @"[^\w\d\s\.,!\?\<\>/&#;]", "");
        }

        /// <summary>
        /// Builds the highlighter once per reader and reuses it afterwards. The two true flags
        /// enable phrase highlighting and field matching. ScoreOrderFragmentsBuilder orders
        /// fragments by score and wraps matches in [b] and [/b]. PhraseLimit caps the number of
        /// phrases analyzed at 200.
        /// </summary>
        FastVectorHighlighter FastHighlighter
        {
            get
            {
                if (highlighter == null)
                {
                    FragListBuilder fragListBuilder = new SimpleFragListBuilder();
                    FragmentsBuilder fragmentsBuilder = new ScoreOrderFragmentsBuilder(new string[] { HighlightPreTag }, new string[] { HighlightPostTag });
                    highlighter = new FastVectorHighlighter(true, true, fragListBuilder, fragmentsBuilder)
                    {
                        PhraseLimit = MaxExtractLength
                    }; ;
                    return highlighter;
                }
                return highlighter;

            }
        }




    }
}
