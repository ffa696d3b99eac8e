// Stand-in for ComponentArt.Web.UI.Upload (commercial control, not to be had): a file input in a multipart form;
// the posted files are kept in TempFileFolder until the page saves them.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;

namespace ComponentArt.Web.UI
{
    /// <summary>A posted file, stored under a temporary name.</summary>
    public class UploadedFileInfo
    {
        internal UploadedFileInfo(string fileName, string tempFileName)
        {
            FileName = fileName;
            TempFileName = tempFileName;
        }

        /// <summary>The name the file had on the client.</summary>
        public string FileName { get; }
        public string TempFileName { get; }

        public void SaveAs(string fileName) => File.Copy(TempFileName, fileName, true);
        public void Delete() => File.Delete(TempFileName);
    }

    public class UploadedFileInfoCollection : Collection<UploadedFileInfo>
    {
        internal UploadedFileInfoCollection(IList<UploadedFileInfo> files) : base(files) { }
    }

    public class UploadUploadedEventArgs : EventArgs
    {
        public UploadUploadedEventArgs(UploadedFileInfoCollection uploadedFiles) { UploadedFiles = uploadedFiles; }
        public UploadedFileInfoCollection UploadedFiles { get; }
    }

    public delegate void UploadUploadedEventHandler(object sender, UploadUploadedEventArgs e);

    public class Upload : CaControl
    {
        UploadedFileInfoCollection _files;

        public event UploadUploadedEventHandler Uploaded;

        public string TempFileFolder
        {
            get => ViewState["TempFileFolder"] as string ?? Path.GetTempPath();
            set => ViewState["TempFileFolder"] = value;
        }

        public int MaximumFileCount
        {
            get => ViewState["MaximumFileCount"] as int? ?? 1;
            set => ViewState["MaximumFileCount"] = value;
        }

        public string FileInputImageUrl
        {
            get => ViewState["FileInputImageUrl"] as string;
            set => ViewState["FileInputImageUrl"] = value;
        }

        public string FileInputHoverImageUrl
        {
            get => ViewState["FileInputHoverImageUrl"] as string;
            set => ViewState["FileInputHoverImageUrl"] = value;
        }

        string FieldName => UniqueID ?? ClientObjectId;

        /// <summary>The files posted in this request (at most MaximumFileCount), saved to TempFileFolder.</summary>
        public UploadedFileInfoCollection GetUploadedFiles()
        {
            if (_files != null) return _files;
            var list = new List<UploadedFileInfo>();
            var posted = Context?.Request.Files;
            if (posted != null)
                for (int i = 0; i < posted.Count && list.Count < MaximumFileCount; i++)
                {
                    HttpPostedFile file = posted[i];
                    if (posted.GetKey(i) != FieldName || string.IsNullOrEmpty(file.FileName)) continue;
                    string temp = Path.Combine(TempFileFolder, Guid.NewGuid().ToString("N") + ".tmp");
                    file.SaveAs(temp);
                    list.Add(new UploadedFileInfo(file.FileName, temp));
                }
            return _files = new UploadedFileInfoCollection(list);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (Page != null && Page.IsPostBack && GetUploadedFiles().Count > 0)
                Uploaded?.Invoke(this, new UploadUploadedEventArgs(GetUploadedFiles()));
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page?.Form != null) Page.Form.Enctype = "multipart/form-data";
        }

        protected override void Render(HtmlTextWriter w)
        {
            AddCommonAttributes(w, "ca-upload");
            w.RenderBeginTag(HtmlTextWriterTag.Span);
            w.RenderBeginTag(HtmlTextWriterTag.Label);
            if (!string.IsNullOrEmpty(FileInputImageUrl))
            {
                w.AddAttribute(HtmlTextWriterAttribute.Src, FileInputImageUrl);
                w.AddAttribute(HtmlTextWriterAttribute.Alt, "");
                if (!string.IsNullOrEmpty(FileInputHoverImageUrl))
                {
                    w.AddAttribute("onmouseover", "this.src=" + Json.Write(FileInputHoverImageUrl));
                    w.AddAttribute("onmouseout", "this.src=" + Json.Write(FileInputImageUrl));
                }
                w.RenderBeginTag(HtmlTextWriterTag.Img);
                w.RenderEndTag();
                w.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            }
            w.AddAttribute(HtmlTextWriterAttribute.Type, "file");
            w.AddAttribute(HtmlTextWriterAttribute.Name, FieldName);
            if (MaximumFileCount > 1) w.AddAttribute("multiple", "multiple");
            w.RenderBeginTag(HtmlTextWriterTag.Input);
            w.RenderEndTag();
            w.RenderEndTag();
            w.AddAttribute(HtmlTextWriterAttribute.Class, "ca-upload-names");
            w.RenderBeginTag(HtmlTextWriterTag.Span);
            w.RenderEndTag();
            w.RenderEndTag();
            WriteInit(w, "Upload", new Dictionary<string, object> { ["max"] = MaximumFileCount });
        }
    }
}
