/*
 * Handles uploads from a jQuery-File-Upload style client. Each file is stored in the upload folder
 * as <key>.resources, where the key is a timestamp-based name. A status list for each upload
 * (name, key, size, error) is kept as JSON in <uploadid>.resources in the same folder. UploadFile
 * reads that list and then either saves every posted file whole or writes one chunk at an offset
 * when Content-Range is present. It then writes the list back. Delete removes a file and its
 * status entry. Status reads and writes swallow errors, so a missing or unreadable status file
 * acts as an empty list.
 */
using Welnovel.DNN.Modules.DMX.Common;
using Welnovel.DNN.Modules.DMX.Core8.Common;
using Welnovel.DNN.Modules.DMX.Entities.Entries;
using DotNetNuke.Web.Api;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Net.Http;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;

namespace Welnovel.DNN.Modules.DMX.Core8.Api {
    public class BlueImpController : DmxApiController {

        // Using as Example: https://github.com/blueimp/jQuery-File-Upload/blob/master/server/gae-python/main.py
        public class FilesStatus {
            /// <summary>
            /// name is the client's file name and is how entries are matched within a list. key is
            /// the stored file name without folder or extension. size is the stored length in
            /// bytes. error is set for rejected or failed files.
            /// </summary>
            public string name { get; set; }
            public string key { get; set; }
            public int size { get; set; }
            public string error { get; set; }
            public FilesStatus(string fileName, string fileKey, int fileLength) {
                name = fileName;
                key = fileKey;
                size = fileLength;
            }
        }
        [System.Web.Http.HttpPost]
        [ValidateAntiForgeryToken]
        [DmxAuthorize(SecurityLevel = SecurityAccessLevel.Upload)]
        public HttpResponseMessage UploadFile() {
            List<FilesStatus> statuses = new List<FilesStatus>();
            // Without an uploadid header, the list starts empty and is not saved. Each chunk of a
            // chunked upload then gets a fresh key instead of continuing the same stored file.
            string uploadId = HttpContext.Current.Request.Headers["uploadid"];
            if (uploadId != null) {
                statuses = ReadFileStatuses(uploadId);
            }
            HandleUploadFile(HttpContext.Current, ref statuses);
            if (uploadId != null) {
                SaveFileStatuses(uploadId, statuses);
            }
            return Request.CreateResponse(HttpStatusCode.OK, statuses);
        }

        public class DeleteDTO {
            public string id { get; set; }
            public string name { get; set; }
        }

        [System.Web.Http.HttpPost]
        [ValidateAntiForgeryToken]
        [DmxAuthorize(SecurityLevel = SecurityAccessLevel.Upload)]
        public HttpResponseMessage Delete(DeleteDTO data) {
            List<FilesStatus> statuses = new List<FilesStatus>();
            var id = data.id;
            statuses = ReadFileStatuses(id);
            // The stored file is found through the status entry whose name matches. Delete errors
            // are ignored, so the entry is dropped from the list either way.
            var fileKey = statuses.FirstOrDefault(s => s.name == data.name).key;
            var filepath = UploadFilePath(fileKey);
            try {
                File.Delete(filepath);
            }catch { 
                // No Need to Handle
            }
            var statusesafterdeletion = statuses.Where(s => s.name!=data.name).ToList();
            SaveFileStatuses(id, statusesafterdeletion);
            return Request.CreateResponse(HttpStatusCode.OK, statusesafterdeletion);
        }


        private string StatusFileName(string id) {
            return UploadFilePath(id);
        }

        private string UploadFilePath(string key) {
            // Path.GetFileName strips any directory part from the key, and a null key becomes an
            // empty name. For example, key abc gives the mapped upload path followed directly by
            // abc.resources.
            return string.Format("{0}{1}.resources", Paths.GetMappedPath(Paths.PathTypes.Upload), Path.GetFileName(key ?? ""));
        }

        /// <summary>
        /// Returns an empty list when the status file does not exist or its JSON cannot be read.
        /// </summary>
        public List<FilesStatus> ReadFileStatuses(string id) {
            var filepath = StatusFileName(id);
            if (!File.Exists(filepath)) {
                return new List<FilesStatus>();
            }
            try {
                return JsonConvert.DeserializeObject<List<FilesStatus>>(File.ReadAllText(filepath));
            }
            catch {
                return new List<FilesStatus>();
            }
        }

        private void SaveFileStatuses(string id, List<FilesStatus> statuses) {
            try {
                File.WriteAllText(StatusFileName(id), JsonConvert.SerializeObject(statuses));
            }
            catch { 
                // No Need to Handle
            }
        }



        private void HandleUploadFile(HttpContext context, ref List<FilesStatus> statuses) {
            NameValueCollection headers = context.Request.Headers;
            // No Content-Range header means a plain post of whole files. Otherwise the request is
            // one chunk of a single file, named by the quoted filename in Content-Disposition. A
            // chunk without that quoted filename changes nothing.
            if (string.IsNullOrEmpty(headers["Content-Range"]))
            {
                UploadWholeFiles(context, ref statuses);
            }
            else
            {

                Match match = Regex.Match(headers["Content-Disposition"], "filename=\"([^\"]+)\"");
                if (match.Success)
                {
                    UploadPartialFile(match.Groups[1].Value, context, ref statuses);
                }
            }
        }


