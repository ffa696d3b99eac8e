// Stand-in for DotNetNuke.Framework (DNN host): provider configuration from web.config (<dotnetnuke> section
// group), object creation by type name, service locator, page base, script libraries and the client
// services framework; only the members the module calls.
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Specialized;
using System.Configuration;
using System.Linq;
using System.IO;
using System.Web;
using System.Web.Compilation;
using System.Web.UI;
using System.Xml;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Web.Client.ClientResourceManagement;

namespace DotNetNuke.Framework.Providers
{
    public class Provider
    {
        public string Type { get; }
        public NameValueCollection Attributes { get; } = new NameValueCollection();

        public Provider(XmlAttributeCollection attributes)
        {
            Type = attributes["type"]?.Value ?? "";
            foreach (XmlAttribute attribute in attributes)
                if (attribute.Name != "name" && attribute.Name != "type") Attributes.Add(attribute.Name, attribute.Value);
        }
    }

    // <data defaultProvider="X"><providers><clear/><add name="X" type="…" …/></providers></data>
    public class ProviderConfiguration
    {
        public string DefaultProvider { get; private set; } = "";
        public Hashtable Providers { get; } = new Hashtable();

        public static ProviderConfiguration GetProviderConfiguration(string strProvider)
        {
            return ConfigurationManager.GetSection("dotnetnuke/" + strProvider) as ProviderConfiguration;
        }

        internal void LoadValuesFromConfigurationXml(XmlNode node)
        {
            DefaultProvider = node.Attributes?["defaultProvider"]?.Value ?? "";
            var providers = node.SelectSingleNode("providers");
            if (providers == null) return;
            foreach (XmlNode child in providers.ChildNodes)
            {
                if (child.NodeType != XmlNodeType.Element) continue;
                switch (child.Name)
                {
                    case "add": Providers[child.Attributes["name"].Value] = new Provider(child.Attributes); break;
                    case "remove": Providers.Remove(child.Attributes["name"].Value); break;
                    case "clear": Providers.Clear(); break;
                }
            }
        }
    }

    // Named in web.config: <section name="data" type="DotNetNuke.Framework.Providers.ProviderConfigurationHandler, DotNetNuke" />
    public class ProviderConfigurationHandler : IConfigurationSectionHandler
    {
        public object Create(object parent, object configContext, XmlNode section)
        {
            var configuration = new ProviderConfiguration();
            configuration.LoadValuesFromConfigurationXml(section);
            return configuration;
        }
    }
}

namespace DotNetNuke.Framework
{
    using DotNetNuke.Framework.Providers;

    public static class Reflection
    {
        private static readonly ConcurrentDictionary<string, Type> Types = new ConcurrentDictionary<string, Type>(StringComparer.OrdinalIgnoreCase);

        // A type by name: assembly-qualified, through the web application's build manager, or by its
        // full name among the loaded assemblies (ignoring case).
        public static Type CreateType(string typeName)
        {
            if (string.IsNullOrEmpty(typeName)) return null;
            return Types.GetOrAdd(typeName, name =>
            {
                var type = Type.GetType(name, false, true);
                if (type == null && Common.Globals.IsHosted)
                {
                    try { type = BuildManager.GetType(name, false, true); } catch (HttpException) { }
                }
                if (type == null)
                {
                    var fullName = name.Split(',')[0].Trim();
                    type = AppDomain.CurrentDomain.GetAssemblies()
                        .Select(a => { try { return a.GetType(fullName, false, true); } catch (Exception) { return null; } })
                        .FirstOrDefault(t => t != null);
                }
                if (type == null) throw new TypeLoadException("Type not found: " + name);
                return type;
            });
        }

        /// <summary>
        /// The cache key is ignored here. Types are cached once per process by type name, ignoring
        /// case, in Types. DNN keys its type cache by the cacheKey it is given, falling back to the
        /// type name when that key is empty.
        /// </summary>
        public static object CreateObject(string typeName, string cacheKey)
        {
            return Activator.CreateInstance(CreateType(typeName));
        }

        /// <summary>
        /// useCache is ignored, so the type is always taken from and kept in the cache. In DNN,
        /// false resolves the type again without caching it.
        /// </summary>
        public static object CreateObject(string typeName, string cacheKey, bool useCache)
        {
            return CreateObject(typeName, cacheKey);
        }

        // The provider named as default in <dotnetnuke><providerType>: objectNamespace + "." + name
        // (+ ", " + assembly when given).
        public static object CreateObject(string objectProviderType, string objectNamespace, string objectAssemblyName)
        {
            var configuration = ProviderConfiguration.GetProviderConfiguration(objectProviderType);
            if (configuration == null) throw new ConfigurationErrorsException("Missing <dotnetnuke><" + objectProviderType + "> section");
            var typeName = objectNamespace + "." + configuration.DefaultProvider;
            if (!string.IsNullOrEmpty(objectAssemblyName)) typeName += ", " + objectAssemblyName;
            return CreateObject(typeName, typeName);
        }
    }

