/*
 * Indexes file entries into a per-portal Lucene index and answers searches over it. Adding builds
 * a document holding an id and the entry id, and attaches extracted text as the analyzed
 * "contents" field when the file type allows it. The document is then written once through a
 * stemming writer chosen from the current thread culture and once through a standard-analyzer
 * writer; both writers open the same portal index folder. Removal deletes by the id term, and
 * modification is a removal followed by an add. Searches turn a term into Lucene query text and
 * hand it to SearchResultReader, which sorts hits by entry id and returns them as rows.
 */
using System;
using System.IO;
using System.Data;
using System.Threading;
using System.Text.RegularExpressions;

using Lucene.Net.Index;
using Lucene.Net.Search;
using Lucene.Net.Analysis;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Analysis.Snowball;
using Lucene.Net.Documents;
using Lucene.Net.Store;
using Lucene.Net.QueryParsers;

using DotNetNuke.Entities.Portals;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;


using Welnovel.DNN.Modules.DMX.Common;
using Welnovel.DNN.Modules.DMX.Entities.Entries;
using Welnovel.DNN.Modules.DMX.Services.Search;
using Welnovel.DNN.Modules.DMX.Services.Logging;
using Welnovel.DNN.Modules.DMX.Services.Storage;

using Version = Lucene.Net.Util.Version;

namespace Welnovel.DNN.Modules.DMX.Core8.Services.Search.LuceneSearch
{
    public class LuceneSearchProvider : SearchProvider
    {

        /// <summary>
        /// Path template. LuceneBasePath swaps the [HOMEDIRECTORY] token for the portal home
        /// directory, and a path that is still relative afterwards is anchored at the application
        /// root.
        /// </summary>
        private string _luceneBasePathPattern = @"[HOMEDIRECTORY]\DMX\Lucene\";
        /// <summary>
        /// Files must be smaller than 104857600 bytes (100 MiB) to have their text extracted.
        /// Larger files are indexed with only their two key fields.
        /// </summary>
        private long _maxFileLength = 104857600;
        private int _providerId = -1;
        public override int ProviderID
        {
            get { return _providerId; }
            set { _providerId = value; }
        }

        /// <summary>
        /// Builds the value of the "id" field, which RemoveDocument uses to find the document
        /// again. When LastVersionId is -1 the entry's own id is used, otherwise LastVersionId is
        /// used. For example, portal 0, entry 15, version 3 gives "0-15-3", but with LastVersionId
        /// 12 it gives "0-12-3".
        /// </summary>
        private string DocumentId(EntryInfo Entry)
        {
            if (Entry.LastVersionId == -1)
            {
                return Entry.PortalId.ToString() + "-" + Entry.EntryId.ToString() + "-" + Entry.Version.ToString();
            }
            else
            {
                return Entry.PortalId.ToString() + "-" + Entry.LastVersionId.ToString() + "-" + Entry.Version.ToString();
            }
        }

        /// <summary>
        /// Resolves the portal's Lucene root folder. It reads the cache under "IndexBasePath" plus
        /// the portal id first, and builds the path from the template only when nothing usable is
        /// cached. The folder exists on return, so callers can append subfolder names directly.
        /// </summary>
        private string LuceneBasePath(int PortalId)
        {
            string _luceneBasePath = string.Empty;
            if (string.IsNullOrEmpty(_luceneBasePath))
            {
                try
                {
                    // A cache failure is swallowed and treated as a miss, so the code falls
                    // through to rebuilding the path.
                    _luceneBasePath= Convert.ToString(DataCache.GetCache("IndexBasePath" + PortalId.ToString()));

                }
                catch(Exception ) {}
                if (string.IsNullOrEmpty(_luceneBasePath))
                {
                    _luceneBasePath = _luceneBasePathPattern;
                    if (_luceneBasePath.Contains("[HOMEDIRECTORY]"))
                    {
                        var pc = new PortalController();
                        var portal = pc.GetPortal(PortalId);
                        _luceneBasePath = _luceneBasePath.Replace("[HOMEDIRECTORY]", portal.HomeDirectory);

                    }
                    _luceneBasePath = _luceneBasePath.Replace("[PORTALID]", PortalId.ToString());
                    // Forward slashes from the home directory are turned into backslashes, so the
                    // drive-letter check and the trailing-separator check below see one separator
                    // style.
                    _luceneBasePath = _luceneBasePath.Replace("/", "\\");
                    // A path without a drive designator such as "C:\" counts as relative and is
                    // combined with the application's physical root.
                    if (!_luceneBasePath.Contains(":\\"))
                    {
                        _luceneBasePath=Path.Combine(DotNetNuke.Common.Globals.ApplicationMapPath, _luceneBasePath);
                    }
                    if (!_luceneBasePath.EndsWith("\\"))
                    {
                        _luceneBasePath += "\\";
                    }
                    // Caching the finished path lets later calls skip the portal lookup and the
                    // string work.
                    DataCache.SetCache("IndexBasePath" + PortalId.ToString(), _luceneBasePath);

                }

            }
            if (!System.IO.Directory.Exists(_luceneBasePath))
            {
                System.IO.Directory.CreateDirectory(_luceneBasePath);
            }
            return _luceneBasePath;
        }

