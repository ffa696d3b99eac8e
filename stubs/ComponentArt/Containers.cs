// Stand-in for the ComponentArt.Web.UI containers (commercial controls, not to be had): Dialog, TabStrip, MultiPage,
// Splitter and ComboBox, rendered as plain divs that the client script shows, hides and switches.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Web.UI;

namespace ComponentArt.Web.UI
{
    /// <summary>Header, content or footer of a dialog set in code.</summary>
    public class DialogContent : Control { }

    /// <summary>A hidden box (over a mask when Modal) that the client shows and closes; its children are the content.</summary>
    public class Dialog : CaControl
    {
        public DialogContent Header { get; set; }
        public DialogContent Footer { get; set; }
        public string Title { get; set; }
        public bool Modal { get; set; }
        public bool AllowResize { get; set; }
        public string HeaderCssClass { get; set; }
        public string ContentCssClass { get; set; }
        public string FooterCssClass { get; set; }
        public string ModalMaskCssClass { get; set; }

        public DialogContent Content
        {
            get => Controls.OfType<DialogContent>().FirstOrDefault();
            set
            {
                Controls.Clear();
                if (value != null) Controls.Add(value);
            }
        }

        protected override void Render(HtmlTextWriter w)
        {
            if (Modal)
            {
                w.AddAttribute(HtmlTextWriterAttribute.Id, ClientObjectId + "_mask");
                w.AddAttribute(HtmlTextWriterAttribute.Class, ("ca-dialog-mask " + ModalMaskCssClass).Trim());
                w.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
                w.RenderBeginTag(HtmlTextWriterTag.Div);
                w.RenderEndTag();
            }
            AddCommonAttributes(w, "ca-dialog");
            w.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            if (AllowResize) w.AddStyleAttribute("resize", "both");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            if (Header != null || !string.IsNullOrEmpty(Title))
                Part(w, "ca-dialog-header", HeaderCssClass, x => { if (Header != null) Header.RenderControl(x); else x.WriteEncodedText(Title); });
            Part(w, "ca-dialog-content", ContentCssClass, RenderChildren);
            if (Footer != null) Part(w, "ca-dialog-footer", FooterCssClass, Footer.RenderControl);
            w.RenderEndTag();
            WriteInit(w, "Dialog", new Dictionary<string, object> { ["modal"] = Modal, ["allowResize"] = AllowResize });
        }

        static void Part(HtmlTextWriter w, string ownClass, string cssClass, Action<HtmlTextWriter> render)
        {
            w.AddAttribute(HtmlTextWriterAttribute.Class, (ownClass + " " + cssClass).Trim());
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            render(w);
            w.RenderEndTag();
        }
    }

    /// <summary>A tab, declared as a child of its TabStrip.</summary>
    public class TabStripTab : Control
    {
        public string Text
        {
            get => ViewState["Text"] as string;
            set => ViewState["Text"] = value;
        }

        public string Value { get; set; }

        /// <summary>ID of the PageView the tab shows; without it tab n shows page view n.</summary>
        public string PageViewId { get; set; }

        protected override void Render(HtmlTextWriter writer) { }
    }

    /// <summary>The children of a given type of a container control, in order; Add appends a child.</summary>
    public class ChildCollection<T> : IEnumerable<T> where T : Control
    {
        readonly Control _owner;

        internal ChildCollection(Control owner) { _owner = owner; }

        public void Add(T item) => _owner.Controls.Add(item);
        public int Count => this.Count<T>();
        public T this[int index] => this.ElementAt(index);
        public IEnumerator<T> GetEnumerator() => _owner.Controls.OfType<T>().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TabStrip : CaControl
    {
        public TabStrip() { Tabs = new ChildCollection<TabStripTab>(this); }

        public ChildCollection<TabStripTab> Tabs { get; }
        public TabStripTab SelectedTab { get; set; }

        /// <summary>ID of the MultiPage the tabs switch.</summary>
        public string MultiPageId { get; set; }

        /// <summary>Kept for the callers; the plain tab strip has no themes.</summary>
        public bool AutoTheming { get; set; }

        public TabStripTab FindItemById(string id) => Tabs.FirstOrDefault(t => t.ID == id);

        string SelectedField => ClientObjectId + "_SelectedNode";

        protected override void AddParsedSubObject(object obj)
        {
            if (!(obj is LiteralControl)) base.AddParsedSubObject(obj);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            string posted = Page != null && Page.IsPostBack ? PostedValue(SelectedField) : null;
            if (posted != null && posted.StartsWith("p_")) SelectedTab = FindItemById(posted.Substring(2)) ?? SelectedTab;
        }

        protected override void Render(HtmlTextWriter w)
        {
            var tabs = Tabs.ToList();
            var selected = SelectedTab != null && SelectedTab.Visible ? SelectedTab : tabs.FirstOrDefault(t => t.Visible);
            var multiPage = FindNear(MultiPageId) as MultiPage;
            AddCommonAttributes(w, "ca-tabstrip");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            for (int i = 0; i < tabs.Count; i++)
            {
                var tab = tabs[i];
                if (!tab.Visible) continue;
                w.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:void(0)");
                w.AddAttribute(HtmlTextWriterAttribute.Class, tab == selected ? "ca-tab ca-selected" : "ca-tab");
                w.AddAttribute("data-id", tab.ID ?? "");
                w.AddAttribute("data-value", tab.Value ?? "");
                w.AddAttribute("data-index", i.ToString(CultureInfo.InvariantCulture));
                if (!string.IsNullOrEmpty(tab.PageViewId)) w.AddAttribute("data-pv", tab.PageViewId);
                w.RenderBeginTag(HtmlTextWriterTag.A);
                w.WriteEncodedText(tab.Text ?? "");
                w.RenderEndTag();
            }
            WriteHidden(w, SelectedField, SelectedField, selected == null ? "" : "p_" + selected.ID);
            w.RenderEndTag();
            WriteInit(w, "TabStrip", new Dictionary<string, object> { ["multiPage"] = multiPage?.ClientObjectId });
        }
    }

