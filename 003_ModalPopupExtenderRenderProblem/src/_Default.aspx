<%@ Page Title="Home Page" Language="C#" MasterPageFile="~/SiteMaster.master" AutoEventWireup="true" CodeBehind="_Default.aspx.cs" Inherits="ModalPopupExtenderRenderProblem._Default" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Welcome to ASP.NET!</h2>
    <p>The <a href="ModalPopupExtenderTest.aspx">modal popup test page</a> shows the MessageBox.</p>
</asp:Content>