    public abstract class ServiceLocator<TContract, TSelf> where TSelf : class, TContract, new()
    {
        /// <summary>
        /// The instance is built lazily, once, by new TSelf() and then never replaced. DNN's
        /// ServiceLocator builds it through the subclass's GetFactory and lets it be swapped with
        /// SetTestableInstance; neither exists here.
        /// </summary>
        private static readonly Lazy<TContract> _instance = new Lazy<TContract>(() => new TSelf());

        public static TContract Instance => _instance.Value;
    }

    public interface IServicesFramework
    {
        void RequestAjaxAntiForgerySupport();
        void RequestAjaxScriptSupport();
    }

    // Gives the page what the module's scripts need to call its Web API: the anti-forgery token
    // (hidden field + cookie) and $.ServicesFramework(moduleId) (service root, module headers, token).
    public class ServicesFramework : IServicesFramework
    {
        public const string AntiForgeryName = "__RequestVerificationToken";

        private static Page CurrentPage => HttpContext.Current?.Handler as Page;

        /// <summary>
        /// One random value serves as both the HttpOnly cookie and, through
        /// RequestAjaxAntiForgerySupport, the hidden field, and a token the request already carries
        /// in its cookie is reused. ASP.NET's AntiForgery, which DNN relies on, issues distinct
        /// cookie and form tokens that are checked against each other.
        /// </summary>
        public static string AntiForgeryToken()
        {
            var context = HttpContext.Current;
            var cookie = context.Request.Cookies[AntiForgeryName];
            if (cookie != null && cookie.Value != "") return cookie.Value;
            if (context.Items[AntiForgeryName] is string issued) return issued;
            var token = Convert.ToBase64String(Guid.NewGuid().ToByteArray()) + Convert.ToBase64String(Guid.NewGuid().ToByteArray());
            context.Response.Cookies.Add(new HttpCookie(AntiForgeryName, token) { HttpOnly = true, Path = "/" });
            context.Items[AntiForgeryName] = token;
            return token;
        }

        public void RequestAjaxAntiForgerySupport()
        {
            var page = CurrentPage;
            if (page == null) return;
            page.ClientScript.RegisterHiddenField(AntiForgeryName, AntiForgeryToken());
        }

        public void RequestAjaxScriptSupport()
        {
            var page = CurrentPage;
            if (page == null) return;
            JavaScriptLibraries.JavaScript.RequestRegistration(JavaScriptLibraries.CommonJs.jQuery);
            var tabId = PortalSettings.Current?.ActiveTab?.TabID ?? -1;
            var script =
                "(function($){$.ServicesFramework=function(moduleId){" +
                "var tabId=" + tabId + ";var root='" + HttpUtility.JavaScriptStringEncode(Common.Globals.ApplicationPath) + "/DesktopModules/';" +
                "function token(){return $('input[name=" + AntiForgeryName + "]').val()||'';}" +
                "return{getServiceRoot:function(m){return root+m+'/API/';},getTabId:function(){return tabId;},getModuleId:function(){return moduleId;}," +
                "getAntiForgeryKey:function(){return '" + AntiForgeryName + "';},getAntiForgeryValue:token," +
                "setModuleHeaders:function(xhr){xhr.setRequestHeader('ModuleId',moduleId);xhr.setRequestHeader('TabId',tabId);xhr.setRequestHeader('RequestVerificationToken',token());}};};" +
                "})(jQuery);";
            page.ClientScript.RegisterStartupScript(typeof(ServicesFramework), "dnn.servicesframework", script, true);
        }
    }

    public class PageBase : Page
    {
        public PortalSettings PortalSettings => PortalSettings.Current;

        public static void RegisterStyleSheet(Page page, string styleSheet)
        {
            ClientResourceManager.RegisterStyleSheet(page, styleSheet);
        }

        // The page is written without indentation: Mono's writer puts the indent inside a multi-line
        // TextBox's <textarea>, so its text gained tabs on every postback.
        protected override HtmlTextWriter CreateHtmlTextWriter(TextWriter tw) => new FlatHtmlTextWriter(tw);

        private class FlatHtmlTextWriter : HtmlTextWriter
        {
            public FlatHtmlTextWriter(TextWriter writer) : base(writer) { }
            protected override void OutputTabs() { }
        }
    }
}

namespace DotNetNuke.Framework.JavaScriptLibraries
{
    public enum CommonJs
    {
        jQuery,
        jQueryUI,
    }

    public static class JavaScript
    {
        // Served by the host under ~/Resources/Shared/Scripts/.
        public static void RequestRegistration(CommonJs library)
        {
            if (!(HttpContext.Current?.Handler is Page page)) return;
            switch (library)
            {
                case CommonJs.jQuery:
                    ClientResourceManager.RegisterScript(page, "~/Resources/Shared/Scripts/jquery/jquery.min.js", 5, "", "jQuery", "");
                    break;
                case CommonJs.jQueryUI:
                    RequestRegistration(CommonJs.jQuery);
                    ClientResourceManager.RegisterScript(page, "~/Resources/Shared/Scripts/jquery/jquery-ui.min.js", 10, "", "jQuery-UI", "");
                    ClientResourceManager.RegisterStyleSheet(page, "~/Resources/Shared/Scripts/jquery/jquery-ui.min.css");
                    break;
            }
        }
    }
}
