<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="ModalPopupExtenderTest.aspx.cs" Inherits="ModalPopupExtenderRenderProblem.ModalPopupExtenderTest" %>
<%@ Register Src="~/Dialogs/MessageBox.ascx" TagPrefix="uc" TagName="MessageBox" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ModalPopupExtender Test</title>
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:Button ID="ShowMessageButton" runat="server" Text="Show message" OnClick="ShowMessageButton_OnClick" />
    <asp:TextBox ID="status" runat="server" />
    <uc:MessageBox ID="MessageBox" runat="server" />
    </form>
</body>
</html>
