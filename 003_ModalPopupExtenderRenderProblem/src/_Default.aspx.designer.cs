namespace ModalPopupExtenderRenderProblem {
    
    
    public partial class _Default {
    }
}
