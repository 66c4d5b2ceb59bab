/*
 * Code-behind for the login page, which only rewrites the register link on each load.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace ModalPopupExtenderRenderProblem.Account
{
    public partial class Login : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            // Passes the ReturnUrl query value on to Register.aspx, URL-encoded so characters such
            // as & or ? in it stay inside that one parameter.
            RegisterHyperLink.NavigateUrl = "Register.aspx?ReturnUrl=" + HttpUtility.UrlEncode(Request.QueryString["ReturnUrl"]);
        }
    }
}
