''' <summary>
''' An ASP.NET page that shows the usage history of one package. Page_Load opens the ODBC connection
''' into reportCnn, which is shared across the page's events, styles the grid, and reads PackageID,
''' ProductLevelID and ShowCommission from the query string. It then calls LoadPackageHistoryDetail,
''' which queries the report model twice on that connection: once for the header label and once for
''' the history rows. It copies those rows into an all-text DataTable that is bound to the grid.
''' Page_Unload closes the connection after rendering.
''' </summary>
Public Class ViewPackageHistoryDetail
    Inherits System.Web.UI.Page
    Protected WithEvents dtgDisplayHistoryDetail As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblFooter As System.Web.UI.WebControls.Label
    Protected WithEvents lblHeader As System.Web.UI.WebControls.Label

    Dim conn As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Opened in Page_Load and used by every report query; Page_Unload closes it, so it must not be
    ''' closed earlier in the request.
    ''' </summary>
    Dim reportCnn As System.Data.Odbc.OdbcConnection

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        reportCnn = conn.EstablishConnection()
        SetDataGridAppearance()

        ' Query-string values arrive as strings and are converted implicitly to Integer here; the
        ' same applies to the next two reads.
        Dim PackageID As Integer = Request.QueryString("PackageID")
        Dim ProductLevelID As Integer = Request.QueryString("ProductLevelID")

        ' 0 shows the plain history; 1 adds a CommissionPrice column and a totals row.
        Dim ShowCommission As Integer = Request.QueryString("ShowCommission")
        LoadPackageHistoryDetail(PackageID, ProductLevelID, ShowCommission)
    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        If Not reportCnn Is Nothing Then reportCnn.Close()
    End Sub

    Private Sub SetDataGridAppearance()
        Dim backcolor As String = GlobalParam.AdminBGColor
        If backcolor <> "" Then
            ' Replaces the leading "#" with "&H" so VB's string-to-integer conversion reads the
            ' digits as hex, e.g. "#507093" becomes "&H507093".
            backcolor = "&H" & Mid(backcolor, 2)
            dtgDisplayHistoryDetail.HeaderStyle.BackColor = Drawing.Color.FromArgb(backcolor)
        End If
    End Sub

    Private Sub LoadPackageHistoryDetail(ByVal packageID As Integer, ByVal productLevelID As Integer, ByVal showCommission As Integer)
        Dim rptModel As New clsPackageDetailReportMySQL
        ' This first result feeds only the header; Rows(0) below requires it to return at least
        ' one row.
        Dim details As DataTable = rptModel.GetPackageDetail(reportCnn, packageID, productLevelID)

        Dim i As Integer
        ' Every database value is HTML-encoded because the label renders its text as markup; only
        ' the literal <br> tags and the fixed Thai text stay unencoded.
        Dim tempStr As String = HtmlText(details.Rows(0).Item("PackageNumber")) & " - " & HtmlText(details.Rows(0).Item("ProductCode")) & " " & HtmlText(details.Rows(0).Item("ProductName")) & "<br>คุณ" & HtmlText(details.Rows(0).Item("PackageFirstName")) & " " & HtmlText(details.Rows(0).Item("PackageLastName")) & "<br>"
        If Not IsDBNull(details.Rows(0).Item("ExpireDate")) Then
            tempStr = tempStr & "วันหมดอายุ " & Format(details.Rows(0).Item("ExpireDate"), "Medium Date")
        End If
        lblHeader.Text = tempStr

        Dim rsTable As New DataTable
        Dim rsRow As DataRow

        rsTable.Columns.Add("No")
        rsTable.Columns.Add("Product Name")
        rsTable.Columns.Add("Use Date")
        rsTable.Columns.Add("Use Time")
        rsTable.Columns.Add("Staff Name")

        Dim totalCommission As Decimal
        Dim totalPrice As Decimal

        ' The details variable is reused: from here on it holds one row per package item rather
        ' than the header data.
        If showCommission = 0 Then
            details = rptModel.GetPackageHistoryDetail(reportCnn, packageID, productLevelID)
        Else
            details = rptModel.GetPackageHistoryDetailIncludeCommission(reportCnn, packageID, productLevelID)

            rsTable.Columns.Add("CommissionPrice")

            totalCommission = 0
            totalPrice = 0
        End If

        Dim durationValue As Integer
        Dim startDate As Date
        Dim endDate As Date

        For i = 0 To details.Rows.Count - 1

            rsRow = rsTable.NewRow
            rsRow("No") = i + 1 & "."
            rsRow("Product Name") = HtmlText(details.Rows(i).Item("ProductCode")) & " " & HtmlText(details.Rows(i).Item("ProductName"))

            ' A status of 0 gets placeholder dashes instead of a date, time and staff. Its
            ' commission is added to totalPrice, not totalCommission.
            If details.Rows(i).Item("PackageStatus") = 0 Then
                rsRow("Use Date") = "-"
                rsRow("Use Time") = "-"
                rsRow("Staff Name") = "-"

                If showCommission = 1 Then
                    If Not IsDBNull(details.Rows(i).Item("CommissionPrice")) Then
                        rsRow("CommissionPrice") = Format(details.Rows(i).Item("CommissionPrice"), "#,##0.00")
                        totalPrice = totalPrice + details.Rows(i).Item("CommissionPrice")
                    Else
                        rsRow("CommissionPrice") = "0.00"
                    End If
                End If
            Else
                'start date
                rsRow("Use Date") = Format(details.Rows(i).Item("UseDate"), "Medium Date")

                'start time
                If Not IsDBNull(details.Rows(i).Item("StartTime")) Then
                    startDate = CDate(details.Rows(i).Item("StartTime"))
                    durationValue = CInt(details.Rows(i).Item("DurationTime"))

                    ' The end time is the start plus DurationTime minutes, e.g. 13:30 with 90
                    ' gives "13:30 - 15:00".
                    endDate = startDate.AddMinutes(durationValue)
                    tempStr = Format(startDate, "HH:mm") & " - " & Format(endDate, "HH:mm")
                Else
                    tempStr = ""
                End If
                rsRow("Use Time") = tempStr

                'staff name
                If Not IsDBNull(details.Rows(i).Item("StaffCode")) Then
                    tempStr = HtmlText(details.Rows(i).Item("StaffCode")) & " " & HtmlText(details.Rows(i).Item("StaffFirstName")) & "  " & HtmlText(details.Rows(i).Item("StaffLastName"))
                Else
                    tempStr = ""
                End If
                rsRow("Staff Name") = tempStr
                'end staff name

                If showCommission = 1 Then
                    If Not IsDBNull(details.Rows(i).Item("CommissionPrice")) Then
                        rsRow("CommissionPrice") = Format(details.Rows(i).Item("CommissionPrice"), "#,##0.00")
                        ' Only rows with a non-zero status add to totalCommission; null
                        ' commissions show "0.00" and add nothing.
                        totalCommission = totalCommission + details.Rows(i).Item("CommissionPrice")
                    Else
                        rsRow("CommissionPrice") = "0.00"
                    End If
                End If
            End If

            rsTable.Rows.Add(rsRow)
        Next

        If showCommission = 1 Then
            rsRow = rsTable.NewRow
            rsRow("Product Name") = "Total Commission Price"
            rsRow("Use Date") = "-"
            rsRow("Use Time") = "-"
            rsRow("Staff Name") = "-"
            ' Shows both sums as "commission/price". For example, used rows of 150 and 200 plus an
            ' unused row of 100 give "350.00/100.00".
            rsRow("CommissionPrice") = Format(totalCommission, "#,##0.00") & "/" & Format(totalPrice, "#,##0.00")

            rsTable.Rows.Add(rsRow)
        End If

        ' All cells are preformatted strings, so the grid does no number or date formatting of its
        ' own.
        dtgDisplayHistoryDetail.DataSource = rsTable
        dtgDisplayHistoryDetail.DataBind()
    End Sub

    Private Function HtmlText(ByVal value As Object) As String
        ' Convert.ToString turns DBNull and Nothing into an empty string before encoding, so null
        ' columns render blank instead of throwing.
        Return System.Web.HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

End Class
