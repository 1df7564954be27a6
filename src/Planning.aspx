<%@ Page Title="Planning" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.Planning" %>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:HyperLink ID="aHelp" runat="server" NavigateUrl="~/HelpPlanning.aspx" Target="_blank"><asp:Image ID="imhHelp" runat="server" ImageUrl="~/Images/blank.png" AlternateText="Help" />Help</asp:HyperLink><br />
    <asp:DropDownList ID="ddlFinYear" runat="server" DataSourceID="sdsFinYear" DataTextField="intFiscalYear" DataValueField="intFiscalYear" AppendDataBoundItems="true">
        <asp:ListItem Value="0" Text="- Fiscal Year -" />
    </asp:DropDownList>
    <asp:RequiredFieldValidator ID="valFinYear" runat="server" ControlToValidate="ddlFinYear" InitialValue="0" ErrorMessage="Pick a fiscal year" CssClass="boxError" />
    <asp:DropDownList ID="ddlBrand" runat="server" DataSourceID="sdsBrand" DataTextField="strBrand" DataValueField="BrandID" AppendDataBoundItems="true">
        <asp:ListItem Value="0" Text="- Brand -" />
    </asp:DropDownList>
    <asp:RequiredFieldValidator ID="valBrand" runat="server" ControlToValidate="ddlBrand" InitialValue="0" ErrorMessage="Pick a brand" CssClass="boxError" />
    Copy rhythm of: <asp:DropDownList ID="ddlBrandCopy" runat="server" DataSourceID="sdsBrand" DataTextField="strBrand" DataValueField="BrandID" AppendDataBoundItems="true">
        <asp:ListItem Value="0" Text="- None -" />
    </asp:DropDownList>
    <asp:RequiredFieldValidator ID="valBrandCopy2" runat="server" ControlToValidate="ddlBrandCopy" InitialValue="-1" ErrorMessage="Pick another brand to copy" CssClass="boxError" />
    <asp:Button ID="btnLoad" runat="server" Text="Load" />
    <asp:Label ID="lblBrand" runat="server" CssClass="labelBrand" />
    <asp:Label ID="lblMessage" runat="server" CssClass="boxError" />
    <asp:GridView ID="gvSalesR1" runat="server" CssClass="gridviewDefault" Visible="false" />
    <asp:GridView ID="gvSalesR2" runat="server" CssClass="gridviewDefault" Visible="false" />
    <asp:GridView ID="gvStats" runat="server" CssClass="gridviewDefault" Visible="false" />
    <table>
        <tr><th></th><th>Sales LY</th><th>Sales YTD</th><th>Projected</th><th>% Completed</th><th>QF Current</th></tr>
        <tr><td></td><td><asp:Literal ID="ldblSalesLY" runat="server" /></td><td><asp:Literal ID="ldblSalesTY" runat="server" /></td>
            <td><asp:TextBox ID="ldblSalesProjected" runat="server" ReadOnly="true" /></td><td><asp:Literal ID="lpercCompleted" runat="server" /></td>
            <td><asp:Literal ID="ldblQFCurrent" runat="server" /></td></tr>
        <tr><th>Growth</th><th><asp:Literal ID="lblBGLY" runat="server" /></th><th><asp:Literal ID="lblBGTY" runat="server" /></th>
            <th><asp:Literal ID="lblBGProjected" runat="server" /></th><th><asp:Literal ID="lblBGForecast" runat="server" /></th><th></th></tr>
        <tr><td></td><td><asp:Literal ID="percBGLY" runat="server" /></td><td><asp:Literal ID="percBGTY" runat="server" /></td>
            <td><asp:Literal ID="percBGProjected" runat="server" /></td><td><asp:Label ID="percBGForecast" runat="server" /></td><td></td></tr>
    </table>
    QF Target: <asp:TextBox ID="txtQFTarget" runat="server" CssClass="textNumeric" />
    <asp:Button ID="btnCalculate" runat="server" Text="Calculate" />
    <asp:Button ID="btnCalculateRe" runat="server" Text="Re-Calculate" />
    <asp:Button ID="btnSave" runat="server" Text="Save" Enabled="false" />
    <asp:GridView ID="gvPlanning" runat="server" DataSourceID="sdsRegionBlank" AutoGenerateColumns="false" CssClass="gridviewDefault">
        <Columns>
                <asp:BoundField DataField="#" HeaderText="#" />
                <asp:BoundField DataField="Region" HeaderText="Region" />
                <asp:BoundField DataField="Jul" HeaderText="Jul" />
                <asp:BoundField DataField="Aug" HeaderText="Aug" />
                <asp:BoundField DataField="Sep" HeaderText="Sep" />
                <asp:BoundField DataField="Q1" HeaderText="Q1" />
                <asp:BoundField DataField="Oct" HeaderText="Oct" />
                <asp:BoundField DataField="Nov" HeaderText="Nov" />
                <asp:BoundField DataField="Dec" HeaderText="Dec" />
                <asp:BoundField DataField="Q2" HeaderText="Q2" />
                <asp:BoundField DataField="Jan" HeaderText="Jan" />
                <asp:BoundField DataField="Feb" HeaderText="Feb" />
                <asp:BoundField DataField="Mar" HeaderText="Mar" />
                <asp:BoundField DataField="Q3" HeaderText="Q3" />
                <asp:BoundField DataField="Apr" HeaderText="Apr" />
                <asp:BoundField DataField="May" HeaderText="May" />
                <asp:BoundField DataField="Jun" HeaderText="Jun" />
                <asp:BoundField DataField="Q4" HeaderText="Q4" />
                <asp:TemplateField HeaderText="Total"><ItemTemplate>
                    <asp:TextBox ID="txtTotal" runat="server" CssClass="controlTextbox" Text='<%# Eval("Total") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="Average" HeaderText="Average" />
        </Columns>
    </asp:GridView>
    <asp:TextBox ID="planningAnchor" runat="server" Width="1" BorderStyle="None" />
    <asp:SqlDataSource ID="sdsFinYear" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT DISTINCT intFiscalYear FROM mstPeriod ORDER BY intFiscalYear" />
    <asp:SqlDataSource ID="sdsBrand" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT BrandID, strBrand FROM mstBrand WHERE blnActive = 1 ORDER BY strBrand" />
    <asp:SqlDataSource ID="sdsRegionBlank" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT strRegionOrder AS '#', strRegionDesc2 AS Region, '' AS Jul, '' AS Aug, '' AS Sep, '' AS Q1, '' AS Oct, '' AS Nov, '' AS Dec, '' AS Q2, '' AS Jan, '' AS Feb, '' AS Mar, '' AS Q3, '' AS Apr, '' AS May, '' AS Jun, '' AS Q4, '' AS Total, '' AS Average FROM mstBranch ORDER BY strRegionOrder" />
</asp:Content>
