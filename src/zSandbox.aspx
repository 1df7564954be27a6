<%@ Page Title="Developer" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.zSandbox" %>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:Button ID="Button1" runat="server" Text="Test Copy Brand" />
    <asp:Button ID="btnTestXtab" runat="server" Text="Test Crosstab" />
</asp:Content>
