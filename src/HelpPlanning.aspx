<%@ Page Title="Help" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.HelpPlanning" %>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h3>Planning help</h3>
    <ol>
        <li>Pick the fiscal year and the brand, and optionally a brand whose sales rhythm to copy, then press Load.</li>
        <li>Enter the QF target and press Calculate: the target is spread over the regions by their average contribution, and over the months by the sales rhythm.</li>
        <li>Change a region's total and press Re-Calculate to spread it again; Save writes the plan for a future fiscal year.</li>
    </ol>
    <asp:Image ID="imgHelp1" runat="server" ImageUrl="~/Images/blank.png" AlternateText="" />
    <p><asp:HyperLink ID="aDownload" runat="server" NavigateUrl="~/Images/blank.png" Text="Download the planning guide" /></p>
</asp:Content>
