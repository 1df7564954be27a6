<%@ Page Title="Adjustments" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.Adjestments" %>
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
    <asp:DropDownList ID="ddlRegion" runat="server" DataSourceID="sdsRegion" DataTextField="strRegionDesc2" DataValueField="strRegionDesc2" AppendDataBoundItems="true">
        <asp:ListItem Value="- All -" Text="- All -" />
    </asp:DropDownList>
    <asp:CheckBox ID="chkDecimal" runat="server" Text="Decimals" />
    <asp:Button ID="btnLoad" runat="server" Text="Load" />
    <asp:Button ID="btnSave" runat="server" Text="Save" Enabled="false" />
    <asp:Button ID="btnApply" runat="server" Text="Apply" Enabled="false" />
    <asp:Button ID="btnRecalc" runat="server" Text="Recalc" Enabled="false" />
    <asp:Button ID="btnExport" runat="server" Text="Export" Enabled="false" CausesValidation="false" />
    <asp:Label ID="lblBrand" runat="server" CssClass="labelBrand" />
    <asp:Label ID="lblMessage" runat="server" CssClass="boxError" />
    <asp:GridView ID="gvStats" runat="server" CssClass="gridviewDefault" Caption="STATS &amp; GROWTH" />
    <asp:GridView ID="gvPlanned" runat="server" CssClass="gridviewDefault" Caption="PLANNED &amp; PAST YEARS" />
    <asp:GridView ID="gvAdjusted" runat="server" DataSourceID="sdsRegionBlank" AutoGenerateColumns="false" CssClass="gridviewDefault">
        <Columns>
                <asp:BoundField DataField="#" HeaderText="#" />
                <asp:BoundField DataField="Region" HeaderText="Region" />
                <asp:TemplateField HeaderText="Jul"><ItemTemplate>
                    <asp:TextBox ID="txtJul" runat="server" CssClass="controlTextbox" Text='<%# Eval("Jul") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Aug"><ItemTemplate>
                    <asp:TextBox ID="txtAug" runat="server" CssClass="controlTextbox" Text='<%# Eval("Aug") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Sep"><ItemTemplate>
                    <asp:TextBox ID="txtSep" runat="server" CssClass="controlTextbox" Text='<%# Eval("Sep") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="Q1" HeaderText="Q1" />
                <asp:TemplateField HeaderText="Oct"><ItemTemplate>
                    <asp:TextBox ID="txtOct" runat="server" CssClass="controlTextbox" Text='<%# Eval("Oct") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Nov"><ItemTemplate>
                    <asp:TextBox ID="txtNov" runat="server" CssClass="controlTextbox" Text='<%# Eval("Nov") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Dec"><ItemTemplate>
                    <asp:TextBox ID="txtDec" runat="server" CssClass="controlTextbox" Text='<%# Eval("Dec") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="Q2" HeaderText="Q2" />
                <asp:TemplateField HeaderText="Jan"><ItemTemplate>
                    <asp:TextBox ID="txtJan" runat="server" CssClass="controlTextbox" Text='<%# Eval("Jan") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Feb"><ItemTemplate>
                    <asp:TextBox ID="txtFeb" runat="server" CssClass="controlTextbox" Text='<%# Eval("Feb") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Mar"><ItemTemplate>
                    <asp:TextBox ID="txtMar" runat="server" CssClass="controlTextbox" Text='<%# Eval("Mar") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="Q3" HeaderText="Q3" />
                <asp:TemplateField HeaderText="Apr"><ItemTemplate>
                    <asp:TextBox ID="txtApr" runat="server" CssClass="controlTextbox" Text='<%# Eval("Apr") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="May"><ItemTemplate>
                    <asp:TextBox ID="txtMay" runat="server" CssClass="controlTextbox" Text='<%# Eval("May") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:TemplateField HeaderText="Jun"><ItemTemplate>
                    <asp:TextBox ID="txtJun" runat="server" CssClass="controlTextbox" Text='<%# Eval("Jun") %>' />
                </ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="Q4" HeaderText="Q4" />
                <asp:BoundField DataField="Total" HeaderText="Total" />
                <asp:BoundField DataField="Average" HeaderText="Average" />
        </Columns>
    </asp:GridView>
    <asp:GridView ID="gvActual" runat="server" CssClass="gridviewDefault" />
    <asp:GridView ID="gvVariance1" runat="server" CssClass="gridviewDefault" Visible="false" />
    <asp:GridView ID="gvVariance2" runat="server" CssClass="gridviewDefault" Visible="false" />
    <asp:SqlDataSource ID="sdsFinYear" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT DISTINCT intFiscalYear FROM mstPeriod ORDER BY intFiscalYear" />
    <asp:SqlDataSource ID="sdsBrand" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT BrandID, strBrand FROM mstBrand WHERE blnActive = 1 ORDER BY strBrand" />
    <asp:SqlDataSource ID="sdsRegionBlank" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT strRegionOrder AS '#', strRegionDesc2 AS Region, '' AS Jul, '' AS Aug, '' AS Sep, '' AS Q1, '' AS Oct, '' AS Nov, '' AS Dec, '' AS Q2, '' AS Jan, '' AS Feb, '' AS Mar, '' AS Q3, '' AS Apr, '' AS May, '' AS Jun, '' AS Q4, '' AS Total, '' AS Average FROM mstBranch ORDER BY strRegionOrder" />
    <asp:SqlDataSource ID="sdsRegion" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT DISTINCT strRegionDesc2 FROM mstBranch ORDER BY strRegionDesc2" />
</asp:Content>