        /// <summary>
        /// Returns the "Index" subfolder, creating it when it is missing. Every writer and the
        /// search reader open this folder.
        /// </summary>
        private string IndexDirectoryLocation(int PortalId)
        {
            string IndexDir = LuceneBasePath(PortalId) + "Index\\";
            if (!System.IO.Directory.Exists(IndexDir))
            {
                System.IO.Directory.CreateDirectory(IndexDir);
            }
            return IndexDir;
        }

        private FSDirectory IndexDirectory(int PortalId)
        {
            return FSDirectory.Open(new DirectoryInfo(IndexDirectoryLocation(PortalId)));
        }

        /// <summary>
        /// Returns the "Temp" subfolder, where AddDocument(Entry) writes extracted copies of stored
        /// files. Maintenance prunes this folder.
        /// </summary>
        private string TempDirectory(int PortalId)
        {
            string IndexDir = LuceneBasePath(PortalId) + "Temp\\";
            if (!System.IO.Directory.Exists(IndexDir))
            {
                System.IO.Directory.CreateDirectory(IndexDir);
            }
            return IndexDir;
        }

        /// <summary>
        /// Both key fields are stored unanalyzed, so "id" and "entryid" match only as whole exact
        /// terms. "entryid" is also the sort field in SearchResultReader.
        /// </summary>
        private Document CreateIndexDocument(EntryInfo Entry)
        {
            Document doc = new Document();

            doc.Add(new Field("id", DocumentId(Entry), Field.Store.YES, Field.Index.NOT_ANALYZED));
            doc.Add(new Field("entryid", Entry.EntryId.ToString(), Field.Store.YES, Field.Index.NOT_ANALYZED));

            return doc;
        }

        /// <summary>
        /// Prefixes each Lucene query metacharacter, or a doubled &amp; or |, with a backslash. For
        /// example, "a+b" becomes "a\+b" and "x&amp;&amp;y" becomes "x\&amp;&amp;y".
        /// </summary>
        private string EscapeSpecialChars(string input)
        {
            return Regex.Replace(input, @"[\\\:\?\*\~\""\^\[\]\(\){}!\+-]|[&\|]{2}", @"\$0");
        }

