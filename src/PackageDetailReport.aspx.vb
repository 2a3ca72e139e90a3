' Builds an admin report of product packages and how each of their items has been used, filtered
' either by chosen packages or by chosen buyers. On first load, InitialListBox fills both list
' boxes from the database. On submit, CreatePackageDetailReport checks that a selection exists,
' has clsPackageDetailReportMySQL build working tables for the chosen filter, and
' DisplayReportPage pivots the resulting detail rows into one grid row per package and product
' level. One ODBC connection, opened in Page_Load and closed in Page_Unload, is passed to every
' database call of a request, and each grid page change reruns the whole build.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Data
Imports System.Math
Imports System.Data.Odbc
Imports POSMySQL
Public Class PackageDetailReport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Target page of the popup links built by GeneratePackageHistoryURL; the package and level IDs
    ''' are appended to it as a query string.
    ''' </summary>
    Private DisplayPackageHistoryFileName As String = "ViewPackageHistoryDetail.aspx"
    Private conn As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Lives for one request only, and every clsPackageDetailReportMySQL call receives this same
    ''' connection, so the Create calls and the Get calls that read their results share it.
    ''' </summary>
    Private reportCnn As System.Data.Odbc.OdbcConnection

#Region " Web Form Designer Generated Code "

    Protected WithEvents lstPackageName As System.Web.UI.WebControls.ListBox
    Protected WithEvents cmdSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents lblReportHeader As System.Web.UI.WebControls.Label
    Protected WithEvents dtgDisplayReport As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents optByPackageName As System.Web.UI.WebControls.RadioButton
    Protected WithEvents optByMemberName As System.Web.UI.WebControls.RadioButton
    Protected WithEvents lstMemberName As System.Web.UI.WebControls.ListBox
    Protected WithEvents chkShowCommissionPrice As System.Web.UI.WebControls.CheckBox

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
        ' A connection is set up on every request, including postbacks, before any control is
        ' touched, and closed when the page unloads.
        reportCnn = conn.EstablishConnection()

        ' Applied before anything is bound, so the header color is set on first loads and
        ' postbacks alike.
        Call SetDataGridAppearance()

        ' The lists are filled and the package filter chosen only on first load; on postbacks the
        ' list items and selections come back from view state.
        If Not (IsPostBack) Then

            Call InitialListBox()

            optByPackageName.Checked = True
            optByMemberName.Checked = False
            lstPackageName.Enabled = True
            lstMemberName.Enabled = False
            dtgDisplayReport.CurrentPageIndex = 0
            dtgDisplayReport.PagerStyle.Mode = PagerMode.NumericPages

        End If
        lblReportHeader.Text = "รายงานแสดงรายละเอียดของ Package"

    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' The Nothing check keeps unload from throwing when no connection was set.
        If Not reportCnn Is Nothing Then reportCnn.Close()
    End Sub

    Private Sub SetDataGridAppearance()

        Dim bgColor As String = GlobalParam.AdminBGColor
        ' The first character of the setting is dropped and the rest is read as a hexadecimal
        ' integer, so "#336699" becomes &H336699 and is passed to Color.FromArgb as a packed
        ' value; an empty setting leaves the grid's own header color.
        If Not bgColor = "" Then
            dtgDisplayReport.HeaderStyle.BackColor = Color.FromArgb(CInt("&H" & Mid(bgColor, 2)))
        End If

    End Sub

    Private Sub InitialListBox()
        Dim oRsBuyer, oRsPackageNo As DataTable
        Dim rsTemp As DataTable
        Dim oRow As DataRow
        Dim prevValue As String
        Dim i As Integer

        Dim pkgDetail As New clsPackageDetailReportMySQL

        oRsBuyer = New DataTable
        oRsPackageNo = New DataTable

        rsTemp = pkgDetail.LoadPackageName(reportCnn)


        oRsPackageNo.Columns.Add("ProductID")
        oRsPackageNo.Columns.Add("ProductCode")
        oRsPackageNo.Columns.Add("ProductName")

        For i = 0 To rsTemp.Rows.Count - 1

            ' A row is added only when its code differs from the row just before it, so duplicates
            ' are removed only when adjacent, which relies on LoadPackageName returning rows
            ' grouped by ProductCode.
            If Not prevValue = rsTemp.Rows(i).Item("ProductCode") Then

                prevValue = CStr(rsTemp.Rows(i).Item("ProductCode"))
                oRow = oRsPackageNo.NewRow
                oRow("ProductID") = rsTemp.Rows(i).Item("ProductID")
                oRow("ProductCode") = rsTemp.Rows(i).Item("ProductCode")
                ' The display text puts the code before the name, e.g. code P01 and name Gold give
                ' "P01 Gold", while the list value stays the bare code used later as the search
                ' key.
                oRow("ProductName") = rsTemp.Rows(i).Item("ProductCode") & " " & rsTemp.Rows(i).Item("ProductName")
                oRsPackageNo.Rows.Add(oRow)

            End If

        Next

        lstPackageName.DataSource = oRsPackageNo
        lstPackageName.DataTextField = "ProductName"
        lstPackageName.DataValueField = "ProductCode"
        lstPackageName.DataBind()

        rsTemp = pkgDetail.LoadPackageBuyerName(reportCnn)

        oRsBuyer.Columns.Add("MemberID")
        oRsBuyer.Columns.Add("BuyerName")
        oRsBuyer.Columns.Add("FirstName")
        oRsBuyer.Columns.Add("LastName")
        oRsBuyer.Columns.Add("ListValue")

        For i = 0 To rsTemp.Rows.Count - 1
            oRow = oRsBuyer.NewRow
            oRow("MemberID") = rsTemp.Rows(i).Item("MemberID")
            ' The display name gets a fixed prefix and two spaces between the first and last
            ' names.
            oRow("BuyerName") = "คุณ" & rsTemp.Rows(i).Item("FirstName") & "  " & rsTemp.Rows(i).Item("LastName")
            oRow("FirstName") = rsTemp.Rows(i).Item("FirstName")
            oRow("LastName") = rsTemp.Rows(i).Item("LastName")
            ' Packs the ID and both names into the item value so CreatePackageDetailReport can
            ' recover them with Split: position 0 is the member ID, 1 the first name and 2 the
            ' last name.
            oRow("ListValue") = rsTemp.Rows(i).Item("MemberID") & "," & rsTemp.Rows(i).Item("FirstName") & "," & rsTemp.Rows(i).Item("LastName")
            oRsBuyer.Rows.Add(oRow)

        Next

        lstMemberName.DataSource = oRsBuyer
        lstMemberName.DataTextField = "BuyerName"
        lstMemberName.DataValueField = "ListValue"
        lstMemberName.DataBind()

    End Sub

    ''' <summary>
    ''' Returns True only when the list that belongs to the checked option has at least one selected
    ''' item; if neither option is checked it returns False, which stops the report build.
    ''' </summary>
    Private Function CheckUserSelectData() As Boolean
        Dim IsSelectData As Boolean = False
        Dim i As Integer

        If optByMemberName.Checked = True Then

            For i = 0 To lstMemberName.Items.Count - 1
                If lstMemberName.Items(i).Selected = True Then
                    IsSelectData = True
                    Exit For
                End If
            Next

        ElseIf optByPackageName.Checked = True Then
            For i = 0 To lstPackageName.Items.Count - 1
                If lstPackageName.Items(i).Selected = True Then
                    IsSelectData = True
                    Exit For
                End If
            Next

        End If

        Return IsSelectData
    End Function

    Private Sub cmdSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSubmit.Click
        ' Goes back to the first page so that a new, possibly shorter result is not shown at a
        ' page index it no longer has.
        dtgDisplayReport.CurrentPageIndex = 0
        Call CreatePackageDetailReport()
    End Sub

    Public Sub CreatePackageDetailReport()
        Dim pkgDetail As New clsPackageDetailReportMySQL
        Dim strName As String()
        Dim MemberID As Integer()

        Dim arrProductCode As String()
        Dim intMemberIndex As Integer
        Dim i As Integer


        ' Returns before any database work and before the grid is bound again.
        If CheckUserSelectData() = False Then
            Return
        End If

        ' Runs before any Search call of either branch, since those calls work on what it
        ' prepares.
        Call pkgDetail.CreatePackageDetailTempTable(reportCnn)

        If optByMemberName.Checked = True Then   'By member name

            ' Starts as an empty array so that Length is 0 when no selected member has a positive
            ' ID.
            ReDim MemberID(-1)
            For i = 0 To lstMemberName.Items.Count - 1
                If lstMemberName.Items(i).Selected = True Then
                    strName = Split(lstMemberName.Items(i).Value, ",")
                    ' A positive ID is collected for one batched search by ID, while an ID of zero
                    ' or less triggers a separate search by first and last name for that entry.
                    ' E.g. values "15,A,B" and "0,C,D" give MemberID = {15} plus one name search
                    ' for C and D.
                    If CInt(strName(0)) > 0 Then
                        ' Grows by one slot per match; intMemberIndex is the next free slot, and
                        ' only one branch runs, so the package branch starts it from zero too.
                        ReDim Preserve MemberID(intMemberIndex)
                        MemberID(intMemberIndex) = CInt(strName(0))
                        intMemberIndex += 1
                    Else
                        pkgDetail.SearchProductPackageByBuyerName(reportCnn, strName(1), strName(2))
                    End If
                End If
            Next

            If MemberID.Length > 0 Then
                pkgDetail.SearchProductPackageByMember(reportCnn, MemberID)
            End If

            ' Member results are ordered by buyer name and then product code, so one buyer's
            ' packages sit together.
            Call DisplayReportPage("PackageFirstName, PackageLastName, sp.ProductCode ")

        ElseIf optByPackageName.Checked = True Then
            'By Package name

            ReDim arrProductCode(-1)

            For i = 0 To lstPackageName.Items.Count - 1
                If lstPackageName.Items(i).Selected = True Then
                    ReDim Preserve arrProductCode(intMemberIndex)
                    arrProductCode(intMemberIndex) = lstPackageName.Items(i).Value
                    intMemberIndex += 1
                End If
            Next

            ' CheckUserSelectData has already made sure at least one code is selected, so the
            ' array is not empty here.
            pkgDetail.SearchProductPackageByPackageCode(reportCnn, arrProductCode)

            Call DisplayReportPage("sp.ProductCode")

        End If

    End Sub

    ''' <summary>
    ''' Pivots detail rows into grid rows: each result row adds one cell, and a change of PackageID
    ''' or ProductLevelID from the previous row closes the current grid row and opens a new one.
    ''' Only neighbouring rows are compared, so the orderBy sort must keep each package and level
    ''' together.
    ''' </summary>
    Public Sub DisplayReportPage(ByVal orderBy As String)
        Dim indexCol As Integer
        Dim pkgDetail As New clsPackageDetailReportMySQL
        Dim oRs As New DataTable
        Dim packageRow As DataRow
        Dim currPackageID As Integer
        Dim currProductLevelID As Integer
        Dim strPkgExpProduct As String
        Dim cellValue As String
        Dim maxNoProduct As Integer
        Dim commissionSummary As Decimal
        Dim totalCommissionSummary As Decimal

        ' The use, history and optional commission tables are built before the maximum item count
        ' and the detail query that read them.
        Call pkgDetail.CreatePackageUseAndUnuseDetail(reportCnn)
        Call pkgDetail.CreatePackageHitoryDetail(reportCnn)

        If chkShowCommissionPrice.Checked = True Then
            Call pkgDetail.CreatePackageCommissionDetail(reportCnn)
        End If

        ' Sets the numbered item columns 1 to maxNoProduct; each package's detail rows fill them
        ' from left to right, so no package may have more rows than this.
        maxNoProduct = pkgDetail.GetMaxNoProductInPackage(reportCnn)

        Dim oRsPkgDetail As DataTable

        oRs = New DataTable
        oRs.Columns.Add("Package Detail")

        For indexCol = 1 To maxNoProduct
            oRs.Columns.Add(CStr(indexCol))
        Next


        If chkShowCommissionPrice.Checked = False Then
            oRsPkgDetail = pkgDetail.GetPackageDetailReport(reportCnn, orderBy)
        Else
            ' Added after the numbered columns, so the position indexCol + 1 never reaches it
            ' while indexCol stays below maxNoProduct.
            oRs.Columns.Add("Commission Summary")
            oRsPkgDetail = pkgDetail.GetPackageDetailReportIncludeCommission(reportCnn, orderBy)
            commissionSummary = 0
        End If

        ' The first detail row seeds the current package and opens the first grid row outside the
        ' loop; the loop then sees no change at counter 0 and only adds that row's cell.
        If oRsPkgDetail.Rows.Count > 0 Then
            currPackageID = oRsPkgDetail.Rows(0).Item("PackageID")
            currProductLevelID = oRsPkgDetail.Rows(0).Item("ProductLevelID")

            If Not IsDBNull(oRsPkgDetail.Rows(0).Item("ExpireDate")) Then
                strPkgExpProduct = "   (" & Format(oRsPkgDetail.Rows(0).Item("ExpireDate"), "dd/MM/yy") & ")"
            Else
                strPkgExpProduct = " "
            End If

            cellValue = GeneratePackageHistoryURL(CStr(oRsPkgDetail.Rows(0).Item("PackageNumber")), oRsPkgDetail.Rows(0).Item("PackageID"), _
                        oRsPkgDetail.Rows(0).Item("ProductLevelID"), chkShowCommissionPrice.Checked) & strPkgExpProduct & "<br>" & _
                        EncodeCellText(oRsPkgDetail.Rows(0).Item("PackageName")) & "<br>" & EncodeCellText(oRsPkgDetail.Rows(0).Item("PackageFirstName")) & " " & _
                        EncodeCellText(oRsPkgDetail.Rows(0).Item("PackageLastName"))

            packageRow = oRs.NewRow                'add new row to datagrid
            packageRow("Package Detail") = cellValue

            indexCol = 0
        End If

        For counter As Integer = 0 To oRsPkgDetail.Rows.Count - 1

            ' A change of package or level finishes the row: empty strings pad the unfilled
            ' columns, the commission subtotal is written and added to the grand total, and a new
            ' row starts with a fresh header cell.
            If (currPackageID <> oRsPkgDetail.Rows(counter).Item("PackageID") Or currProductLevelID <> oRsPkgDetail.Rows(counter).Item("ProductLevelID")) Then
                'Check and add new header for new package
                Do While indexCol < maxNoProduct
                    packageRow(indexCol + 1) = ""
                    indexCol = indexCol + 1
                Loop

                'add new row to datagrid
                If chkShowCommissionPrice.Checked = True Then
                    packageRow("Commission Summary") = "<br>" & Format(commissionSummary, "#,##0.00")
                    totalCommissionSummary = totalCommissionSummary + commissionSummary
                    commissionSummary = 0
                End If

                oRs.Rows.Add(packageRow)
                currPackageID = oRsPkgDetail.Rows(counter).Item("PackageID")
                currProductLevelID = oRsPkgDetail.Rows(counter).Item("ProductLevelID")

                packageRow = oRs.NewRow

                If Not IsDBNull(oRsPkgDetail.Rows(counter).Item("ExpireDate")) Then
                    strPkgExpProduct = "   (" & Format(oRsPkgDetail.Rows(counter).Item("ExpireDate"), "dd/MM/yy") & ")"
                Else
                    strPkgExpProduct = " "
                End If

                cellValue = GeneratePackageHistoryURL(CStr(oRsPkgDetail.Rows(counter).Item("PackageNumber")), oRsPkgDetail.Rows(counter).Item("PackageID"), _
                            oRsPkgDetail.Rows(counter).Item("ProductLevelID"), chkShowCommissionPrice.Checked) & strPkgExpProduct & "<br>" & _
                            EncodeCellText(oRsPkgDetail.Rows(counter).Item("PackageName")) & "<br>" & EncodeCellText(oRsPkgDetail.Rows(counter).Item("PackageFirstName")) & " " & _
                            EncodeCellText(oRsPkgDetail.Rows(counter).Item("PackageLastName"))
                packageRow("Package Detail") = cellValue

                indexCol = 0

            End If

            ' Status 0 is shown as "-"; any other status shows UseDate as day, month and two-digit
            ' year.
            If oRsPkgDetail.Rows(counter).Item("PackageStatus") = 0 Then
                cellValue = "-"
            Else
                cellValue = Format(oRsPkgDetail.Rows(counter).Item("UseDate"), "dd/MM/yy")
            End If

            If chkShowCommissionPrice.Checked = True Then
                ' A missing commission shows 0.00 and adds nothing to the subtotal. E.g. two rows
                ' with 100 and NULL give cells ending in 100.00 and 0.00, and a package subtotal
                ' of <br>100.00.
                If Not IsDBNull(oRsPkgDetail.Rows(counter).Item("CommissionPrice")) Then
                    cellValue = cellValue & "<br>" & Format(oRsPkgDetail.Rows(counter).Item("CommissionPrice"), "#,##0.00")
                    commissionSummary = commissionSummary + oRsPkgDetail.Rows(counter).Item("CommissionPrice")
                Else
                    cellValue = cellValue & "<br>" & "0.00"
                End If
            End If

            ' Column 0 holds the header cell, so the item counted by indexCol goes into column
            ' indexCol + 1.
            packageRow(indexCol + 1) = cellValue
            indexCol = indexCol + 1

        Next

        ' The last package never meets a change of ID inside the loop, so it is padded and added
        ' here; with no detail rows nothing is added and the grid is bound to a table with no
        ' rows.
        If oRsPkgDetail.Rows.Count > 0 Then
            Do While indexCol < maxNoProduct
                packageRow(indexCol + 1) = ""
                indexCol = indexCol + 1
            Loop

            'add last row to datagrid
            If chkShowCommissionPrice.Checked = True Then
                packageRow("Commission Summary") = "<br>" & Format(commissionSummary, "#,##0.00")
                totalCommissionSummary = totalCommissionSummary + commissionSummary
                commissionSummary = 0
            End If

            oRs.Rows.Add(packageRow)

            ' The grand total row has text only in the header column and the summary column, and
            ' its numbered columns stay empty.
            If chkShowCommissionPrice.Checked = True Then
                ' add total commission summary row to datagrid
                packageRow = oRs.NewRow
                packageRow("Package Detail") = "Total Commission Summary"
                packageRow("Commission Summary") = Format(totalCommissionSummary, "#,##0.00")

                oRs.Rows.Add(packageRow)
            End If
        End If

        dtgDisplayReport.DataSource = oRs
        dtgDisplayReport.DataBind()

    End Sub

    ''' <summary>
    ''' Cells carry markup such as &lt;br&gt; and links, so free text from the database is
    ''' HTML-encoded here; Nothing or DBNull become an empty string.
    ''' </summary>
    Private Function EncodeCellText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return Server.HtmlEncode(CStr(value))
    End Function

    ''' <summary>
    ''' Wraps the encoded package number in a link whose javascript: address opens the history page
    ''' in a 750 by 550 popup; the two branches differ only in the ShowCommission flag. E.g.
    ''' PackageID 12, level 3 and no commission give
    ''' ViewPackageHistoryDetail.aspx?PackageID=12&amp;ProductLevelID=3&amp;ShowCommission=0.
    ''' </summary>
    Private Function GeneratePackageHistoryURL(ByVal strName As String, ByVal packageID As Integer, ByVal productLevelID As Integer, ByVal showCommission As Boolean) As String
        strName = Server.HtmlEncode(strName)
        If showCommission = True Then
            GeneratePackageHistoryURL = "<A HREF = ""javascript: newWindow = window.open('" & DisplayPackageHistoryFileName & "?PackageID=" & packageID & _
                                        "&ProductLevelID=" & productLevelID & "&ShowCommission=1','','width=750,height=550,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1'); newWindow.focus()"">" & strName & "</A>"
        Else
            GeneratePackageHistoryURL = "<A HREF = ""javascript: newWindow = window.open('" & DisplayPackageHistoryFileName & "?PackageID=" & packageID & _
                                        "&ProductLevelID=" & productLevelID & "&ShowCommission=0','','width=750,height=550,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1'); newWindow.focus()"">" & strName & "</A>"
        End If

    End Function

    ''' <summary>
    ''' Keeps the two options and their lists in step; clearing the package list's selection means
    ''' CheckUserSelectData and the report see only the member list.
    ''' </summary>
    Private Sub optByMemberName_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optByMemberName.CheckedChanged
        If optByMemberName.Checked = True Then
            optByPackageName.Checked = False
            lstPackageName.Enabled = False
            lstMemberName.Enabled = True
            lstPackageName.SelectedIndex = -1
        Else
            optByPackageName.Checked = True
            lstPackageName.Enabled = True
            lstMemberName.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Mirrors the member handler: switching to packages disables and clears the member list.
    ''' </summary>
    Private Sub optByPackageName_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optByPackageName.CheckedChanged
        If optByPackageName.Checked = True Then
            optByMemberName.Checked = False
            lstMemberName.Enabled = False
            lstPackageName.Enabled = True
            lstMemberName.SelectedIndex = -1
        Else
            optByMemberName.Checked = True
            lstMemberName.Enabled = True
            lstPackageName.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' The report is rebuilt from the current list selections on every page change, and the grid
    ''' then shows the new page of the full table.
    ''' </summary>
    Private Sub dtgDisplayReport_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dtgDisplayReport.PageIndexChanged
        dtgDisplayReport.CurrentPageIndex = e.NewPageIndex
        CreatePackageDetailReport()
    End Sub

End Class
