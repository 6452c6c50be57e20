<%@ Application Codebehind="Global.asax.vb" Inherits="UI.Cash.Web.Global_asax" Language="VB" %>
