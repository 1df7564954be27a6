<%@ Page Title="Home" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.Home" %>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h3><asp:Label ID="lblReportName" runat="server" /></h3>
    <asp:PlaceHolder ID="phReport" runat="server" />
</asp:Content>