        /// <summary>
        /// Indexes an entry whose file is already on disk at filePath. Non-file entries are
        /// skipped. Image and video extensions return before anything is written, so those files
        /// get no index document at all.
        /// </summary>
        public override void AddDocument(EntryInfo Entry, string filePath)
        {
            if (!Entry.IsFile) return;
            try
            {
                Document doc = CreateIndexDocument(Entry);

                // Only entries whose type starts with "File" and whose size is under the limit get
                // text extraction. All other file entries fall to the else branch and are indexed
                // by their key fields alone.
                if (Entry.EntryType.StartsWith("File") && Entry.FileSize < _maxFileLength)
                {
                    {
                        try
                        {
                            // Plain text and markup files are read directly. Every other extension
                            // goes through SearchController.TryGetContents.
                            switch (Path.GetExtension(filePath).ToLower())
                            {
                                case ".txt":
                                case ".xml":
                                case ".htm":
                                case ".html":
                                    using (StreamReader reader = new StreamReader(filePath))
                                    {
                                        doc.Add(new Field("contents", reader.ReadToEnd(), Field.Store.YES, Field.Index.ANALYZED, Field.TermVector.WITH_POSITIONS_OFFSETS));
                                    }
                                    break;
                                case ".jpg":
                                case ".gif":
                                case ".bmp":
                                case ".png":
                                case ".avi":
                                case ".mpg":
                                    return;
                                default:
                                    string Contents = "";
                                    string Errors = "";
                                    if (SearchController.TryGetContents(Entry, filePath, ref Contents, ref Errors))
                                    {
                                        doc.Add(new Field("contents", Contents, Field.Store.YES, Field.Index.ANALYZED, Field.TermVector.WITH_POSITIONS_OFFSETS));
                                    }
                                    else
                                    {
                                        // An extraction failure is thrown into the catch below.
                                        // That catch logs it, and the document is still indexed,
                                        // just without a "contents" field.
                                        throw new Exception(Errors);
                                    }
                                    break;
                            }


                        }
                        catch (Exception Ex)
                        {
                            LoggingController.LogMessage(Entry.PortalId, LogApplications.SEARCH, Ex, SimpleLogger.Level.Error, "Failed to add contents of file {0}", Entry.Title);
                        }

                        // Each writer is opened, written, committed and disposed in turn.
                        // Disposing the first writer releases the index write lock before the
                        // second writer opens the same folder. The localized writer may be null,
                        // in which case AddDocumentToIndex skips it.
                        using (var writerL = GetLocalizedIndexWriter(Entry.PortalId))
                        {
                            AddDocumentToIndex(writerL, doc);
                        }
                        using (var writer = GetDefaultIndexWriter(Entry.PortalId))
                        {
                            AddDocumentToIndex(writer, doc);
                        }
                    }
                    
                }
                else
                {
                    using (var writerL = GetLocalizedIndexWriter(Entry.PortalId))
                    {
                        AddDocumentToIndex(writerL, doc);
                    }
                    using (var writer = GetDefaultIndexWriter(Entry.PortalId))
                    {
                        AddDocumentToIndex(writer, doc);
                    }
                }

            }
            catch (Exception Ex)
            {
                // Any remaining failure, including a writer that cannot be opened, is logged here
                // and not rethrown.
                LoggingController.LogMessage(Entry.PortalId, LogApplications.SEARCH, Ex, SimpleLogger.Level.Error, "Indexer exception in AddDocument(Entry, String)");
            }
        }

        /// <summary>
        /// Follows the same flow as the path overload, but the file comes from storage. Text types
        /// are read from the stream that StorageController.RetrieveFile returns. Other types are
        /// first written to a temp file for extraction.
        /// </summary>
        public override void AddDocument(EntryInfo Entry)
        {
            if (!Entry.IsFile) return;
            try
            {
                Document doc = CreateIndexDocument(Entry);

                if (Entry.EntryType.StartsWith("File") && Entry.FileSize < _maxFileLength)
                {
                    try
                    {
                        try
                        {
                            switch (Path.GetExtension(Entry.OriginalFileName).ToLower())
                            {
                                case ".txt":
                                case ".xml":
                                case ".htm":
                                case ".html":
                                    using (StreamReader reader = new StreamReader(StorageController.RetrieveFile(Entry)))
                                    {
                                        doc.Add(new Field("contents", reader.ReadToEnd(), Field.Store.YES, Field.Index.ANALYZED, Field.TermVector.WITH_POSITIONS_OFFSETS));
                                    }
                                    break;
                                case ".jpg":
                                case ".gif":
                                case ".bmp":
                                case ".png":
                                case ".avi":
                                case ".mpg":
                                    return;
                                default:
                                    // The temp file name is "fileout", then today's date as
                                    // yyyyMMdd, then a random string, then the original extension.
                                    // Maintenance relies on that date prefix to keep files written
                                    // today.
                                    string filePath = StorageController.WriteFileToDisk(Entry.PortalId, Entry.Entry, Entry.StorageProviderID, TempDirectory(Entry.PortalId) + "fileout" + string.Format("{0:yyyyMMdd}", DateTime.Now) + Welnovel.DNN.Modules.DMX.Common.Globals.RandomString(5, 7) + Path.GetExtension(Entry.OriginalFileName));
                                    string Contents = "";
                                    string Errors = "";
                                    if (SearchController.TryGetContents(Entry, filePath, ref Contents, ref Errors))
                                    {
                                        doc.Add(new Field("contents", Contents, Field.Store.YES, Field.Index.ANALYZED, Field.TermVector.WITH_POSITIONS_OFFSETS));
                                    }
                                    else
                                    {
                                        throw new Exception(Errors);
                                    }
                                    // When extraction fails, the throw skips this delete and the
                                    // copy stays in the temp folder until Maintenance removes it
                                    // on a later day. A failed delete is only logged, and the
                                    // entry is still indexed.
                                    try
                                    {
                                        File.Delete(filePath);
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingController.LogMessage(Entry.PortalId, LogApplications.SEARCH, ex, SimpleLogger.Level.Error, "Could not delete {0}", filePath);
                                    }
                                    break;
                            }


                        }
                        catch (Exception Ex)
                        {
                            LoggingController.LogMessage(Entry.PortalId, LogApplications.SEARCH, Ex, SimpleLogger.Level.Error, "Failed to add contents of file {0}", Entry.Title);
                        }

                        using (var writerL = GetLocalizedIndexWriter(Entry.PortalId))
                        {
                            AddDocumentToIndex(writerL, doc);
                        }
                        using (var writer = GetDefaultIndexWriter(Entry.PortalId))
                        {
                            AddDocumentToIndex(writer, doc);
                        }
                        
                    }
                    catch (Exception Ex)
                    {
                        LoggingController.LogMessage(Entry.PortalId, LogApplications.SEARCH, Ex, SimpleLogger.Level.Error, "Indexer exception in AddDocument");
                    }
                }
                else
                {
                    using (var writerL = GetLocalizedIndexWriter(Entry.PortalId))
                    {
                        AddDocumentToIndex(writerL, doc);
                    }
                    using (var writer = GetDefaultIndexWriter(Entry.PortalId))
                    {
                        AddDocumentToIndex(writer, doc);
                    }
                }

            }
            catch (Exception Ex)
            {
                LoggingController.LogMessage(Entry.PortalId, LogApplications.SEARCH, Ex, SimpleLogger.Level.Error, "Indexer exception in AddDocument(Entry)");
            }
        }

