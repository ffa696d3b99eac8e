/*
 * Anonymous GET that returns Globals.SerializedResources for the current portal. It derives from
 * DnnApiController rather than DmxApiController.
 */
using System.Net;
using DotNetNuke.Web.Api;
using System.Net.Http;
using Welnovel.DNN.Modules.DMX.Core8.Common;

namespace Welnovel.DNN.Modules.DMX.Core8.Api {
    public class ResourcesController : DnnApiController {
        [System.Web.Http.HttpGet]
        [System.Web.Http.AllowAnonymous]
        public HttpResponseMessage Get() {
            return Request.CreateResponse(HttpStatusCode.OK, Globals.SerializedResources(this.PortalSettings));
        }
    }
}
