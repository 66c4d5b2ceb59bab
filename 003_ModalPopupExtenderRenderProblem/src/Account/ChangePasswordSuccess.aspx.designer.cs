namespace ModalPopupExtenderRenderProblem.Account {
    
    
    public partial class ChangePasswordSuccess {
    }
}
