<%@ Application Codebehind="Global.asax.cs" Inherits="ModalPopupExtenderRenderProblem.Global" Language="C#" %>
