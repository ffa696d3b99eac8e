// Stand-in for DotNetNuke.ComponentModel, DotNetNuke.Application, DotNetNuke.Instrumentation and
// DotNetNuke.Web.Client.ClientResourceManagement (DNN host): component registry, host version, logger,
// script and style sheet registration on the page; only the members the module calls.
using System;
using System.Collections.Concurrent;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace DotNetNuke.ComponentModel
{
    public abstract class ComponentBase<TContract, TType> where TType : class, TContract, new()
    {
        public static TContract Instance => ComponentFactory.GetComponent<TContract>() is TContract registered ? registered : Default.Value;

        private static readonly Lazy<TContract> Default = new Lazy<TContract>(() => new TType());
    }

    public static class ComponentFactory
    {
        private static readonly ConcurrentDictionary<string, object> Components = new ConcurrentDictionary<string, object>();

        public static TContract GetComponent<TContract>()
        {
            return Components.TryGetValue(typeof(TContract).FullName, out var component) ? (TContract)component : default(TContract);
        }

        public static void RegisterComponentInstance<TContract>(object instance)
        {
            Components[typeof(TContract).FullName] = instance;
        }

        // Nothing looks a component up by its name: a named one serves as the contract's unless one is there.
        public static void RegisterComponentInstance<TContract>(string name, object instance)
        {
            Components.TryAdd(typeof(TContract).FullName, instance);
        }
    }
}

namespace DotNetNuke.Application
{
    public class Application
    {
        public Version Version => typeof(Application).Assembly.GetName().Version;
    }

    public class DotNetNukeContext
    {
        public static DotNetNukeContext Current { get; } = new DotNetNukeContext();

        public Application Application { get; } = new Application();
    }
}

namespace DotNetNuke.Instrumentation
{
    // The module takes a logger but writes nothing to it.
    public interface ILog
    {
    }

    public class LoggerSource
    {
        public static LoggerSource Instance { get; } = new LoggerSource();

        public ILog GetLogger(string name) => new Logger();

        private class Logger : ILog
        {
        }
    }
}

namespace DotNetNuke.Web.Client.ClientResourceManagement
{
    // Scripts go into the form in the order registered; style sheets into the page head. Each file
    // (or named library) is registered once per page.
    public static class ClientResourceManager
    {
        private static bool FirstTime(Page page, string key)
        {
            key = "dnn:crm:" + key.ToLowerInvariant();
            if (page.Items.Contains(key)) return false;
            page.Items[key] = true;
            return true;
        }

        public static void RegisterScript(Page page, string filePath, int priority)
        {
            RegisterScript(page, filePath, priority, "", "", "");
        }

        public static void RegisterScript(Page page, string filePath, int priority, string provider, string name, string version)
        {
            if (page == null || !FirstTime(page, string.IsNullOrEmpty(name) ? filePath : name)) return;
            page.ClientScript.RegisterClientScriptInclude(typeof(ClientResourceManager), filePath, page.ResolveUrl(filePath));
        }

        public static void RegisterStyleSheet(Page page, string filePath)
        {
            RegisterStyleSheet(page, filePath, 100, "", "", "");
        }

        public static void RegisterStyleSheet(Page page, string filePath, int priority, string provider, string name, string version)
        {
            if (page == null || !FirstTime(page, string.IsNullOrEmpty(name) ? filePath : name)) return;
            var url = page.ResolveUrl(filePath);
            if (page.Header != null)
            {
                var link = new HtmlLink { Href = url };
                link.Attributes["rel"] = "stylesheet";
                link.Attributes["type"] = "text/css";
                page.Header.Controls.Add(link);
            }
            else
            {
                page.ClientScript.RegisterClientScriptBlock(typeof(ClientResourceManager), "css:" + filePath,
                    "<link rel=\"stylesheet\" type=\"text/css\" href=\"" + HttpUtility.HtmlAttributeEncode(url) + "\" />", false);
            }
        }
    }
}
