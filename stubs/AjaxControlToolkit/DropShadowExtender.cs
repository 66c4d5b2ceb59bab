// Stand-in for the AJAX Control Toolkit's drop shadow extender: its target gets a drop shadow,
// drawn by the browser from a style rendered on the server.
using System.Web.UI;
using System.Web.UI.WebControls;

namespace AjaxControlToolkit
{
    public class DropShadowExtender : Control
    {
        public string TargetControlID
        {
            get { return (string)ViewState["TargetControlID"]; }
            set { ViewState["TargetControlID"] = value; }
        }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            ((WebControl)NamingContainer.FindControl(TargetControlID)).Style["box-shadow"] = "5px 5px 5px #808080";
        }
    }
}
