/*
 * Registers two routes under Welnovel/DMX for controllers in this namespace. One is
 * controller/action; the other is controller/action/id, where id must be an integer and may be
 * negative, for example Entries/Download/-1.
 */
using System.Net.Http;
using System.Web.Http;
using DotNetNuke.Web.Api;

namespace Welnovel.DNN.Modules.DMX.Core8.Api {
    public class RouteMapper : DotNetNuke.Web.Api.IServiceRouteMapper {
        public void RegisterRoutes(IMapRoute mapRouteManager) {
            mapRouteManager.MapHttpRoute("Welnovel/DMX", "DMX1", "{controller}/{action}", null, null, new string[] { "Welnovel.DNN.Modules.DMX.Core8.Api" });
            mapRouteManager.MapHttpRoute("Welnovel/DMX", "DMX2", "{controller}/{action}/{id}", null, new { id = "-?\\d+" }, new string[] { "Welnovel.DNN.Modules.DMX.Core8.Api" });
        }
    }
}
