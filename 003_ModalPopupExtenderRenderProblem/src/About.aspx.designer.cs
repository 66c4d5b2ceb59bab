namespace ModalPopupExtenderRenderProblem {
    
    
    public partial class About {
    }
}
