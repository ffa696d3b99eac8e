/*
 * Levels that DmxAuthorize takes as SecurityLevel on the API actions.
 */
namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
    public enum SecurityAccessLevel
    {
        Anonymous,
        Authenticated,
        View,
        Edit,
        Admin,
        Host,
        Add,
        DocAdmin,
        Upload
    }
}
