<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="FrmMediaFile.aspx.vb" Inherits="UI.Cash.Web.FrmMediaFile" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>入帳磁片</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
