<%@ Page AutoEventWireup="false" Inherits="PackageDetailReport.PackageDetailReport" %>
<html>
<head><meta charset="utf-8"><title>Package Detail Report</title></head>
<body>
<form id="Form1" runat="server">
<asp:Label id="lblReportHeader" runat="server" /><br>
<asp:Label id="Label1" runat="server" Text="Report by:" />
<asp:RadioButton id="optByPackageName" runat="server" GroupName="ReportBy" Text="by package" AutoPostBack="True" />
<asp:RadioButton id="optByMemberName" runat="server" GroupName="ReportBy" Text="by member name" AutoPostBack="True" /><br>
<asp:ListBox id="lstPackageName" runat="server" SelectionMode="Multiple" Rows="10" />
<asp:ListBox id="lstMemberName" runat="server" SelectionMode="Multiple" Rows="10" /><br>
<asp:CheckBox id="chkShowCommissionPrice" runat="server" Text="show commission price" />
<asp:Button id="cmdSubmit" runat="server" Text="Submit" /><br>
<asp:DataGrid id="dtgDisplayReport" runat="server" AllowPaging="True" />
</form>
</body>
</html>
