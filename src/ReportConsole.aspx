<%@ Page Title="Reports" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.ReportConsole" %>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:RadioButtonList ID="rblReports" runat="server" RepeatDirection="Horizontal">
        <asp:ListItem Value="rpt.forecast" Text="Forecast Report" Selected="True" />
        <asp:ListItem Value="rpt.rsm" Text="RSM Report" />
    </asp:RadioButtonList>
    <asp:DropDownList ID="ddlFinYear" runat="server" DataSourceID="sdsFinYear" DataTextField="intFiscalYear" DataValueField="intFiscalYear" AppendDataBoundItems="true">
        <asp:ListItem Value="0" Text="- Fiscal Year -" />
    </asp:DropDownList>
    <asp:RequiredFieldValidator ID="valFinYear" runat="server" ControlToValidate="ddlFinYear" InitialValue="0" ErrorMessage="Pick a fiscal year" CssClass="boxError" />
    <asp:DropDownList ID="ddlBrand" runat="server" DataSourceID="sdsBrand" DataTextField="strBrand" DataValueField="BrandID" AppendDataBoundItems="true">
        <asp:ListItem Value="-1" Text="- My Brands -" />
        <asp:ListItem Value="0" Text="- All Brands -" Selected="True" />
    </asp:DropDownList>
    <asp:DropDownList ID="ddlPrincipal" runat="server" DataSourceID="sdsPrincipal" DataTextField="strPrincipal" DataValueField="PrincipalID" AppendDataBoundItems="true">
        <asp:ListItem Value="0" Text="- All Principals -" />
    </asp:DropDownList>
    <asp:DropDownList ID="ddlBrandManager" runat="server" DataSourceID="sdsBrandManager" DataTextField="strBrandManager" DataValueField="BrandManagerID" AppendDataBoundItems="true">
        <asp:ListItem Value="0" Text="- All Brand Managers -" />
    </asp:DropDownList>
    <asp:DropDownList ID="ddlDailyReportGrouping" runat="server" DataSourceID="sdsDailyReportGrouping" DataTextField="strGroupingDaily" DataValueField="GroupingDailyID" AppendDataBoundItems="true">
        <asp:ListItem Value="-1" Text="- All Groupings -" />
    </asp:DropDownList>
    <asp:DropDownList ID="ddlRegion" runat="server" DataSourceID="sdsRegion" DataTextField="strRegionDesc2" DataValueField="strRegionDesc2" AppendDataBoundItems="true">
        <asp:ListItem Value="- All -" Text="- All -" />
    </asp:DropDownList>
    <asp:CheckBox ID="chkDecimal" runat="server" Text="Decimals" />
    <asp:Button ID="btnRun" runat="server" Text="Run" />
    <asp:Button ID="btnExport" runat="server" Text="Export" Enabled="false" />
    <asp:LinkButton ID="lbRun" runat="server" Text="Run in a new window" CausesValidation="false" />
    <asp:LinkButton ID="lbOpen" runat="server" Text="Open in a new window" CausesValidation="false" />
    <h3><asp:Label ID="lblReportName" runat="server" /></h3>
    <asp:PlaceHolder ID="phReport" runat="server" />
    <asp:SqlDataSource ID="sdsFinYear" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT DISTINCT intFiscalYear FROM mstPeriod ORDER BY intFiscalYear" />
    <asp:SqlDataSource ID="sdsBrand" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT BrandID, strBrand FROM mstBrand ORDER BY strBrand" />
    <asp:SqlDataSource ID="sdsPrincipal" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT PrincipalID, strPrincipal FROM mstPrincipal ORDER BY strPrincipal" />
    <asp:SqlDataSource ID="sdsBrandManager" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT BrandManagerID, strBrandManager FROM mstBrandManager ORDER BY strBrandManager" />
    <asp:SqlDataSource ID="sdsDailyReportGrouping" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT GroupingDailyID, strGroupingDaily FROM mstGroupingDaily ORDER BY strGroupingDaily" />
    <asp:SqlDataSource ID="sdsRegion" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT DISTINCT strRegionDesc2 FROM mstBranch ORDER BY strRegionDesc2" />
</asp:Content>
