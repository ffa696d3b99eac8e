// Stand-in for ComponentArt.Web.UI.Grid (commercial control, not to be had): a data-bound table whose columns
// (GridColumn children) show a field or a ClientTemplate with "## Field ##" placeholders; rows are selectable on the client.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;

namespace ComponentArt.Web.UI
{
    /// <summary>A grid column, declared as a child of its Grid. Visible=false keeps the field in the client data only.</summary>
    public class GridColumn : Control
    {
        public string DataField { get; set; }
        public string HeadingText { get; set; }
        public string Width { get; set; }
        public string DataCellClientTemplateId { get; set; }
        public string DataCellCssClass { get; set; }
        /// <summary>.NET format of the field's value (e.g. "g" for a date).</summary>
        public string FormatString { get; set; }

        protected override void Render(HtmlTextWriter writer) { }
    }

    /// <summary>One row: the values of the grid's fields.</summary>
    public class GridItem
    {
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string field] => Values.TryGetValue(field, out var v) ? v : null;
        public bool Selected { get; internal set; }
    }

    public class GridItemCollection : Collection<GridItem>
    {
        /// <summary>Index of the first item whose field has the given value (compared as text), or -1.</summary>
        public int IndexOf(string field, object value)
        {
            string text = Json.Text(value);
            for (int i = 0; i < Count; i++)
                if (Json.Text(this[i][field]) == text) return i;
            return -1;
        }
    }

    public class Grid : CaControl
    {
        static readonly Regex Placeholder = new Regex(@"##\s*([\w.]+)\s*##");

        public object DataSource { get; set; }
        public string DataKeyField { get; set; }
        public GridItemCollection Items { get; } = new GridItemCollection();
        public bool AllowMultipleSelect { get; set; } = true;
        public bool ItemDraggingEnabled { get; set; }

        /// <summary>Prompt of the search box; no search box when empty.</summary>
        public string SearchText { get; set; }

        /// <summary>
        /// Columns are this grid's direct GridColumn children, and DataKeyField sits on the grid
        /// itself. ComponentArt's Grid declares both on a GridLevel inside its Levels collection.
        /// </summary>
        IEnumerable<GridColumn> Columns => Controls.OfType<GridColumn>();

        protected override void AddParsedSubObject(object obj)
        {
            if (obj is Control && !(obj is LiteralControl)) base.AddParsedSubObject(obj);
        }

        public override void DataBind()
        {
            OnDataBinding(EventArgs.Empty);
            Items.Clear();
            var fields = Columns.Select(c => c.DataField).Concat(new[] { DataKeyField }).Where(f => !string.IsNullOrEmpty(f)).Distinct().ToList();
            IEnumerable rows = DataSource is IListSource source ? source.GetList() : DataSource as IEnumerable;
            foreach (object row in rows ?? new object[0])
            {
                var item = new GridItem();
                foreach (string f in fields)
                {
                    object value;
                    try { value = DataBinder.GetPropertyValue(row, f); }
                    catch (HttpException) { value = null; } // a source without this field shows it empty
                    item.Values[f] = value is DBNull ? null : value;
                }
                Items.Add(item);
            }
        }

        public void Select(GridItem item)
        {
            if (!AllowMultipleSelect) foreach (var i in Items) i.Selected = false;
            item.Selected = true;
        }

        protected override void Render(HtmlTextWriter w)
        {
            var columns = Columns.ToList();
            var shown = columns.Where(c => c.Visible).ToList();
            var templates = shown.ToDictionary(c => c, c => (FindNear(c.DataCellClientTemplateId) as ClientTemplate)?.GetHtml());

            AddCommonAttributes(w, "ca-grid");
            w.RenderBeginTag(HtmlTextWriterTag.Div);
            if (!string.IsNullOrEmpty(SearchText))
            {
                w.AddAttribute(HtmlTextWriterAttribute.Type, "text");
                w.AddAttribute(HtmlTextWriterAttribute.Class, "ca-grid-search");
                w.AddAttribute("placeholder", SearchText);
                w.RenderBeginTag(HtmlTextWriterTag.Input);
                w.RenderEndTag();
            }
            w.RenderBeginTag(HtmlTextWriterTag.Table);
            w.RenderBeginTag(HtmlTextWriterTag.Thead);
            w.RenderBeginTag(HtmlTextWriterTag.Tr);
            foreach (var c in shown)
            {
                if (!string.IsNullOrEmpty(c.Width)) w.AddStyleAttribute(HtmlTextWriterStyle.Width, c.Width);
                w.RenderBeginTag(HtmlTextWriterTag.Th);
                w.WriteEncodedText(c.HeadingText ?? "");
                w.RenderEndTag();
            }
            w.RenderEndTag();
            w.RenderEndTag();
            w.RenderBeginTag(HtmlTextWriterTag.Tbody);
            // Every item is written out, so there is no paging. ComponentArt's Grid shows its rows
            // a page at a time (PageSize).
            foreach (var item in Items)
            {
                if (item.Selected) w.AddAttribute(HtmlTextWriterAttribute.Class, "ca-selected");
                if (ItemDraggingEnabled) w.AddAttribute("draggable", "true");
                w.RenderBeginTag(HtmlTextWriterTag.Tr);
                foreach (var c in shown)
                {
                    if (!string.IsNullOrEmpty(c.DataCellCssClass)) w.AddAttribute(HtmlTextWriterAttribute.Class, c.DataCellCssClass);
                    w.RenderBeginTag(HtmlTextWriterTag.Td);
                    // Only a placeholder holding a bare field name (letters, digits, underscores,
                    // dots) is replaced, by that field's HTML-encoded text. Any other text between
                    // ## marks stays as written. ComponentArt evaluates the text between the marks
                    // as a client-side expression, such as DataItem.GetMember('Field').Value.
                    if (templates[c] != null)
                        w.Write(Placeholder.Replace(templates[c], m => HttpUtility.HtmlEncode(Json.Text(item[m.Groups[1].Value]))));
                    else if (!string.IsNullOrEmpty(c.DataField))
                    {
                        object value = item[c.DataField];
                        w.WriteEncodedText(!string.IsNullOrEmpty(c.FormatString) && value is IFormattable f ? f.ToString(c.FormatString, null) : Json.Text(value));
                    }
                    w.RenderEndTag();
                }
                w.RenderEndTag();
            }
            w.RenderEndTag();
            w.RenderEndTag();
            w.RenderEndTag();
            WriteInit(w, "Grid", new Dictionary<string, object>
            {
                ["keyField"] = DataKeyField ?? "",
                ["multi"] = AllowMultipleSelect,
                ["rows"] = Items.Select(i => i.Values.ToDictionary(v => v.Key, v => Json.Text(v.Value))).ToList()
            });
        }
    }
}