        private void UploadPartialFile(string fileName, HttpContext context, ref List<FilesStatus> statuses) {
            // The directory part is stripped before URL-decoding, so the stored name is the
            // decoded leaf name.
            fileName = HttpUtility.UrlDecode(Path.GetFileName(fileName));

            if (!DMXModuleContext.Settings.PortalSettings.AllowAllFileTypes && !FileUtilities.IsAllowedExtension(fileName)) {
                AddErrorToStatuses(ref statuses, fileName, String.Format(Localization.GetExceptionMessage("AddFileExtensionNotAllowed", "The extension '{0}' is not allowed. The file has not been added."), Path.GetExtension(fileName)));
                return;
            }


            string randomkey = "";
            // Chunks carrying the same name reuse the key already in the list, so they all land in
            // one stored file.
            var status = statuses.FirstOrDefault(s => s.name == fileName);
            if (status != null) {
                randomkey = status.key;
            } else { 
                randomkey = GetNewFilekey();
            }
            var path = UploadFilePath(randomkey);
            long offset = 0;
            // A header like "bytes 1024-2047/5000" gives offset 1024. A missing or unmatched value
            // writes from 0.
            Match range = Regex.Match(context.Request.Headers["Content-Range"] ?? "", @"bytes (\d+)-");
            if (range.Success) offset = Convert.ToInt64(range.Groups[1].Value);

            // Only the first posted file of a chunk request is read.
            using (var inputStream = context.Request.Files[0].InputStream) {
                using (System.IO.FileStream fs = new FileStream(path, FileMode.OpenOrCreate, FileAccess.Write)) {
                    // A file longer than the offset is cut back to it, so a resent chunk
                    // overwrites from its start and any bytes after it are dropped. Seek then
                    // positions the write at the offset.
                    if (offset < fs.Length) fs.SetLength(offset);
                    fs.Seek(offset, SeekOrigin.Begin);
                    var buffer = new byte[1024];

                    var l = inputStream.Read(buffer, 0, 1024);
                    while (l > 0) {
                        fs.Write(buffer, 0, l);
                        l = inputStream.Read(buffer, 0, 1024);
                    }
                    fs.Flush();
                    fs.Close();
                }
            }
            var fileinfo = new FileInfo(path);
            // The old entry for this name is replaced, and size is the whole stored file so far.
            // For example, after chunks 0-1023 and 1024-2047, size is 2048.
            statuses = statuses.Where(s => s.name != fileName).ToList();
            statuses.Add(new FilesStatus(fileName, randomkey, Convert.ToInt32(fileinfo.Length)));
        }

        private void UploadWholeFiles(HttpContext context, ref List<FilesStatus> statuses) {
            for (int i = 0; i < context.Request.Files.Count; i++) {
                // Each file gets up to 10 save attempts.
                UploadWholeFile(context.Request.Files[i], ref statuses, 10);
            }
        }
        private void UploadWholeFile(HttpPostedFile file, ref List<FilesStatus> statuses, int retries) {
            // When the attempts are used up, the method returns without adding any status for the
            // file.
            if (retries == 0) return;

            // A new key is drawn on every attempt, including retries.
            string randomkey = GetNewFilekey();
            var fileName = Path.GetFileName(file.FileName);

            // Unless the portal allows all file types, a disallowed extension is recorded as an
            // error status and nothing is saved.
            if (!DMXModuleContext.Settings.PortalSettings.AllowAllFileTypes && !FileUtilities.IsAllowedExtension(fileName)) {
                AddErrorToStatuses(ref statuses, fileName, String.Format(Localization.GetExceptionMessage("AddFileExtensionNotAllowed", "The extension '{0}' is not allowed. The file has not been added."), Path.GetExtension(fileName)));
                return;
            }

            // Builds the same path shape as UploadFilePath, with the generated key used directly.
            var filepath = Paths.GetMappedPath(Paths.PathTypes.Upload) + randomkey + ".resources";
            try {
                file.SaveAs(filepath);
            }
            catch (IOException) {
                //something else was accessing that file at time of copy - happens on Windws 7
                Thread.Sleep(500);
                // After an IOException, the method waits 500 ms and tries again with one attempt
                // fewer.
                UploadWholeFile(file, ref statuses, retries - 1);
                return;
            }
            catch (Exception e) {
                // Any other failure is logged and reported as an error on this file's status.
                Exceptions.LogException(e);
                AddErrorToStatuses(ref statuses, fileName, e.Message);
                return;
            }

            // The size comes from the posted file's ContentLength.
            statuses.Add(new FilesStatus(fileName, randomkey, file.ContentLength));
        }

        private string GetNewFilekey() {
            // The key is the local time to the second, formatted yyyyMMdd-HHmmss. If
            // <stamp>.resources exists, the smallest free counter is appended. For example, if
            // <stamp>.resources and <stamp>0.resources both exist, the key becomes <stamp>1.
            var randomkey = String.Format("{0:yyyyMMdd}-{0:HHmmss}", DateTime.Now);
            var folderPath = Paths.GetMappedPath(Paths.PathTypes.Upload);
            var filepath = folderPath + randomkey + ".resources";

            if (File.Exists(filepath)) {
                var i = 0;
                while (File.Exists(folderPath + randomkey + i + ".resources")) i++;
                randomkey = randomkey + i;
            }
            return randomkey;
        }

        /// <summary>
        /// An unknown name gets a new entry with an empty key and size 0. Otherwise the error is
        /// set on the first entry with that name, keeping its key and size.
        /// </summary>
        private void AddErrorToStatuses(ref List<FilesStatus> statuses, string fileName, string errorMessage) {
            if (statuses.Count(s => s.name == fileName) == 0) {
                statuses.Add(new FilesStatus(fileName, "", 0) { error = errorMessage });
            }
            else {
                statuses.FirstOrDefault(s => s.name == fileName).error = errorMessage;
            }
        }
    }
}
