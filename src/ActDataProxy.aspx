<%@ Page AutoEventWireup="false" Inherits="UI.Comm.Web.FrmActDataProxy" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>ActDataProxy</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
