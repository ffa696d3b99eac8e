/*
 * Host-only activation endpoint. It puts the posted email and invoice into a License and sends
 * that license, encrypted, in the query string of a GET request to the license server. The key the
 * server returns is then parsed back into the same License object, and that object is sent to the
 * caller as the response.
 */
using Welnovel.DNN.Modules.DMX.Core8.Common;
using Welnovel.DNN.Modules.DMX.Core8.Services.Licensing;
using System.Net;
using System;
using System.Net.Http;

namespace Welnovel.DNN.Modules.DMX.Core8.Api {
    public class ActivationController : DmxApiController {
        public class ActivationDTO {
            public string Email { get; set; }
            public string Invoice { get; set; }
        }

        [System.Web.Http.HttpPost]
        [DotNetNuke.Web.Api.ValidateAntiForgeryToken]
        [DmxAuthorize(SecurityLevel = SecurityAccessLevel.Host)]
        public HttpResponseMessage Activate(ActivationDTO data) {
            // The server base comes from the DMX_LicenseServer app setting when that setting is
            // present. The fixed activation path follows it, and the encrypted license is appended
            // as the sk value.
            var url = (System.Configuration.ConfigurationManager.AppSettings["DMX_LicenseServer"] ?? "http://licenses.example") + "/DesktopModules/Welnovel/Licenses/API/Activation/Activate?dk=Welnovel&sc=DMX&sk=";
            var license = new License();
            license.Email = data.Email.GetString();
            license.Invoice = data.Invoice.GetString();
            var encrypted = license.ToEncryptedString();
            url += encrypted;
            var client = new HttpClient();
            client.DefaultRequestHeaders.Accept.Clear();
            client.DefaultRequestHeaders.Accept.Add(new System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"));
            var responseMessage = client.GetAsync(url).Result;
            // The server's reply is read as a raw string, and any surrounding double quotes are
            // trimmed off. For example, a key sent as the JSON string "ABC" is parsed as ABC.
            var licensekey = responseMessage.Content.ReadAsStringAsync().Result.Trim(new char[] { '"' });
            var modulefriendlyname = "";
            LicenseController.ParseKeyIntoLicense(ref license, ref modulefriendlyname, licensekey);
            return Request.CreateResponse(HttpStatusCode.OK, license);
        }
    }
}
