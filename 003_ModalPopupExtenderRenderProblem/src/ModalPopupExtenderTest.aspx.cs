/*
 * Test page whose button opens the MessageBox dialog and stamps the current time.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace ModalPopupExtenderRenderProblem
{
    public partial class ModalPopupExtenderTest : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            
        }

        protected void ShowMessageButton_OnClick(object sender, EventArgs e)
        {
            // Only caption and message are given, so the hint is empty and only OK shows.
            MessageBox.Show("This is the messagebox.", "Hello and good luck");
            status.Text = DateTime.Now.ToString();
        }

    }
}
