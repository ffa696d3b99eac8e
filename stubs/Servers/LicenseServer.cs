// Stand-in for the licence server (DMX_LicenseServer; 006 Api/ActivationController asks it
// .../Activation/Activate?dk=…&sc=…&sk=<the licence, encrypted>): it refuses every activation. Its reply,
// a JSON string, is no licence key: the module shows it as its report and stays unactivated.
using System.Text;

namespace Servers {
    static class LicenseServer {
        public static byte[] Activate(out string contentType) {
            contentType = "application/json; charset=utf-8";
            return Encoding.UTF8.GetBytes("\"Activation refused: this licence server activates no licence.\"");
        }
    }
}
