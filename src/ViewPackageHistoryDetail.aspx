<%@ Page AutoEventWireup="false" Inherits="PackageDetailReport.ViewPackageHistoryDetail" %>
<html>
<head><meta charset="utf-8"><title>Package History</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label id="lblHeader" runat="server" /><br>
<asp:DataGrid id="dtgDisplayHistoryDetail" runat="server" />
<asp:Label id="lblFooter" runat="server" />
</form>
</body>
</html>
