namespace ModalPopupExtenderRenderProblem.Dialogs {
    
    
    public partial class MessageBox {
        
        /// <summary>
        /// _Hint control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField _Hint;
        
        /// <summary>
        /// _Parameters control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField _Parameters;
        
        /// <summary>
        /// dummy control.
        /// </summary>
        protected global::System.Web.UI.WebControls.HiddenField dummy;
        
        /// <summary>
        /// MessageBoxPanel control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Panel MessageBoxPanel;
        
        /// <summary>
        /// DropShadowExtender1 control.
        /// </summary>
        protected global::AjaxControlToolkit.DropShadowExtender DropShadowExtender1;
        
        /// <summary>
        /// MessageBoxBorderPanel control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Panel MessageBoxBorderPanel;
        
        /// <summary>
        /// lbHeader control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Label lbHeader;
        
        /// <summary>
        /// ImageButton1 control.
        /// </summary>
        protected global::System.Web.UI.WebControls.ImageButton ImageButton1;
        
        /// <summary>
        /// lbBody control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Label lbBody;
        
        /// <summary>
        /// OKButton control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button OKButton;
        
        /// <summary>
        /// CancelButton control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button CancelButton;
        
        /// <summary>
        /// YesButton control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button YesButton;
        
        /// <summary>
        /// NoButton control.
        /// </summary>
        protected global::System.Web.UI.WebControls.Button NoButton;
        
        /// <summary>
        /// MessageBoxPopupExtender control.
        /// </summary>
        protected global::AjaxControlToolkit.ModalPopupExtender MessageBoxPopupExtender;
    }
}
