using Welnovel.DNN.Modules.DMX.Core8.Common;
using Welnovel.DNN.Modules.DMX.Entities.Entries;
using Welnovel.DNN.Modules.DMX.Security;
using DotNetNuke.Web.Api;
using System;
using System.Collections.Generic;
using System.Net;
using System.Web;
using System.IO;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using System.Net.Http;

namespace Welnovel.DNN.Modules.DMX.Core8.Api {
    public class EntriesController : DmxApiController {

        #region Constants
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
                var filename = Globals.RemoveIllegalCharacters(Path.GetFileName(file.FileName));
                // Check AllowedExtensions
                if (!DMXModuleContext.Settings.PortalSettings.AllowAllFileTypes && !FileUtilities.IsAllowedExtension(filename)) {
                    response.Blocked.Add(filename);
                    continue;
                }



                var entryInfo = API.GetFileInFolder(PortalSettings.PortalId, CollectionId(), filename, "", true); //Check if file exists
                if (entryInfo == null) {
                    API.AddFile(PortalSettings.PortalId, CollectionId(), file.InputStream, filename, Path.GetFileNameWithoutExtension(filename), ServiceLocator<IUserController, UserController>.Instance.GetCurrentUserInfo(), null);
                    response.Uploaded.Add(filename);
                }
                else {
                    var security = new ContextSecurity(CurrentUser(), entryInfo.EntryId);
                    if (!security.CanEdit || entryInfo.IsLocked) {
                        response.Blocked.Add(filename);
                    }
                    else {
                        Welnovel.DNN.Modules.DMX.Entities.Entries.EntriesController.SimplifiedReplace(PortalSettings.PortalId, entryInfo.EntryId, file, filename, entryInfo.Title, ServiceLocator<IUserController, UserController>.Instance.GetCurrentUserInfo(), false);
                        response.Replaced.Add(filename);
                    }
                }
            }
            return Request.CreateResponse(HttpStatusCode.OK, response);
        }

        public class UploadResponse {
            public List<string> Uploaded { get; set; } = new List<string>();
            public List<string> Replaced { get; set; } = new List<string>();
            public List<string> Blocked { get; set; } = new List<string>();
        }

        [System.Web.Http.HttpGet]
        [System.Web.Http.AllowAnonymous]
        public HttpResponseMessage Permissions() {
            var response = new PermissionsResponse();
            response.EntryId = EntryId();
            var user = CurrentUser();
            response.Permissions = new ContextSecurity(user, response.EntryId);
            return Request.CreateResponse(HttpStatusCode.OK, response);
        }
        public class PermissionsResponse {
            public int EntryId { get; set; }
            public ContextSecurity Permissions { get; set; }
        }
    }
}
