<%@ Page Language="C#" AutoEventWireup="false" Inherits="TelviLor.Index" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>TelviLor Forecasting</title>
</head>
<body>
    <form id="form1" runat="server">
        <h2>TelviLor Forecasting</h2>
        <p>Sign in with your Windows account.</p>
        <asp:Button ID="btnLogin" runat="server" Text="Login" />
        <p><asp:Label ID="lblMessage" runat="server" /></p>
    </form>
</body>
</html>
