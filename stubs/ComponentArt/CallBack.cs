// Stand-in for ComponentArt.Web.UI.CallBack (commercial control, not to be had): a div whose content the client
// replaces with what the server-side Callback handler writes for a plain request naming the callback.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web.UI;

namespace ComponentArt.Web.UI
{
    public delegate void CallBackEventHandler(object sender, CallBackEventArgs e);

    public class CallBackEventArgs : EventArgs
    {
        public CallBackEventArgs(string[] parameters, HtmlTextWriter output)
        {
            Parameters = parameters;
            Output = output;
        }

        /// <summary>The values the client passed, in order.</summary>
        public string[] Parameters { get; }

        /// <summary>The first value, or "" when none was passed.</summary>
        public string Parameter => Parameters.Length > 0 ? Parameters[0] : "";

        /// <summary>What is written here is the whole response.</summary>
        public HtmlTextWriter Output { get; }
    }

    /// <summary>Content set on a CallBack in code.</summary>
    public class CallBackContent : Control { }

    /// <summary>
    /// A request carrying __CACALLBACK=&lt;ClientID&gt; and one __CAPARAM per parameter (form or query string) is a
    /// callback for this control: the page runs up to rendering, then Callback is raised while the form renders and
    /// its output, alone, is the response.
    /// </summary>
    public class CallBack : CaControl
    {
        internal const string IdKey = "__CACALLBACK", ParamKey = "__CAPARAM";

        public event CallBackEventHandler Callback;

        /// <summary>URL the client posts to; the page's own URL when empty.</summary>
        public string CallbackPrefix { get; set; }

        /// <summary>Shown in the callback's div while a callback is under way.</summary>
        public ClientTemplate LoadingPanelClientTemplate { get; set; }

        public CallBackContent Content
        {
            get => Controls.OfType<CallBackContent>().FirstOrDefault();
            set
            {
                Controls.Clear();
                if (value != null) Controls.Add(value);
            }
        }

        public bool IsCallback => PostedValue(IdKey) == ClientObjectId;

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (!IsCallback) return;
            // Raised while the form renders, so the controls the handler renders pass the page's form checks.
            if (Page?.Form != null) Page.Form.SetRenderMethodDelegate((w, c) => Respond());
            else Respond();
        }

        void Respond()
        {
            var request = Context.Request;
            string[] parameters = request.Form.GetValues(ParamKey) ?? request.QueryString.GetValues(ParamKey) ?? new string[0];
            string output = RenderToString(w => Callback?.Invoke(this, new CallBackEventArgs(parameters, w)));
            var response = Context.Response;
            response.Clear();
            response.ContentType = "text/html";
            response.ContentEncoding = Encoding.UTF8;
            response.Write(output);
            response.End();
        }

        protected override void Render(HtmlTextWriter writer)
        {
            AddCommonAttributes(writer, "ca-callback");
            writer.RenderBeginTag(HtmlTextWriterTag.Div);
            RenderChildren(writer);
            writer.RenderEndTag();
            WriteInit(writer, "CallBack", new Dictionary<string, object>
            {
                ["url"] = string.IsNullOrEmpty(CallbackPrefix) ? Context?.Request.RawUrl : CallbackPrefix,
                ["loading"] = LoadingPanelClientTemplate?.GetHtml()
            });
        }
    }
}