    /// <summary>A page of a MultiPage; its children are the content.</summary>
    public class PageView : CaControl
    {
        internal bool Shown;

        protected override void Render(HtmlTextWriter w)
        {
            AddCommonAttributes(w, "ca-pageview");
            w.AddAttribute("data-sid", ID ?? "");
            if (!Shown) w.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            RenderChildren(w);
            w.RenderEndTag();
        }
    }

    /// <summary>Shows one of its PageView children.</summary>
    public class MultiPage : CaControl
    {
        public MultiPage() { PageViews = new ChildCollection<PageView>(this); }

        public ChildCollection<PageView> PageViews { get; }
        public int SelectedIndex { get; set; }

        public void SelectPageById(string id)
        {
            int i = PageViews.TakeWhile(p => p.ID != id).Count();
            if (i < PageViews.Count) SelectedIndex = i;
        }

        string SelectedField => ClientObjectId + "_SelectedIndex";

        protected override void AddParsedSubObject(object obj)
        {
            if (!(obj is LiteralControl)) base.AddParsedSubObject(obj);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (Page != null && Page.IsPostBack && int.TryParse(PostedValue(SelectedField), out int i)) SelectedIndex = i;
        }

        protected override void Render(HtmlTextWriter w)
        {
            AddCommonAttributes(w, "ca-multipage");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            int n = 0;
            foreach (var page in PageViews)
            {
                page.Shown = n++ == SelectedIndex;
                page.RenderControl(w);
            }
            WriteHidden(w, SelectedField, SelectedField, SelectedIndex.ToString(CultureInfo.InvariantCulture));
            w.RenderEndTag();
            WriteInit(w, "MultiPage", new Dictionary<string, object>());
        }
    }

    /// <summary>Holds the layout of its panes (SplitterLayout children).</summary>
    public class Splitter : CaControl
    {
        protected override void Render(HtmlTextWriter w)
        {
            AddCommonAttributes(w, "ca-splitter");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            RenderChildren(w);
            w.RenderEndTag();
        }
    }

    /// <summary>Lays its SplitterPaneContent children out side by side (Horizontal) or stacked, sized by PaneSizes.</summary>
    public class SplitterLayout : CaControl
    {
        public System.Web.UI.WebControls.Orientation Orientation { get; set; }

        /// <summary>Comma-separated CSS sizes of the panes; "*" (or a missing size) shares the rest.</summary>
        public string PaneSizes { get; set; }

        protected override void Render(HtmlTextWriter w)
        {
            bool row = Orientation == System.Web.UI.WebControls.Orientation.Horizontal;
            string[] sizes = (PaneSizes ?? "").Split(',');
            AddCommonAttributes(w, "ca-splitter-layout");
            w.AddStyleAttribute("flex-direction", row ? "row" : "column");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            var panes = Controls.OfType<SplitterPaneContent>().ToList();
            for (int i = 0; i < panes.Count; i++)
            {
                string size = i < sizes.Length ? sizes[i].Trim() : "";
                panes[i].Flex = size == "" || size == "*" ? "1 1 0" : "0 0 " + size;
                panes[i].Resize = i < panes.Count - 1 ? (row ? "horizontal" : "vertical") : null;
                panes[i].RenderControl(w);
            }
            w.RenderEndTag();
        }
    }

    public class SplitterPaneContent : CaControl
    {
        internal string Flex, Resize;

        protected override void Render(HtmlTextWriter w)
        {
            AddCommonAttributes(w, "ca-splitter-pane");
            if (Flex != null) w.AddStyleAttribute("flex", Flex);
            if (Resize != null) w.AddStyleAttribute("resize", Resize);
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            RenderChildren(w);
            w.RenderEndTag();
        }
    }

    /// <summary>A text box that drops down its children (e.g. a TreeView) when clicked.</summary>
    public class ComboBox : CaControl
    {
        public string Text { get; set; }

        /// <summary>Width of the drop-down in pixels.</summary>
        public int DropDownWidth { get; set; }

        protected override void Render(HtmlTextWriter w)
        {
            AddCommonAttributes(w, "ca-combobox");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            w.AddAttribute(HtmlTextWriterAttribute.Type, "text");
            w.AddAttribute(HtmlTextWriterAttribute.ReadOnly, "readonly");
            w.AddAttribute(HtmlTextWriterAttribute.Class, "ca-combobox-text");
            w.AddAttribute(HtmlTextWriterAttribute.Value, Text ?? "");
            w.RenderBeginTag(HtmlTextWriterTag.Input);
            w.RenderEndTag();
            w.AddAttribute(HtmlTextWriterAttribute.Class, "ca-combobox-dropdown ca-popup");
            w.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            if (DropDownWidth > 0) w.AddStyleAttribute(HtmlTextWriterStyle.Width, DropDownWidth + "px");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            RenderChildren(w);
            w.RenderEndTag();
            w.RenderEndTag();
            WriteInit(w, "ComboBox", new Dictionary<string, object>());
        }
    }
}
