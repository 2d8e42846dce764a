<%@ Page AutoEventWireup="false" CodeBehind="downloadfile.aspx.vb" Inherits="Inventory_DownloadFile" %>
<form id="form1" runat="server"></form>
