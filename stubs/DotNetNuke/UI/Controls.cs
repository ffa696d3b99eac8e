// Stand-in for DNN's UI helpers and user controls (DotNetNuke.UI.Utilities, DotNetNuke.UI.UserControls,
// DotNetNuke.UI.WebControls): server controls that render plain HTML, with the members the module's code
// uses; markup registers them by namespace and assembly DotNetNuke.
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.UI.Utilities
{
    public static class ClientAPI
    {
        public enum ClientNamespaceReferences
        {
            dnn,
        }

        public static bool ClientAPIDisabled() => false;

        // Asks the user to confirm before the control posts back.
        public static void AddButtonConfirm(WebControl control, string message)
        {
            control.Attributes["onclick"] = "return confirm('" + HttpUtility.JavaScriptStringEncode(message ?? "") + "');";
        }

        public static void RegisterClientScriptBlock(Page page, string key, string script)
        {
            page.ClientScript.RegisterClientScriptBlock(typeof(ClientAPI), key, script, false);
        }

        // The client namespace object the module's scripts hang their code on.
        public static void RegisterClientReference(Page page, ClientNamespaceReferences reference)
        {
            page.ClientScript.RegisterClientScriptBlock(typeof(ClientAPI), "dnn.namespace", "window.dnn = window.dnn || {};", true);
        }
    }
}

namespace DotNetNuke.UI.UserControls
{
    internal static class ControlText
    {
        // The LocalResourceFile of the module control the control sits in.
        public static string ResourceFile(Control control)
        {
            for (var parent = control.Parent; parent != null; parent = parent.Parent)
                if (parent is PortalModuleBase module) return module.LocalResourceFile;
            return null;
        }

        public static string Localize(string key, string resourceFile, string fallback)
        {
            if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty(resourceFile)) return fallback;
            var text = Localization.GetString(key, resourceFile);
            return string.IsNullOrEmpty(text) ? fallback : text;
        }
    }

    // A field label: <label for="…">text + Suffix</label>, its text and help taken from
    // <ResourceKey or ID>.Text / .Help in its own LocalResourceFile or the module's.
    public class LabelControl : UserControl
    {
        public string ResourceKey { get; set; } = "";
        public string ControlName { get; set; } = "";
        public string Suffix { get; set; } = "";
        public string LocalResourceFile { get; set; }

        protected override void Render(HtmlTextWriter writer)
        {
            var resourceFile = string.IsNullOrEmpty(LocalResourceFile) ? ControlText.ResourceFile(this) : LocalResourceFile;
            var key = string.IsNullOrEmpty(ResourceKey) ? ID : ResourceKey;
            var target = string.IsNullOrEmpty(ControlName) ? null : NamingContainer?.FindControl(ControlName);
            var help = ControlText.Localize(key + ".Help", resourceFile, "");
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (target != null) writer.AddAttribute(HtmlTextWriterAttribute.For, target.ClientID);
            if (!string.IsNullOrEmpty(help)) writer.AddAttribute(HtmlTextWriterAttribute.Title, help);
            writer.RenderBeginTag(HtmlTextWriterTag.Label);
            writer.WriteEncodedText(ControlText.Localize(key + ".Text", resourceFile, "") + Suffix);
            writer.RenderEndTag();
        }
    }

    // A section heading (Text, or ResourceKey.Text from the module's resources) whose click shows or
    // hides the block named by Section.
    public class SectionHeadControl : UserControl
    {
        public string Text { get; set; } = "";
        public string ResourceKey { get; set; } = "";
        public string Section { get; set; } = "";
        public bool IsExpanded { get; set; } = true;
        public bool IncludeRule { get; set; }

        private Control Target => string.IsNullOrEmpty(Section) ? null : NamingContainer?.FindControl(Section);

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (!IsExpanded && Target is WebControl web) web.Style[HtmlTextWriterStyle.Display] = "none";
            else if (!IsExpanded && Target is System.Web.UI.HtmlControls.HtmlControl html) html.Style[HtmlTextWriterStyle.Display] = "none";
        }

        protected override void Render(HtmlTextWriter writer)
        {
            var target = Target;
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (target != null)
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick,
                    "var s=document.getElementById('" + target.ClientID + "');if(s){s.style.display=s.style.display=='none'?'':'none';}");
            writer.RenderBeginTag(HtmlTextWriterTag.H3);
            writer.WriteEncodedText(ControlText.Localize(string.IsNullOrEmpty(ResourceKey) ? "" : ResourceKey + ".Text", ControlText.ResourceFile(this), Text));
            writer.RenderEndTag();
            if (IncludeRule) writer.Write("<hr />");
        }
    }

    // The HTML editor: a text area holding the HTML.
    [ValidationProperty("Text")]
    public class TextEditor : TextBox
    {
        public TextEditor()
        {
            TextMode = TextBoxMode.MultiLine;
        }
    }
}

namespace DotNetNuke.UI.WebControls
{
    // A rich-text field: a text area whose Value is the HTML.
    [ValidationProperty("Value")]
    public class DNNRichTextEditControl : TextBox
    {
        public DNNRichTextEditControl()
        {
            TextMode = TextBoxMode.MultiLine;
        }

        public string Value
        {
            get { return Text; }
            set { Text = value; }
        }
    }
}
