// Stand-in for DotNetNuke.Web.UI.WebControls' upload controls (DNN host): DNN's names for the Telerik
// upload controls, which do the work.
namespace DotNetNuke.Web.UI.WebControls
{
    public class DnnAsyncUpload : Telerik.Web.UI.RadAsyncUpload
    {
    }

    public class DnnProgressArea : Telerik.Web.UI.RadProgressArea
    {
    }

    public class DnnProgressManager : Telerik.Web.UI.RadProgressManager
    {
    }
}
