// Stand-in for DotNetNuke.Web.Api (DNN host's services framework) on ASP.NET Web API 2 under System.Web:
// module route mappers (/DesktopModules/<folder>/API/<url>), controller selection by the mapper's
// namespaces, the module context of a request (TabId/ModuleId headers or query string, forms
// authentication user), authorization base classes, the default "signed-in users only" level and the
// anti-forgery check. Start: ServicesRoutingManager.RegisterRoutes() or the ServicesModule http module.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Web;
using System.Web.Compilation;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Dispatcher;
using System.Web.Http.Filters;
using System.Web.Routing;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Web.Api
{
    public interface IServiceRouteMapper
    {
        void RegisterRoutes(IMapRoute mapRouteManager);
    }

    public interface IMapRoute
    {
        IList<Route> MapHttpRoute(string moduleFolderName, string routeName, string url, object defaults, object constraints, string[] namespaces);
    }

    // Marks an authorization attribute that replaces the default level (signed-in users).
    public interface IOverrideDefaultAuthLevel
    {
    }

    public class AuthFilterContext
    {
        public AuthFilterContext(HttpActionContext actionContext, string authFailureMessage)
        {
            ActionContext = actionContext;
            AuthFailureMessage = authFailureMessage;
        }

        public HttpActionContext ActionContext { get; }
        public string AuthFailureMessage { get; set; }

        public virtual void HandleUnauthorizedRequest()
        {
            ActionContext.Response = ActionContext.Request.CreateErrorResponse(HttpStatusCode.Unauthorized, AuthFailureMessage);
        }
    }

    public abstract class AuthorizeAttributeBase : AuthorizationFilterAttribute
    {
        public abstract bool IsAuthorized(AuthFilterContext context);

        internal static bool AllowsAnonymous(HttpActionContext actionContext)
        {
            return actionContext.ActionDescriptor.GetCustomAttributes<AllowAnonymousAttribute>().Any()
                   || actionContext.ControllerContext.ControllerDescriptor.GetCustomAttributes<AllowAnonymousAttribute>().Any();
        }

        public override void OnAuthorization(HttpActionContext actionContext)
        {
            if (AllowsAnonymous(actionContext)) return;
            var context = new AuthFilterContext(actionContext, "Authorization has been denied for this request.");
            if (!IsAuthorized(context)) context.HandleUnauthorizedRequest();
        }
    }

    // The level every action has unless it allows anonymous users or carries an attribute that
    // overrides the default: the user must be signed in.
    internal class DefaultAuthorizeFilter : AuthorizationFilterAttribute
    {
        public override void OnAuthorization(HttpActionContext actionContext)
        {
            if (AuthorizeAttributeBase.AllowsAnonymous(actionContext)) return;
            if (actionContext.ActionDescriptor.GetFilters().Concat(actionContext.ControllerContext.ControllerDescriptor.GetFilters()).OfType<IOverrideDefaultAuthLevel>().Any()) return;
            if (HttpContext.Current != null && HttpContext.Current.Request.IsAuthenticated) return;
            actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Unauthorized, "Authorization has been denied for this request.");
        }
    }

    // The token the page got (ServicesFramework) must come back in the RequestVerificationToken header
    // (or the __RequestVerificationToken form field) and match the cookie.
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method)]
    public class ValidateAntiForgeryToken : AuthorizationFilterAttribute
    {
        public override void OnAuthorization(HttpActionContext actionContext)
        {
            var request = HttpContext.Current?.Request;
            var cookie = request?.Cookies[Framework.ServicesFramework.AntiForgeryName]?.Value;
            var token = request?.Headers["RequestVerificationToken"] ?? request?.Form[Framework.ServicesFramework.AntiForgeryName];
            // Compares the header or form token with the cookie for plain equality, unlike
            // ASP.NET's anti-forgery validation used by DNN, which checks a separate form token
            // against the cookie token.
            if (string.IsNullOrEmpty(cookie) || token != cookie)
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Unauthorized, "The anti-forgery token is missing or invalid.");
        }
    }

    public class DnnApiController : ApiController
    {
        private ModuleInfo _activeModule;

        private static int Id(string value) => int.TryParse(value, out var id) ? id : -1;

        private static int RequestValue(HttpRequest request, string name)
        {
            var id = Id(request.Headers[name]);
            return id > -1 ? id : Id(request.QueryString[name]);
        }

        // The request's portal: the module's, else the one named by PortalId, else the alias's; tab
        // from the TabId header or query string.
        protected override void Initialize(HttpControllerContext controllerContext)
        {
            base.Initialize(controllerContext);
            var request = HttpContext.Current?.Request;
            if (request == null) return;
            int tabId = RequestValue(request, "TabId"), moduleId = RequestValue(request, "ModuleId");
            if (moduleId > -1) _activeModule = new ModuleController().GetModule(moduleId, tabId) ?? new ModuleController().GetModule(moduleId);
            var portalId = _activeModule?.PortalID ?? RequestValue(request, "PortalId");
            if (tabId < 0 && _activeModule != null) tabId = _activeModule.TabID;
            PortalSettings settings = null;
            if (portalId > -1) settings = new PortalSettings(tabId, portalId);
            else if (PortalSettings.Current is PortalSettings current) settings = current.PortalAlias == null ? current : new PortalSettings(tabId, current.PortalAlias);
            if (settings != null) HttpContext.Current.Items["PortalSettings"] = settings;
        }

        public ModuleInfo ActiveModule => _activeModule;

        public PortalSettings PortalSettings => PortalSettings.Current;
    }

    // Picks the controller by name among the namespaces the route was mapped with.
    internal class NamespaceControllerSelector : IHttpControllerSelector
    {
        private readonly HttpConfiguration _configuration;
        private readonly Lazy<List<Type>> _types;
        private readonly ConcurrentDictionary<Type, HttpControllerDescriptor> _descriptors = new ConcurrentDictionary<Type, HttpControllerDescriptor>();

        public NamespaceControllerSelector(HttpConfiguration configuration)
        {
            _configuration = configuration;
            _types = new Lazy<List<Type>>(() => configuration.Services.GetHttpControllerTypeResolver()
                .GetControllerTypes(configuration.Services.GetAssembliesResolver()).ToList());
        }

        private static string Name(Type type) => type.Name.EndsWith("Controller") ? type.Name.Substring(0, type.Name.Length - 10) : type.Name;

        public HttpControllerDescriptor SelectController(HttpRequestMessage request)
        {
            var routeData = request.GetRouteData();
            var name = routeData?.Values["controller"] as string;
            var namespaces = routeData?.Route.DataTokens != null && routeData.Route.DataTokens.TryGetValue("namespaces", out var value) ? value as string[] : null;
            var type = _types.Value.FirstOrDefault(t => string.Equals(Name(t), name, StringComparison.OrdinalIgnoreCase)
                                                        && (namespaces == null || namespaces.Contains(t.Namespace)));
            if (type == null) throw new HttpResponseException(request.CreateErrorResponse(HttpStatusCode.NotFound, "No controller " + name));
            return _descriptors.GetOrAdd(type, t => new HttpControllerDescriptor(_configuration, Name(t), t));
        }

        public IDictionary<string, HttpControllerDescriptor> GetControllerMapping()
        {
            return _types.Value.GroupBy(Name, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => _descriptors.GetOrAdd(g.First(), t => new HttpControllerDescriptor(_configuration, Name(t), t)), StringComparer.OrdinalIgnoreCase);
        }
    }

    public class ServicesRoutingManager : IMapRoute
    {
        private static readonly object Lock = new object();
        private static bool _registered;

        public IList<Route> MapHttpRoute(string moduleFolderName, string routeName, string url, object defaults, object constraints, string[] namespaces)
        {
            // Maps one route with no portal-alias prefix, unlike DNN, which also maps prefixed
            // copies of the route for portal aliases that carry a path.
            var route = RouteTable.Routes.MapHttpRoute(moduleFolderName + "-" + routeName,
                "DesktopModules/" + moduleFolderName.Trim('/') + "/API/" + url, defaults, constraints);
            if (route.DataTokens == null) route.DataTokens = new RouteValueDictionary();
            route.DataTokens["namespaces"] = namespaces;
            return new List<Route> { route };
        }

        private static IEnumerable<Assembly> Assemblies()
        {
            if (Common.Globals.IsHosted)
                return BuildManager.GetReferencedAssemblies().Cast<Assembly>();
            return AppDomain.CurrentDomain.GetAssemblies();
        }

        // A type that can't be loaded (a field's type missing, or its loading failed before) maps no routes.
        private static bool IsRouteMapper(Type type)
        {
            try { return typeof(IServiceRouteMapper).IsAssignableFrom(type) && type.IsClass && !type.IsAbstract; }
            catch (TypeLoadException) { return false; }
        }

        // Once per application: every IServiceRouteMapper of the loaded assemblies maps its routes,
        // and Web API is set up to serve them.
        public static void RegisterRoutes()
        {
            lock (Lock)
            {
                if (_registered) return;
                _registered = true;
                var manager = new ServicesRoutingManager();
                foreach (var assembly in Assemblies())
                {
                    Type[] types;
                    try { types = assembly.GetTypes(); }
                    catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
                    foreach (var type in types.Where(IsRouteMapper))
                    {
                        try { ((IServiceRouteMapper)Activator.CreateInstance(type)).RegisterRoutes(manager); }
                        catch (Exception exc) { Services.Exceptions.Exceptions.LogException(exc); }
                    }
                }
                GlobalConfiguration.Configure(configuration =>
                {
                    configuration.Services.Replace(typeof(IHttpControllerSelector), new NamespaceControllerSelector(configuration));
                    configuration.Filters.Add(new DefaultAuthorizeFilter());
                });
            }
        }
    }

    // Named in web.config (system.web/httpModules): maps the module routes when the application starts.
    public class ServicesModule : IHttpModule
    {
        public void Init(HttpApplication context)
        {
            ServicesRoutingManager.RegisterRoutes();
        }

        public void Dispose()
        {
        }
    }
}

namespace DotNetNuke.Web.Mvc.Framework.Controllers
{
    public interface IDnnController
    {
        ModuleInstanceContext ModuleContext { get; }
        System.Web.UI.Page DnnPage { get; }
    }

    // A module controller's view of its host page and module instance.
    public class DnnController : IDnnController
    {
        /// <summary>
        /// DnnController derives from no base class in this stub, unlike DNN's, which is an ASP.NET
        /// MVC Controller.
        /// </summary>
        public ModuleInstanceContext ModuleContext { get; set; } = new ModuleInstanceContext();
        public System.Web.UI.Page DnnPage { get; set; }
    }
}
