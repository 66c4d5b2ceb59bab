<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="MessageBox.ascx.cs" Inherits="ModalPopupExtenderRenderProblem.Dialogs.MessageBox" %>
<asp:HiddenField ID="_Hint" runat="server" />
<asp:HiddenField ID="_Parameters" runat="server" />
<asp:HiddenField ID="dummy" runat="server" />
<asp:Panel ID="MessageBoxPanel" runat="server" CssClass="messageBox" BackColor="White" Width="400px">
    <ajaxToolkit:DropShadowExtender ID="DropShadowExtender1" runat="server" TargetControlID="MessageBoxBorderPanel" />
    <asp:Panel ID="MessageBoxBorderPanel" runat="server" BorderStyle="Solid" BorderWidth="1px">
        <div class="messageBoxHeader">
            <asp:Label ID="lbHeader" runat="server" Font-Bold="true" />
            <asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="~/Images/blank.gif" AlternateText="Close" Width="16px" Height="16px" OnClick="OnCloseClicked" />
        </div>
        <p><asp:Label ID="lbBody" runat="server" /></p>
        <div class="messageBoxButtons">
            <asp:Button ID="OKButton" runat="server" Text="OK" OnClick="OnOkClicked" />
            <asp:Button ID="CancelButton" runat="server" Text="Cancel" OnClick="OnCancelClicked" />
            <asp:Button ID="YesButton" runat="server" Text="Yes" OnClick="OnYesClicked" />
            <asp:Button ID="NoButton" runat="server" Text="No" OnClick="OnNoClicked" />
        </div>
    </asp:Panel>
</asp:Panel>
<ajaxToolkit:ModalPopupExtender ID="MessageBoxPopupExtender" runat="server" TargetControlID="dummy" PopupControlID="MessageBoxPanel" />
