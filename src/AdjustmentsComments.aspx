<%@ Page Title="Adjustments Comments" Language="C#" MasterPageFile="~/Admin.Master" AutoEventWireup="false" Inherits="TelviLor.AdjustmentsComments" %>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h3>Adjustment comments</h3>
    <p>Double-click a cell of the adjusted forecast on the Adjustments page to read its notes and log, and to add a note.
       Each saved change adds a line to the cell's log; the log shows as the cell's tip.</p>
</asp:Content>
