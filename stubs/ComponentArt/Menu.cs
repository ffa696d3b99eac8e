// Stand-in for ComponentArt.Web.UI.Menu (commercial control, not to be had): a menu loaded from
// <SiteMap><Item …/></SiteMap> XML and rendered as nested lists of links; a context menu is a hidden popup.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;

namespace ComponentArt.Web.UI
{
    public class MenuItem : NavigationNode
    {
        public List<MenuItem> Items { get; } = new List<MenuItem>();
        public string ClientSideCommand { get; set; }
        public string LookId { get; set; }
    }

    public class Menu : CaControl
    {
        public List<MenuItem> Items { get; } = new List<MenuItem>();

        /// <summary>A context menu stays hidden until the client shows it at a position.</summary>
        public bool ContextMenu { get; set; }
        public Orientation Orientation { get; set; } = Orientation.Horizontal;
        public string ImagesBaseUrl { get; set; }

        /// <summary>Replaces the items with those of a &lt;SiteMap&gt; document of nested &lt;Item&gt; elements.</summary>
        public void LoadXml(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            Items.Clear();
            Items.AddRange(ReadItems(doc.DocumentElement));
        }

        static IEnumerable<MenuItem> ReadItems(XmlElement parent) =>
            parent.ChildNodes.OfType<XmlElement>().Where(e => e.LocalName == "Item").Select(ReadItem).ToList();

        static MenuItem ReadItem(XmlElement e)
        {
            var item = new MenuItem();
            foreach (XmlAttribute a in e.Attributes)
            {
                string v = a.Value;
                switch (a.LocalName.ToLowerInvariant())
                {
                    case "id": item.ID = v; break;
                    case "text": item.Text = v; break;
                    case "value": item.Value = v; break;
                    case "clientsidecommand": item.ClientSideCommand = v; break;
                    case "imageurl": item.ImageUrl = v; break;
                    case "tooltip": item.ToolTip = v; break;
                    case "cssclass": item.CssClass = v; break;
                    case "lookid": item.LookId = v; break;
                    case "enabled": item.Enabled = !"false".Equals(v, StringComparison.OrdinalIgnoreCase); break;
                }
            }
            item.Items.AddRange(ReadItems(e));
            return item;
        }

        protected override void Render(HtmlTextWriter w)
        {
            AddCommonAttributes(w, ContextMenu ? "ca-menu ca-menu-context ca-popup" : Orientation == Orientation.Horizontal ? "ca-menu ca-menu-h" : "ca-menu");
            if (ContextMenu) w.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            RenderItems(w, Items);
            w.RenderEndTag();
            WriteInit(w, "Menu", new Dictionary<string, object> { ["contextMenu"] = ContextMenu });
        }

        void RenderItems(HtmlTextWriter w, List<MenuItem> items)
        {
            w.RenderBeginTag(HtmlTextWriterTag.Ul);
            foreach (var item in items)
            {
                // LookId is only added as a CSS class name here. ComponentArt's Menu looks it up
                // among the menu's ItemLooks and applies that look.
                w.AddAttribute(HtmlTextWriterAttribute.Class, string.Join(" ", new[] { "ca-item",
                    item.Enabled ? null : "ca-disabled", item.LookId, item.CssClass }.Where(s => !string.IsNullOrEmpty(s))));
                w.AddAttribute("data-id", item.ID ?? "");
                w.AddAttribute("data-value", item.Value ?? "");
                if (!string.IsNullOrEmpty(item.ClientSideCommand)) w.AddAttribute("data-cmd", item.ClientSideCommand);
                w.RenderBeginTag(HtmlTextWriterTag.Li);
                w.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:void(0)");
                if (!string.IsNullOrEmpty(item.ToolTip)) w.AddAttribute(HtmlTextWriterAttribute.Title, item.ToolTip);
                w.RenderBeginTag(HtmlTextWriterTag.A);
                if (!string.IsNullOrEmpty(item.ImageUrl))
                {
                    w.AddAttribute(HtmlTextWriterAttribute.Src, (ImagesBaseUrl ?? "") + item.ImageUrl);
                    w.AddAttribute(HtmlTextWriterAttribute.Alt, "");
                    w.RenderBeginTag(HtmlTextWriterTag.Img);
                    w.RenderEndTag();
                }
                w.RenderBeginTag(HtmlTextWriterTag.Span);
                w.WriteEncodedText(item.Text ?? "");
                w.RenderEndTag();
                w.RenderEndTag();
                if (item.Items.Any()) RenderItems(w, item.Items);
                w.RenderEndTag();
            }
            w.RenderEndTag();
        }
    }
}
