// Stand-in for ComponentArt.Web.UI.TreeView/TreeViewNode (commercial controls, not to be had): a tree rendered as
// nested lists; the client keeps the tree (as edited in the browser) in a hidden field that is read back on postback.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Web.UI;

namespace ComponentArt.Web.UI
{
    public class TreeViewNode : NavigationNode
    {
        public TreeViewNode() { Nodes = new TreeViewNodeCollection(this); }

        public TreeViewNodeCollection Nodes { get; }
        public TreeViewNode ParentNode { get; internal set; }
        public bool Expanded { get; set; }
        public bool ShowCheckBox { get; set; }
        public bool Checked { get; set; }
        public bool DraggingEnabled { get; set; } = true;
        public bool DroppingEnabled { get; set; } = true;
        public string RowCssClass { get; set; }

        /// <summary>URL the client loads this node's children from when it is first expanded.</summary>
        public string ContentCallbackUrl { get; set; }
    }

    public class TreeViewNodeCollection : Collection<TreeViewNode>
    {
        readonly TreeViewNode _owner;

        internal TreeViewNodeCollection(TreeViewNode owner) { _owner = owner; }

        protected override void InsertItem(int index, TreeViewNode item)
        {
            item.ParentNode = _owner;
            base.InsertItem(index, item);
        }

        protected override void SetItem(int index, TreeViewNode item)
        {
            item.ParentNode = _owner;
            base.SetItem(index, item);
        }
    }

    public class TreeView : CaControl, IPostBackDataHandler
    {
        public TreeViewNodeCollection Nodes { get; } = new TreeViewNodeCollection(null);
        public TreeViewNode SelectedNode { get; set; }

        /// <summary>Prefix of the nodes' ImageUrl ("~/" resolved to the application's root).</summary>
        public string ImagesBaseUrl { get; set; }

        string BaseUrl => (ImagesBaseUrl ?? "").StartsWith("~") ? ResolveUrl(ImagesBaseUrl) : ImagesBaseUrl ?? "";

        /// <summary>Nodes with DraggingEnabled can be dragged onto nodes with DroppingEnabled.</summary>
        public bool DragAndDropEnabled { get; set; }

        public TreeViewNode FindNodeById(string id) => Find(Nodes, id);

        static TreeViewNode Find(IEnumerable<TreeViewNode> nodes, string id)
        {
            foreach (var n in nodes)
            {
                if (n.ID == id) return n;
                var found = Find(n.Nodes, id);
                if (found != null) return found;
            }
            return null;
        }

        string DataFieldName => UniqueID ?? ClientObjectId;

        protected override void Render(HtmlTextWriter w)
        {
            AddCommonAttributes(w, "ca-tree");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            RenderNodes(w, Nodes);
            WriteHidden(w, DataFieldName, ClientObjectId + "_data", null);
            w.RenderEndTag();
            WriteInit(w, "TreeView", new Dictionary<string, object>
            {
                ["imagesBaseUrl"] = BaseUrl,
                ["dragAndDrop"] = DragAndDropEnabled
            });
        }

        void RenderNodes(HtmlTextWriter w, IList<TreeViewNode> nodes)
        {
            w.RenderBeginTag(HtmlTextWriterTag.Ul);
            foreach (var n in nodes) RenderNode(w, n);
            w.RenderEndTag();
        }

