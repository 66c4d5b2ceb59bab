// Stand-in for the AJAX Control Toolkit's modal popup extender, rendered on the server with no
// client script: the popup control is hidden until Show(), then shown over a background that
// covers the page, and it stays shown across postbacks until Hide(). A disabled extender leaves
// the popup control alone.
using System.Web.UI;
using System.Web.UI.WebControls;

namespace AjaxControlToolkit
{
    public class ModalPopupExtender : Control
    {
        public string TargetControlID
        {
            get { return (string)ViewState["TargetControlID"]; }
            set { ViewState["TargetControlID"] = value; }
        }

        public string PopupControlID
        {
            get { return (string)ViewState["PopupControlID"]; }
            set { ViewState["PopupControlID"] = value; }
        }

        public bool Enabled
        {
            get { return (bool?)ViewState["Enabled"] ?? true; }
            set { ViewState["Enabled"] = value; }
        }

        private bool Shown
        {
            get { return (bool?)ViewState["Shown"] ?? false; }
            set { ViewState["Shown"] = value; }
        }

        public void Show()
        {
            Shown = true;
        }

        public void Hide()
        {
            Shown = false;
        }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            if (!Enabled) return;
            var popup = (WebControl)NamingContainer.FindControl(PopupControlID);
            if (Shown)
            {
                popup.Style["display"] = "block";
                popup.Style["position"] = "fixed";
                popup.Style["left"] = "50%";
                popup.Style["top"] = "30%";
                popup.Style["transform"] = "translate(-50%, -30%)";
                popup.Style["z-index"] = "10001";
            }
            else
            {
                popup.Style["display"] = "none";
            }
        }

        protected override void Render(HtmlTextWriter writer)
        {
            if (Enabled && Shown)
                writer.Write("<div id=\"" + ClientID + "_backgroundElement\" style=\"position:fixed;left:0;top:0;width:100%;height:100%;z-index:10000;background-color:#000;opacity:0.5\"></div>");
        }
    }
}
