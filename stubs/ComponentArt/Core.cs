// Stand-in for ComponentArt.Web.UI (commercial controls, not to be had): the shared base of the controls,
// client events, client templates and navigation nodes. The controls render plain HTML; ca.js is their client half.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace ComponentArt.Web.UI
{
    /// <summary>Base of the controls: nested markup elements are child controls; renders a div with the
    /// control's client id and a script line that creates its client object (window[ClientID]).</summary>
    [ParseChildren(false), PersistChildren(true)]
    public abstract class CaControl : WebControl
    {
        ClientEvents _clientEvents;
        string _autoId;

        protected CaControl() : base(HtmlTextWriterTag.Div) { }

        [PersistenceMode(PersistenceMode.Attribute), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ClientEvents ClientEvents => _clientEvents ?? (_clientEvents = new ClientEvents());

        /// <summary>Name of the client object; a control built in code without an ID gets a generated one.</summary>
        public string ClientObjectId
        {
            get
            {
                string id = ClientID;
                if (!string.IsNullOrEmpty(id)) return id;
                if (_autoId == null)
                {
                    var items = HttpContext.Current?.Items;
                    int n = items?["ca.autoid"] is int i ? i + 1 : 1;
                    if (items != null) items["ca.autoid"] = n;
                    _autoId = "ca_auto" + n;
                }
                return _autoId;
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            ClientScriptHelper.Register(Page);
        }

        /// <summary>Writes the id, class (own class + CssClass), size, style and tooltip attributes.</summary>
        internal void AddCommonAttributes(HtmlTextWriter w, string ownClass)
        {
            w.AddAttribute(HtmlTextWriterAttribute.Id, ClientObjectId);
            w.AddAttribute(HtmlTextWriterAttribute.Class, (ownClass + " " + CssClass).Trim());
            if (!Width.IsEmpty) w.AddStyleAttribute(HtmlTextWriterStyle.Width, Width.ToString(CultureInfo.InvariantCulture));
            if (!Height.IsEmpty) w.AddStyleAttribute(HtmlTextWriterStyle.Height, Height.ToString(CultureInfo.InvariantCulture));
            foreach (string key in Style.Keys) w.AddStyleAttribute(key, Style[key]);
            if (!string.IsNullOrEmpty(ToolTip)) w.AddAttribute(HtmlTextWriterAttribute.Title, ToolTip);
        }

        /// <summary>Writes the script that creates the client object.</summary>
        internal void WriteInit(HtmlTextWriter w, string type, Dictionary<string, object> options)
        {
            options["sid"] = ID;
            var events = ClientEvents.Handlers();
            if (events.Count > 0) options["events"] = events;
            w.Write("<script type=\"text/javascript\">CA.init('" + type + "'," + Json.Write(ClientObjectId) + "," + Json.Write(options) + ");</script>");
        }

        /// <summary>Finds a control by server ID among the descendants of this control and of its ancestors (nearest first).</summary>
        internal Control FindNear(string id)
        {
            if (string.IsNullOrEmpty(id)) return null;
            for (Control c = this; c != null; c = c.Parent)
            {
                var found = FindDown(c, id);
                if (found != null) return found;
            }
            return null;
        }

        internal static Control FindDown(Control root, string id)
        {
            foreach (Control c in root.Controls)
            {
                if (c.ID == id) return c;
                var found = FindDown(c, id);
                if (found != null) return found;
            }
            return null;
        }

        /// <summary>Writes the hidden field the client keeps the control's state in (no value attribute when value is null).</summary>
        internal static void WriteHidden(HtmlTextWriter w, string name, string id, string value)
        {
            w.AddAttribute(HtmlTextWriterAttribute.Type, "hidden");
            w.AddAttribute(HtmlTextWriterAttribute.Name, name);
            w.AddAttribute(HtmlTextWriterAttribute.Id, id);
            if (value != null) w.AddAttribute(HtmlTextWriterAttribute.Value, value);
            w.RenderBeginTag(HtmlTextWriterTag.Input);
            w.RenderEndTag();
        }

        internal string PostedValue(string name)
        {
            var request = Context?.Request;
            return request == null ? null : request.Form[name] ?? request.QueryString[name];
        }

        internal static string RenderToString(Action<HtmlTextWriter> render)
        {
            var sw = new StringWriter(CultureInfo.InvariantCulture);
            using (var w = new HtmlTextWriter(sw)) render(w);
            return sw.ToString();
        }
    }

    /// <summary>Registers the client script (ca.js, embedded) once per page.</summary>
    internal static class ClientScriptHelper
    {
        static string _script;

        internal static void Register(Page page)
        {
            if (page == null || page.ClientScript.IsClientScriptBlockRegistered(typeof(CaControl), "ca")) return;
            if (_script == null)
                using (var s = typeof(CaControl).Assembly.GetManifestResourceStream("ComponentArt.Web.UI.ca.js"))
                using (var r = new StreamReader(s))
                    _script = r.ReadToEnd();
            page.ClientScript.RegisterClientScriptBlock(typeof(CaControl), "ca", _script, true);
        }
    }

    internal static class Json
    {
        static readonly JavaScriptSerializer Serializer = new JavaScriptSerializer { MaxJsonLength = int.MaxValue, RecursionLimit = 1000 };

        /// <summary>JSON safe to place inside a script element.</summary>
        internal static string Write(object value) => Serializer.Serialize(value).Replace("</", "<\\/");

        internal static object Read(string json) => Serializer.DeserializeObject(json);

        internal static string Text(object value) =>
            value == null || value is DBNull ? "" : value is DateTime d ? d.ToString("s", CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture);
    }

    /// <summary>A client event handler: the name of a JavaScript function (looked up on window when the event fires).</summary>
    [TypeConverter(typeof(ClientEventConverter))]
    public class ClientEvent
    {
        public ClientEvent() { }
        public ClientEvent(string eventHandler) { EventHandler = eventHandler; }
        public string EventHandler { get; set; }
    }

    /// <summary>Lets markup write ClientEvents-OnX="functionName".</summary>
    public class ClientEventConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) =>
            sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) =>
            value is string s ? new ClientEvent(s) : base.ConvertFrom(context, culture, value);

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType) =>
            destinationType == typeof(InstanceDescriptor) || destinationType == typeof(string) || base.CanConvertTo(context, destinationType);

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            var e = value as ClientEvent;
            if (destinationType == typeof(InstanceDescriptor) && e != null)
                return new InstanceDescriptor(typeof(ClientEvent).GetConstructor(new[] { typeof(string) }), new object[] { e.EventHandler });
            if (destinationType == typeof(string)) return e?.EventHandler ?? "";
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }

    /// <summary>The client events a control raises, each naming a JavaScript handler.</summary>
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class ClientEvents
    {
        [NotifyParentProperty(true)] public ClientEvent OnCallbackComplete { get; set; }
        [NotifyParentProperty(true)] public ClientEvent OnNodeSelect { get; set; }
        [NotifyParentProperty(true)] public ClientEvent OnNodeCheckChange { get; set; }
        [NotifyParentProperty(true)] public ClientEvent OnNodeDrop { get; set; }
        [NotifyParentProperty(true)] public ClientEvent OnContextMenu { get; set; }
        [NotifyParentProperty(true)] public ClientEvent OnItemSelect { get; set; }
        [NotifyParentProperty(true)] public ClientEvent OnItemDoubleClick { get; set; }
        [NotifyParentProperty(true)] public ClientEvent OnSelectionChanged { get; set; }
        [NotifyParentProperty(true)] public ClientEvent OnResizeComplete { get; set; }

        /// <summary>Event name (without "On") → handler name, for the client object.</summary>
        internal Dictionary<string, string> Handlers() =>
            GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Select(p => new { Name = p.Name.Substring(2), Event = p.GetValue(this) as ClientEvent })
                .Where(x => !string.IsNullOrEmpty(x.Event?.EventHandler))
                .ToDictionary(x => x.Name, x => x.Event.EventHandler);
    }

    /// <summary>HTML used by its owner (a callback's loading panel, a grid column's cells); renders nothing in place.</summary>
    public class ClientTemplate : Control
    {
        protected override void Render(HtmlTextWriter writer) { }

        internal string GetHtml() => CaControl.RenderToString(RenderChildren);
    }

    /// <summary>Common part of tree nodes and menu items.</summary>
    public abstract class NavigationNode
    {
        public string ID { get; set; }
        public string Text { get; set; }
        public string Value { get; set; }
        public string ImageUrl { get; set; }
        public string ToolTip { get; set; }
        public string CssClass { get; set; }
        public bool Enabled { get; set; } = true;
    }
}
