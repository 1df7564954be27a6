<%@ Page Language="C#" AutoEventWireup="false" Inherits="TelviLor.Comments" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Comments</title>
</head>
<body style="font-family: Arial, sans-serif; font-size: 12px;">
    <form id="form1" runat="server">
        <asp:TextBox ID="txtNotes" runat="server" TextMode="MultiLine" Rows="5" Columns="60" /><br />
        <asp:Button ID="btnCommentsSave" runat="server" Text="Save" />
        <asp:Button ID="btnCommentsClose" runat="server" Text="Close" OnClientClick="window.close(); return false;" UseSubmitBehavior="false" />
        <p><asp:Literal ID="lblLastEdit" runat="server" /></p>
        <ul><asp:Label ID="lblLog" runat="server" /></ul>
    </form>
</body>
</html>