        /// <summary>
        /// Deletes by the current id and then indexes the entry again. The order matters: deleting
        /// after adding would also remove the freshly added document, because it carries the same
        /// id.
        /// </summary>
        public override void ModifyDocument(EntryInfo Entry)
        {
            RemoveDocument(Entry);
            AddDocument(Entry);
        }

        /// <summary>
        /// Deletes through the localized writer when one opens, otherwise through the standard one.
        /// A term delete does not depend on the analyzer, and it removes every document with that
        /// id, including both copies written in AddDocument. Any error is swallowed.
        /// </summary>
        public override void RemoveDocument(EntryInfo Entry)
        {
            try
            {
                using (var reader = GetLocalizedIndexWriter(Entry.PortalId) ?? GetDefaultIndexWriter(Entry.PortalId))
                {
                    Term term = new Term("id", DocumentId(Entry));
                    reader.DeleteDocuments(term);
                    reader.Commit();
                }
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Walks every portal and deletes temp files whose names do not start with "fileout" plus
        /// today's date. Extraction copies made today survive, while older copies and any other
        /// files are removed. Failed deletes are ignored, and the returned text reports one count
        /// per portal.
        /// </summary>
        public override string Maintenance()
        {
            string c = "";
            PortalController pc = new PortalController();
            var portals = pc.GetPortals();
            foreach (PortalInfo portal in portals)
            {
                c += "Cleaning Temp Directory for portal " + portal.PortalName + Environment.NewLine;
                DirectoryInfo di = new DirectoryInfo(TempDirectory(portal.PortalID));
                string filenamemask = "fileout" + string.Format("{0:yyyyMMdd}", DateTime.Now);
                int deleted = 0;
                foreach (FileInfo fi in di.GetFiles("*.*"))
                {
                    if (!fi.Name.StartsWith(filenamemask))
                    {
                        try
                        {
                            fi.Delete();
                            deleted++;
                        }
                        catch { }
                    }
                }
                c += "Deleted " + deleted.ToString() + " documents" + Environment.NewLine;
            }
            return c;
        }

        /// <summary>
        /// Builds Lucene query text against the "contents" field from the escaped search string.
        /// For AllWords, "foo bar" first becomes " AND contents:foo AND contents:bar". Trimming and
        /// then cutting through the first space drops the leading operator, leaving "contents:foo
        /// AND contents:bar". AnyWord does the same with OR. ExactPhrase strips surrounding quotes
        /// and wraps the escaped text as one quoted phrase.
        /// </summary>
        public override IDataReader Search(int PortalId, string SearchId, SearchTerm SearchTerm)
        {
            string queryToParse = "";
            string escapedQueryString = QueryParser.Escape(SearchTerm.SearchString);

                switch(SearchTerm.Inclusion)
                {
                    case IncludeType.AllWords:
                        foreach (string word in escapedQueryString.Split(' '))
                        {
                            queryToParse += String.Format(" AND contents:{0}", word);
                        }
                        break;
                    case IncludeType.AnyWord:
                        
                        foreach (string word in escapedQueryString.Split(' '))
                        {
                            queryToParse += String.Format(" OR contents:{0}", word);
                        }

                        break;
                    case IncludeType.ExactPhrase:
                        queryToParse +=  String.Format(" AND contents:\"{0}\"", QueryParser.Escape(SearchTerm.SearchString.Trim('"')));
                        break;
                    // RegExp adds nothing, so the query text stays empty.
                    case IncludeType.RegExp:
                        //Not supported
                        break;
                }

            queryToParse = queryToParse.Trim();
            queryToParse = queryToParse.Substring(queryToParse.IndexOf(' ')+1);

            // The search itself runs inside the reader's constructor. The caller steps through
            // rows with Read and disposes the reader to release the index.
            return new SearchResultReader(PortalId, IndexDirectory(PortalId), queryToParse, SearchId);
        }

        /// <summary>
        /// Ranking is supported because each row carries the Lucene score as its Rank column.
        /// </summary>
        public override bool SupportsRanking()
        {
            return true;
        }

        /// <summary>
        /// Removes the whole Index folder and everything in it. IndexDirectoryLocation recreates
        /// the folder first if it is absent, so the delete always has a folder to remove. Any I/O
        /// failure returns false. After clearing, the next standard writer falls back to creating a
        /// fresh index.
        /// </summary>
        public override bool ClearPortalIndex(int PortalId)
        {
            try
            {
                System.IO.Directory.Delete(IndexDirectoryLocation(PortalId), true);
                return true;
            }
            catch
            {
                return false;
            }
        }




        /// <summary>
        /// Opens a writer whose Snowball stemmer matches the first two letters of the current
        /// thread culture; for example, "de-DE" gives "German". It returns null instead of a writer
        /// in three cases: an unlisted language, a culture name shorter than two characters, or an
        /// index that does not exist yet (create is false).
        /// </summary>
        private IndexWriter GetLocalizedIndexWriter(int PortalId)
        {

            IndexWriter writer = null;
            try
            {
                string lang = Thread.CurrentThread.CurrentCulture.Name.Substring(0, 2);
                switch (lang)
                {
                    case "da":
                        lang = "Danish";
                        break;
                    case "nl":
                        lang = "Dutch";
                        break;
                    case "fi":
                        lang = "Finnish";
                        break;
                    case "fr":
                        lang = "French";
                        break;
                    case "de":
                        lang = "German";
                        break;
                    case "it":
                        lang = "Italian";
                        break;
                    case "no":
                        lang = "Norwegian";
                        break;
                    case "pt":
                        lang = "Portuguese";
                        break;
                    case "ru":
                        lang = "Russian";
                        break;
                    case "es":
                        lang = "Spanish";
                        break;
                    case "sv":
                        lang = "Swedish";
                        break;
                    case "en":
                        lang = "English";
                        break;
                    default:
                        lang = "";
                        break;
                }
                if (lang != "")
                {
                    writer = new IndexWriter(IndexDirectory(PortalId), new SnowballAnalyzer(Version.LUCENE_29, lang), false, new KeepOnlyLastCommitDeletionPolicy(), IndexWriter.MaxFieldLength.UNLIMITED);
                }
            }
            catch (Exception) { }
            return writer;
        }


        /// <summary>
        /// Opens an append-mode writer with the standard analyzer. If that fails, for instance when
        /// no index exists yet, it logs the failure and reopens with create set to true, which
        /// starts a new empty index in the folder. A failure of that second attempt propagates to
        /// the caller.
        /// </summary>
        private IndexWriter GetDefaultIndexWriter(int PortalId)
        {

            try
            {
                return new IndexWriter(IndexDirectory(PortalId), new StandardAnalyzer(Version.LUCENE_29), false, new KeepOnlyLastCommitDeletionPolicy(), IndexWriter.MaxFieldLength.UNLIMITED);
            }
            catch (Exception Ex)
            {
                LoggingController.LogMessage(PortalId, LogApplications.SEARCH, Ex, SimpleLogger.Level.Error, "Writer exception");
                return new IndexWriter(IndexDirectory(PortalId), new StandardAnalyzer(Version.LUCENE_29), true, new KeepOnlyLastCommitDeletionPolicy(), IndexWriter.MaxFieldLength.UNLIMITED);
            }

        }

        /// <summary>
        /// Each add is committed at once, so a reader opened afterwards sees it. A null writer from
        /// the localized factory is ignored.
        /// </summary>
        private void AddDocumentToIndex(IndexWriter writer, Document doc)
        {
            if (writer == null) { return; }
            writer.AddDocument(doc);
            writer.Commit();
        }


    }
}
