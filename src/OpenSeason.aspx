<%@ Page Title="Open Season" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.OpenSeason" %>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <table>
        <tr><th>Start</th><th>End</th></tr>
        <tr><td><asp:Calendar ID="calDateStart" runat="server" /></td><td><asp:Calendar ID="calDateEnd" runat="server" /></td></tr>
    </table>
    <asp:Button ID="btnSet" runat="server" Text="Set" />
    <asp:Label ID="lblMessage" runat="server" CssClass="boxGood" />
    <asp:GridView ID="gvOpenSeason" runat="server" DataSourceID="sdsOpenSeason" CssClass="gridviewDefault" Caption="Open Seasons" />
    <asp:SqlDataSource ID="sdsOpenSeason" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>"
        SelectCommand="SELECT OpenSeasonID, refBrandID, strDateStart, strDateEnd, strLastUser, strLastEdit FROM mstOpenSeason ORDER BY OpenSeasonID DESC" />
</asp:Content>
