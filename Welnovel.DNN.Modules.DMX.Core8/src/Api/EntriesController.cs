/*
 * Entry endpoints. Upload adds posted files to the current collection. It replaces an existing
 * file of the same name only when the user can edit it and it is not locked, and it reports each
 * name as uploaded, replaced or blocked. Permissions returns the current user's ContextSecurity
 * for an entry. Download may redirect to a URL from EntryToSend, a hyperlink target or a storage
 * direct link. Otherwise it streams the stored file with an ETag, Last-Modified, and byte ranges
 * when seekable.
 */
using Welnovel.DNN.Modules.DMX.Core8.Common;
using Welnovel.DNN.Modules.DMX.Entities.Entries;
using Welnovel.DNN.Modules.DMX.Security;
using DotNetNuke.Web.Api;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Web;
using System.IO;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using System.Net.Http;
using System.Net.Http.Headers;
using Welnovel.DNN.Modules.DMX.Services.Logging;
using Welnovel.DNN.Modules.DMX.Services.Storage;

namespace Welnovel.DNN.Modules.DMX.Core8.Api {
    public class EntriesController : DmxApiController {

        #region Constants
        /// <summary>
        /// Download passes the two method names to AcceptVerbs and writes Accept-Ranges as either
        /// bytes or none.
        /// </summary>
        private const string HTTP_HEADER_ACCEPT_RANGES = "Accept-Ranges";
        private const string HTTP_HEADER_ACCEPT_RANGES_BYTES = "bytes";
        private const string HTTP_HEADER_ACCEPT_RANGES_NONE = "none";
        private const string HTTP_HEADER_CONTENT_DISPOSITION = "Content-Disposition";
        private const string HTTP_HEADER_CONTENT_TYPE = "Content-Type";
        private const string HTTP_HEADER_CONTENT_RANGE = "Content-Range";
        private const string HTTP_HEADER_CONTENT_LENGTH = "Content-Length";
        private const string HTTP_HEADER_ENTITY_TAG = "ETag";
        private const string HTTP_HEADER_LAST_MODIFIED = "Last-Modified";
        private const string HTTP_HEADER_RANGE = "Range";
        private const string HTTP_HEADER_IF_RANGE = "If-Range";
        private const string HTTP_HEADER_IF_MATCH = "If-Match";
        private const string HTTP_HEADER_IF_NONE_MATCH = "If-None-Match";
        private const string HTTP_HEADER_IF_MODIFIED_SINCE = "If-Modified-Since";
        private const string HTTP_HEADER_IF_UNMODIFIED_SINCE = "If-Unmodified-Since";
        private const string HTTP_HEADER_UNLESS_MODIFIED_SINCE = "Unless-Modified-Since";
        private const string HTTP_METHOD_GET = "GET";
        private const string HTTP_METHOD_HEAD = "HEAD";
        #endregion

        [System.Web.Http.HttpPost]
        [ValidateAntiForgeryToken]
        [DmxAuthorize(SecurityLevel = SecurityAccessLevel.Upload)]
        public HttpResponseMessage Upload() {
            var response = new UploadResponse();
            for (var f = 0; f < HttpContext.Current.Request.Files.Count; f++) {
                var file = HttpContext.Current.Request.Files[f];
                // The name is reduced to its leaf and cleaned of illegal characters before the
                // checks. The response lists therefore report the cleaned name.
                var filename = Globals.RemoveIllegalCharacters(Path.GetFileName(file.FileName));
                // Check AllowedExtensions
                if (!DMXModuleContext.Settings.PortalSettings.AllowAllFileTypes && !FileUtilities.IsAllowedExtension(filename)) {
                    // Disallowed extensions share the Blocked list with locked or non-editable
                    // files, so the response does not tell these cases apart.
                    response.Blocked.Add(filename);
                    continue;
                }



                // A lookup by name in this collection decides between adding a new file and
                // replacing an existing one.
                var entryInfo = API.GetFileInFolder(PortalSettings.PortalId, CollectionId(), filename, "", true); //Check if file exists
                if (entryInfo == null) {
                    API.AddFile(PortalSettings.PortalId, CollectionId(), file.InputStream, filename, Path.GetFileNameWithoutExtension(filename), ServiceLocator<IUserController, UserController>.Instance.GetCurrentUserInfo(), null);
                    response.Uploaded.Add(filename);
                }
                else {
                    var security = new ContextSecurity(CurrentUser(), entryInfo.EntryId);
                    // A replace needs edit rights on that entry and an unlocked entry. Otherwise
                    // the file is only reported as blocked.
                    if (!security.CanEdit || entryInfo.IsLocked) {
                        response.Blocked.Add(filename);
                    }
                    else {
                        // The name is fully qualified because this controller is also called
                        // EntriesController. The existing title is kept.
                        Welnovel.DNN.Modules.DMX.Entities.Entries.EntriesController.SimplifiedReplace(PortalSettings.PortalId, entryInfo.EntryId, file, filename, entryInfo.Title, ServiceLocator<IUserController, UserController>.Instance.GetCurrentUserInfo(), false);
                        response.Replaced.Add(filename);
                    }
                }
            }
            return Request.CreateResponse(HttpStatusCode.OK, response);
        }

        /// <summary>
        /// The lists start empty, so all three arrays appear in the JSON even when nothing falls
        /// into them.
        /// </summary>
        public class UploadResponse {
            public List<string> Uploaded { get; set; } = new List<string>();
            public List<string> Replaced { get; set; } = new List<string>();
            public List<string> Blocked { get; set; } = new List<string>();
        }

