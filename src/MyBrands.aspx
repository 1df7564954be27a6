<%@ Page Title="My Brands" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.MyBrands" %>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    User: <asp:DropDownList ID="ddlUser" runat="server" DataSourceID="sdsUser" DataTextField="strUserName" DataValueField="UserID" AppendDataBoundItems="true">
        <asp:ListItem Value="-1" Text="- Select User -" />
    </asp:DropDownList>
    <asp:Button ID="btnLoad" runat="server" Text="Load" />
    <asp:Button ID="btnSave" runat="server" Text="Save" Enabled="false" /><br />
    Region: <asp:DropDownList ID="ddlRegion" runat="server" DataSourceID="sdsRegion" DataTextField="strRegionDesc2" DataValueField="strRegionDesc2" AppendDataBoundItems="true">
        <asp:ListItem Value="" Text="- No Region -" />
    </asp:DropDownList>
    <asp:CheckBoxList ID="cblBrands" runat="server" DataSourceID="sdsBrand" DataTextField="strBrand" DataValueField="BrandID" />
    <asp:SqlDataSource ID="sdsUser" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT UserID, strUserName FROM mstUser ORDER BY strUserName" />
    <asp:SqlDataSource ID="sdsBrand" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT BrandID, strBrand FROM mstBrand ORDER BY strBrand" />
    <asp:SqlDataSource ID="sdsRegion" runat="server" ConnectionString="<%$ ConnectionStrings:SuperbowlConnectionString %>" SelectCommand="SELECT DISTINCT strRegionDesc2 FROM mstBranch ORDER BY strRegionDesc2" />
</asp:Content>
