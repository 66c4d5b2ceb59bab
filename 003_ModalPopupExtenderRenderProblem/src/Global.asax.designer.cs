namespace ModalPopupExtenderRenderProblem {
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.Security;

    public partial class Global : System.Web.HttpApplication {
    }
}