        [System.Web.Http.HttpGet]
        [System.Web.Http.AllowAnonymous]
        public HttpResponseMessage Permissions() {
            // Anonymous callers are allowed. The flags come from ContextSecurity for whatever
            // CurrentUser returns, for the entry id of the request.
            var response = new PermissionsResponse();
            response.EntryId = EntryId();
            var user = CurrentUser();
            response.Permissions = new ContextSecurity(user, response.EntryId);
            return Request.CreateResponse(HttpStatusCode.OK, response);
        }
        // The stored file of an entry (EntryId) or of a direct-access key (key), as the module's
        // EntryToSend resolves it: the version the user may see, inline or as an attachment by its
        // extension, a byte range when the storage can seek.
        [System.Web.Http.AcceptVerbs(HTTP_METHOD_GET, HTTP_METHOD_HEAD)]
        [System.Web.Http.AllowAnonymous]
        public HttpResponseMessage Download() {
            var portalId = PortalSettings.PortalId;
            // The key query value is optional and becomes "" when it is absent.
            var key = HttpUtility.ParseQueryString(Request.RequestUri.Query)["key"] ?? "";
            var user = CurrentUser();
            var toSend = new Welnovel.DNN.Modules.DMX.Common.EntryToSend(portalId, EntryId(), user, key, true, "");
            if (toSend.ErrorCode == 404) return Request.CreateResponse(HttpStatusCode.NotFound);
            if (toSend.ErrorCode == 401) return AccessViolation("");
            var entry = toSend.Entry;
            // Redirect order: EntryToSend's RedirectUrl first, then a hyperlink entry's target
            // held in entry.Entry. Last comes a storage direct link, and only when the entry lives
            // in the portal's current provider and that provider supports direct links.
            var redirect = toSend.RedirectUrl != "" ? toSend.RedirectUrl : entry.IsHyperlink ? entry.Entry : "";
            var storage = StorageProvider.Instance(portalId);
            if (redirect == "" && entry.StorageProviderID == storage.ProviderID && storage.SupportsDirectLinks(portalId)) {
                redirect = storage.RetrieveDirectLink(portalId, entry.Entry, entry.OriginalFileName, toSend.MimeType);
            }
            if (redirect != "") {
                var moved = Request.CreateResponse(HttpStatusCode.Redirect);
                // RelativeOrAbsolute lets a relative stored URL be used as the Location.
                moved.Headers.Location = new Uri(redirect, UriKind.RelativeOrAbsolute);
                return moved;
            }
            var stream = storage.RetrieveFile(entry);
            if (stream == null) return Request.CreateResponse(HttpStatusCode.NotFound);

            var mimeType = new MediaTypeHeaderValue(toSend.MimeType);
            // The strong tag joins EntryId and LastModified ticks. For example, entry 42 with
            // ticks 100 gives "42-100", and the tag changes whenever LastModified does.
            var tag = new EntityTagHeaderValue("\"" + entry.EntryId + "-" + entry.LastModified.Ticks + "\"");
            var seekable = storage.SupportSeeks && stream.CanSeek;
            // A range is served only from a seekable file, and with If-Range only while the file is the one named.
            var range = seekable ? Request.Headers.Range : null;
            var ifRange = Request.Headers.IfRange;
            // An If-Range date is compared in whole seconds, because HTTP dates carry no
            // fractions. A tag or date that does not match drops the range, so the full file is
            // sent with 200.
            if (ifRange != null && (ifRange.EntityTag != null ? ifRange.EntityTag.Tag != tag.Tag : ifRange.Date?.ToUnixTimeSeconds() != new DateTimeOffset(entry.LastModified).ToUnixTimeSeconds())) {
                range = null;
            }
            // Only GET requests starting at byte 0 are logged. HEAD requests and resumed chunks
            // therefore do not add further download records.
            if (Request.Method.Method == HTTP_METHOD_GET && (range == null || range.Ranges.First().From.GetValueOrDefault() == 0)) {
                var entryId = entry.EntryId;
                LoggingController.Log(portalId, ref entryId, user.UserID, "Download");
            }
            HttpResponseMessage response;
            try {
                // ByteRangeStreamContent throws InvalidByteRangeException when no requested range
                // fits the stream. The stream is then disposed, and the error response is built
                // from that exception.
                response = range == null
                    ? new HttpResponseMessage(HttpStatusCode.OK) { Content = new StreamContent(stream) }
                    : new HttpResponseMessage(HttpStatusCode.PartialContent) { Content = new ByteRangeStreamContent(stream, range, mimeType) };
            }
            catch (InvalidByteRangeException e) {
                stream.Dispose();
                return Request.CreateErrorResponse(e);
            }
            response.Headers.Add(HTTP_HEADER_ACCEPT_RANGES, seekable ? HTTP_HEADER_ACCEPT_RANGES_BYTES : HTTP_HEADER_ACCEPT_RANGES_NONE);
            response.Headers.ETag = tag;
            response.Content.Headers.LastModified = entry.LastModified;
            // A partial response takes its content type from ByteRangeStreamContent, which was
            // given the mime type.
            if (range == null) response.Content.Headers.ContentType = mimeType;
            // The disposition type is EntryToSend's DownloadMethod, or attachment when that is
            // empty. The file name is the entry's original file name.
            response.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue(toSend.DownloadMethod == "" ? "attachment" : toSend.DownloadMethod) { FileName = entry.OriginalFileName };
            return response;
        }

        public class PermissionsResponse {
            public int EntryId { get; set; }
            public ContextSecurity Permissions { get; set; }
        }
    }
}
