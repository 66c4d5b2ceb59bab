/*
 * Application-wide hooks for start, end, unhandled errors and session start and end; every handler
 * is empty, so the application adds nothing at these points.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace ModalPopupExtenderRenderProblem
{
    public partial class Global : System.Web.HttpApplication
    {

        private void Application_Start(object sender, EventArgs e)
        {
        }

        private void Application_End(object sender, EventArgs e)
        {
        }

        private void Application_Error(object sender, EventArgs e)
        {
        }

        private void Session_Start(object sender, EventArgs e)
        {
        }

        private void Session_End(object sender, EventArgs e)
        {
        }
    }
}
