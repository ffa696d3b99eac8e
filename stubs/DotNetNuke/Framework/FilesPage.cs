// Stand-in for the DNN host's file management page (~/Files.aspx here), for the portal's administrators and
// superusers: the portal's folders, or for ?folder=<path> that folder's sub-folders and files as its mapping's
// folder provider lists them (FolderManager), a file's contents for &file=<name> and an uploaded file added
// to the folder (FileManager).
using System;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.FileSystem;

namespace DotNetNuke.Framework
{
    public class FilesPage : Page
    {
        private IFolderInfo _folder;
        private string _message = "";

        private static string Link(string folder, string file = null) =>
            "Files.aspx?folder=" + HttpUtility.UrlEncode(folder) + (file == null ? "" : "&amp;file=" + HttpUtility.UrlEncode(file));

        private void Stop(int status, string message)
        {
            Response.StatusCode = status;
            Response.Write(HttpUtility.HtmlEncode(message));
            Response.End();
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            var portal = PortalSettings.Current;
            var user = UserController.GetCurrentUserInfo();
            if (user.UserID < 0) Response.Redirect("~/Default.aspx?ctl=Login&returnurl=" + HttpUtility.UrlEncode(Request.RawUrl), true);
            if (!user.IsInRole(portal.AdministratorRoleName)) Stop(403, "Access denied.");
            if (Request.QueryString["folder"] == null) return;
            _folder = FolderManager.Instance.GetFolder(portal.PortalId, Request.QueryString["folder"]);
            if (_folder == null) Stop(404, "No folder " + Request.QueryString["folder"]);
            var upload = Request.Files["file"];
            if (upload != null && upload.FileName != "")
            {
                try { FileManager.Instance.AddFile(_folder, Path.GetFileName(upload.FileName), upload.InputStream); }
                catch (Exception exc) { _message = exc.Message; }
                if (_message == "") Response.Redirect(Request.RawUrl, true);
            }
            var name = Request.QueryString["file"];
            if (name == null) return;
            var file = FolderManager.Instance.GetFiles(_folder).FirstOrDefault(f => f.FileName == name);
            if (file == null) Stop(404, "No file " + name);
            Response.ContentType = "application/octet-stream";
            Response.AddHeader("Content-Disposition", "attachment; filename=\"" + name.Replace("\"", "") + "\"");
            using (var content = FileManager.Instance.GetFileContent(file)) content.CopyTo(Response.OutputStream);
            Response.End();
        }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write("<!DOCTYPE html><html><head><title>Files</title></head><body><p><a href=\"Default.aspx\">" +
                         HttpUtility.HtmlEncode(PortalSettings.Current.PortalName) + "</a> | <a href=\"Files.aspx\">Folders</a></p>");
            var folders = _folder == null ? FolderManager.Instance.GetFolders(PortalSettings.Current.PortalId) : FolderManager.Instance.GetFolders(_folder);
            writer.Write("<h1>" + HttpUtility.HtmlEncode(_folder == null ? "Folders" : _folder.FolderPath) + "</h1><ul class=\"folders\">");
            foreach (var folder in folders) writer.Write("<li><a href=\"" + Link(folder.FolderPath) + "\">" + HttpUtility.HtmlEncode(folder.FolderPath) + "</a></li>");
            writer.Write("</ul>");
            if (_folder != null)
            {
                writer.Write("<h2>Files</h2><ul class=\"files\">");
                foreach (var file in FolderManager.Instance.GetFiles(_folder))
                    writer.Write("<li><a href=\"" + Link(_folder.FolderPath, file.FileName) + "\">" + HttpUtility.HtmlEncode(file.FileName) + "</a></li>");
                writer.Write("</ul><form method=\"post\" enctype=\"multipart/form-data\"><input type=\"file\" name=\"file\" /> <input type=\"submit\" value=\"Upload\" /></form>" +
                             "<p class=\"NormalRed\">" + HttpUtility.HtmlEncode(_message) + "</p>");
            }
            writer.Write("</body></html>");
        }
    }
}
