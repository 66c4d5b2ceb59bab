/*
 * Code-behind for the page hosting the ChangePassword control; its empty load handler adds no
 * behavior.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace ModalPopupExtenderRenderProblem.Account
{
    public partial class ChangePassword : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }
}
