/*
 * Holds one private static method that builds a new ASP.global_asax; the private constructor keeps
 * the holder itself from being instantiated.
 */
namespace __ASP
{
using System.Security.Principal;
using System.Web;
using System.Web.Caching;
using System.Web.Configuration;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.SessionState;
using System.Web.Security;
using System.Web.Hosting;

    
internal class FastObjectFactory_app_global_asax {
    private FastObjectFactory_app_global_asax() { }
    private static object Create_ASP_global_asax() { return new ASP.global_asax(); }
}
}
