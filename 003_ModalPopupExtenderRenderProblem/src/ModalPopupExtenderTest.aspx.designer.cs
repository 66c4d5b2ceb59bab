namespace ModalPopupExtenderRenderProblem {
    
    
    public partial class ModalPopupExtenderTest {
        
        /// <summary>
        /// form1 control.
        /// </summary>
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        
        /// <summary>
        /// ScriptManager1 control.
        /// </summary>
        protected global::System.Web.UI.ScriptManager ScriptManager1;
        
        /// <summary>
        /// ShowMessageButton control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button ShowMessageButton;
        
        /// <summary>
        /// status control.
        /// </summary>
        protected global::System.Web.UI.WebControls.TextBox status;
        
        /// <summary>
        /// MessageBox control.
        /// </summary>
        protected global::ModalPopupExtenderRenderProblem.Dialogs.MessageBox MessageBox;
    }
}