        void RenderNode(HtmlTextWriter w, TreeViewNode n)
        {
            bool expandable = n.Nodes.Count > 0 || !string.IsNullOrEmpty(n.ContentCallbackUrl);
            string state = !expandable ? "ca-leaf" : n.Expanded ? "ca-expanded" : "ca-collapsed";
            w.AddAttribute(HtmlTextWriterAttribute.Class, string.Join(" ", new[] { "ca-node", state,
                n == SelectedNode ? "ca-selected" : null, n.Enabled ? null : "ca-disabled", n.CssClass }.Where(s => !string.IsNullOrEmpty(s))));
            w.AddAttribute("data-id", n.ID ?? "");
            w.AddAttribute("data-value", n.Value ?? "");
            w.AddAttribute("data-img", n.ImageUrl ?? "");
            w.AddAttribute("data-row", n.RowCssClass ?? "");
            w.AddAttribute("data-css", n.CssClass ?? "");
            w.AddAttribute("data-drag", n.DraggingEnabled ? "1" : "0");
            w.AddAttribute("data-drop", n.DroppingEnabled ? "1" : "0");
            if (!string.IsNullOrEmpty(n.ContentCallbackUrl)) w.AddAttribute("data-url", n.ContentCallbackUrl);
            w.RenderBeginTag(HtmlTextWriterTag.Li);

            w.AddAttribute(HtmlTextWriterAttribute.Class, ("ca-row " + n.RowCssClass).Trim());
            if (!string.IsNullOrEmpty(n.ToolTip)) w.AddAttribute(HtmlTextWriterAttribute.Title, n.ToolTip);
            if (DragAndDropEnabled && n.DraggingEnabled && n.Enabled) w.AddAttribute("draggable", "true");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            w.AddAttribute(HtmlTextWriterAttribute.Class, "ca-toggle");
            w.RenderBeginTag(HtmlTextWriterTag.Span);
            w.RenderEndTag();
            if (n.ShowCheckBox)
            {
                w.AddAttribute(HtmlTextWriterAttribute.Type, "checkbox");
                w.AddAttribute(HtmlTextWriterAttribute.Name, "checker_p_" + n.ID);
                if (n.Checked) w.AddAttribute(HtmlTextWriterAttribute.Checked, "checked");
                w.RenderBeginTag(HtmlTextWriterTag.Input);
                w.RenderEndTag();
            }
            if (!string.IsNullOrEmpty(n.ImageUrl))
            {
                w.AddAttribute(HtmlTextWriterAttribute.Src, BaseUrl + n.ImageUrl);
                w.AddAttribute(HtmlTextWriterAttribute.Alt, "");
                w.RenderBeginTag(HtmlTextWriterTag.Img);
                w.RenderEndTag();
            }
            w.AddAttribute(HtmlTextWriterAttribute.Class, "ca-text");
            w.RenderBeginTag(HtmlTextWriterTag.Span);
            w.WriteEncodedText(n.Text ?? "");
            w.RenderEndTag();
            w.RenderEndTag();

            if (n.Nodes.Count > 0) RenderNodes(w, n.Nodes);
            w.RenderEndTag();
        }

        /// <summary>Rebuilds Nodes and SelectedNode from the tree the client posted.</summary>
        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string json = postCollection[postDataKey];
            if (string.IsNullOrEmpty(json) || !(Json.Read(json) is IDictionary<string, object> tree)) return false;
            Nodes.Clear();
            AddPosted(Nodes, Get(tree, "nodes"));
            SelectedNode = Get(tree, "selected") is string selected ? FindNodeById(selected) : null;
            return false;
        }

        static void AddPosted(TreeViewNodeCollection target, object list)
        {
            foreach (IDictionary<string, object> p in (IEnumerable)list ?? new object[0])
            {
                var n = new TreeViewNode
                {
                    ID = Get(p, "id") as string,
                    Text = Get(p, "text") as string,
                    Value = Get(p, "value") as string,
                    ImageUrl = Get(p, "imageUrl") as string,
                    RowCssClass = Get(p, "rowCssClass") as string,
                    CssClass = Get(p, "cssClass") as string,
                    ToolTip = Get(p, "toolTip") as string,
                    ContentCallbackUrl = Get(p, "contentCallbackUrl") as string,
                    ShowCheckBox = true.Equals(Get(p, "showCheckBox")),
                    Checked = true.Equals(Get(p, "checked")),
                    Expanded = true.Equals(Get(p, "expanded")),
                    Enabled = true.Equals(Get(p, "enabled")),
                    DraggingEnabled = true.Equals(Get(p, "draggingEnabled")),
                    DroppingEnabled = true.Equals(Get(p, "droppingEnabled"))
                };
                target.Add(n);
                AddPosted(n.Nodes, Get(p, "nodes"));
            }
        }

        static object Get(IDictionary<string, object> d, string key) => d.TryGetValue(key, out var v) ? v : null;

        /// <summary>
        /// LoadPostData always returns false, so ASP.NET never calls this empty method, and a
        /// posted tree raises no server event. ComponentArt's TreeView can raise server events,
        /// such as NodeSelected, on postback.
        /// </summary>
        public void RaisePostDataChangedEvent() { }
    }
}
