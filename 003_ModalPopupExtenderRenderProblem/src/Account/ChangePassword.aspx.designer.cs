namespace ModalPopupExtenderRenderProblem.Account {
    
    
    public partial class ChangePassword {
        
        /// <summary>
        /// ChangeUserPassword control.
        /// </summary>
        protected global::System.Web.UI.WebControls.ChangePassword ChangeUserPassword;
    }
}
