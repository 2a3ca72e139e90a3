<%@ Application Inherits="PackageDetailReport.GlobalParam" %>
