// Stands in for the sign-in layer Sys.BusinessLayer.Info (SysSessions): the signed-in user as the
// sign-in pages keep it in the web session. It signs nobody in; it only reads the session.
using System.Web;

namespace Sys.BusinessLayer.Info
{
    public static class SysSessions
    {
        /// <summary>The signed-in user's name (session "login_UserName"); null outside a session.</summary>
        public static object login_UserName
        {
            get { return HttpContext.Current?.Session?["login_UserName"]; }
        }
    }
}

namespace Sys.Standard
{
    // The parts import this namespace and call nothing in it.
    internal static class NamespaceMarker { }
}
