// Stand-in for the Telerik upload types (commercial, not to be had): the posted files of an upload control, its
// FileUploaded event, and the progress area/manager, which render a placeholder only (files arrive with the postback).
using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using System.Web.UI;

namespace Telerik.Web.UI.Upload
{
    /// <summary>What a progress area shows.</summary>
    [Flags]
    public enum ProgressIndicators
    {
        None = 0,
        TotalProgressBar = 1,
        TotalProgress = 2,
        TotalProgressPercent = 4,
        RequestSize = 8,
        TimeElapsed = 16,
        TimeEstimated = 32,
        TransferSpeed = 64
    }
}

namespace Telerik.Web.UI
{
    /// <summary>A file posted to an upload control.</summary>
    public class UploadedFile
    {
        readonly HttpPostedFile _file;

        public UploadedFile(HttpPostedFile file) { _file = file; }

        /// <summary>The file's name on the client, without its folder.</summary>
        public string FileName => Path.GetFileName(_file.FileName);

        public void SaveAs(string fileName) => _file.SaveAs(fileName);
    }

    public class FileUploadedEventArgs : EventArgs
    {
        public FileUploadedEventArgs(UploadedFile file) { File = file; }
        public UploadedFile File { get; }
    }

    public delegate void FileUploadedEventHandler(object sender, FileUploadedEventArgs e);

    /// <summary>A file input (up to MaxFileInputsCount files); on postback its files are in UploadedFiles, each raises
    /// FileUploaded and, when TargetFolder is set, is saved there under its own name.</summary>
    public class RadAsyncUpload : Control
    {
        List<UploadedFile> _files;

        public event FileUploadedEventHandler FileUploaded;

        public int MaxFileInputsCount { get; set; } = 1;
        public string TargetFolder { get; set; }

        /// <summary>Kept for the callers: the files come with the postback, so none wait in a temporary folder.</summary>
        public string TemporaryFolder { get; set; }

        string FieldName => UniqueID ?? ClientID;

        public IList<UploadedFile> UploadedFiles
        {
            get
            {
                if (_files != null) return _files;
                _files = new List<UploadedFile>();
                var posted = Context?.Request.Files;
                if (posted != null)
                    for (int i = 0; i < posted.Count && _files.Count < MaxFileInputsCount; i++)
                        if (posted.GetKey(i) == FieldName && !string.IsNullOrEmpty(posted[i].FileName))
                            _files.Add(new UploadedFile(posted[i]));
                return _files;
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (Page == null || !Page.IsPostBack) return;
            foreach (var file in UploadedFiles)
            {
                if (!string.IsNullOrEmpty(TargetFolder))
                    file.SaveAs(Path.Combine(TargetFolder.StartsWith("~") ? HttpContext.Current.Server.MapPath(TargetFolder) : TargetFolder, file.FileName));
                FileUploaded?.Invoke(this, new FileUploadedEventArgs(file));
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page?.Form != null) Page.Form.Enctype = "multipart/form-data";
        }

        protected override void Render(HtmlTextWriter w)
        {
            w.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            w.AddAttribute(HtmlTextWriterAttribute.Type, "file");
            w.AddAttribute(HtmlTextWriterAttribute.Name, FieldName);
            if (MaxFileInputsCount > 1) w.AddAttribute("multiple", "multiple");
            w.RenderBeginTag(HtmlTextWriterTag.Input);
            w.RenderEndTag();
        }
    }

    /// <summary>Where upload progress would show: a placeholder div naming the chosen indicators.</summary>
    public class RadProgressArea : Control
    {
        public Upload.ProgressIndicators ProgressIndicators { get; set; }

        protected override void Render(HtmlTextWriter w)
        {
            w.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            w.AddAttribute(HtmlTextWriterAttribute.Class, "RadProgressArea");
            w.AddAttribute("data-indicators", ProgressIndicators.ToString());
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            w.RenderEndTag();
        }
    }

    /// <summary>Would poll AjaxUrl for progress; renders a placeholder div carrying the URL.</summary>
    public class RadProgressManager : Control
    {
        public string AjaxUrl { get; set; }

        protected override void Render(HtmlTextWriter w)
        {
            w.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            w.AddAttribute(HtmlTextWriterAttribute.Class, "RadProgressManager");
            if (!string.IsNullOrEmpty(AjaxUrl)) w.AddAttribute("data-url", AjaxUrl);
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            w.RenderEndTag();
        }
    }
}
