' Builds a chain of MySQL work tables on one ODBC connection for a package detail report, then
' reads them back. CreatePackageDetailTempTable creates an empty SelectPackageTemp, and one of the
' three Search methods fills it with one row per PackageID and ProductLevelID pair, chosen by
' member IDs, buyer name or package product code. CreatePackageUseAndUnuseDetail and
' CreatePackageHitoryDetail read that selection against PackageHistory to build PackageUsageTemp
' and PackageHistoryDetailTemp. CreatePackageCommissionDetail then needs PackageHistoryDetailTemp
' to build PackageCommissionDetailTemp. The Get methods only read these tables, so the build calls
' must come first, and DropTempTable removes the tables afterwards.
Imports POSMySQL.clsUtil
Imports POSMySQL.POSControl
Imports System.Data.Odbc

Public Class clsPackageDetailReportMySQL
    'Purpose: create temp table to select package meet the criterial
    'Date:03/17/2003

    Dim DBUtil As New CDBUtil

    ''' <summary>
    ''' Returns text that can sit inside a single-quoted MySQL literal. Nothing or DBNull becomes an
    ''' empty string. Otherwise each backslash is doubled and each single quote is doubled, so
    ''' O'Brien becomes O''Brien and a\b becomes a\\b.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Lists the non-deleted products whose ProductSet is 4, sorted by code. These ProductCode
    ''' values are the kind that SearchProductPackageByPackageCode matches against
    ''' PackageDetail.ProductCode.
    ''' </summary>
    Function LoadPackageName(ByVal objCnn As OdbcConnection) As DataTable
        Dim sql As String
        sql = "Select ProductID, ProductName, ProductCode " & _
                    "From Products " & _
                    "Where ProductSet = 4 " & _
                    "AND Deleted = 0 " & _
                    "Order by ProductCode "

        LoadPackageName = DBUtil.List(sql, objCnn)
    End Function

    Function LoadPackageBuyerName(ByVal objCnn As OdbcConnection) As DataTable
        Dim sql As String
        ' The first half takes names from Members for non-deleted members who have PackageDetail
        ' rows. The second half takes the names typed on the package itself for buyers with
        ' MemberID 0 or below. UNION removes duplicate rows, and the final Order by sorts the
        ' combined result.
        sql = "Select Distinct m.MemberID, m.MemberFirstName as FirstName, m.MemberLastName as LastName " & _
                    "From PackageDetail pd, Members m " & _
                    "Where m.MemberID = pd.MemberID " & _
                    "AND m.Deleted = 0 " & _
                    " UNION " & _
                    "Select Distinct MemberID, PackageFirstName as FirstName, PackageLastName as LastName " & _
                    "From PackageDetail " & _
                    "Where MemberID <= 0 " & _
                    "Order by FirstName, LastName "

        LoadPackageBuyerName = DBUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Must run before any Search method. The drop-then-create sequence makes every search start
    ''' from an empty selection. The table's column order is the order that the Insert statements
    ''' below list explicitly.
    ''' </summary>
    Sub CreatePackageDetailTempTable(ByVal objCnn As OdbcConnection)

        Dim sql As String

        sql = "Drop Table If Exists SelectPackageTemp;"
        DBUtil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists SelectPackageTemp " & _
                    " (PackageID int Not Null, ProductLevelID int Not Null, ExpireDate datetime, PackageNumber varChar(50),  " & _
                    " ProductName varChar(50), ProductID int Not Null, ProductCode varchar(50), MemberID int Not Null,  " & _
                    " PackageFirstName varChar(50), PackageLastName varchar(50) ); "
        DBUtil.sqlExecute(sql, objCnn)
    End Sub

    ''' <summary>
    ''' Copies the package lines owned by the given member IDs into SelectPackageTemp. The inner
    ''' join with Members means only registered members match, and their Members names are stored in
    ''' the PackageFirstName and PackageLastName columns.
    ''' </summary>
    Sub SearchProductPackageByMember(ByVal objCnn As OdbcConnection, ByVal memberID() As Integer)
        Dim i As Integer
        Dim packageID, productLevelID As Integer
        Dim dt As DataTable
        Dim strExpireDate, strFirstName, strLastName, strPackageNumber As String
        Dim strSQL, strMemberID As String

        ' Builds the IN list. For {3, 7} this loop yields "3, 7, ", and the trim below removes the
        ' last two characters to give "(3, 7)".
        For i = 0 To memberID.Length - 1
            strMemberID = strMemberID & memberID(i) & ", "
        Next 'memberID(i)

        ' An empty array leaves strMemberID as Nothing, which Visual Basic treats as equal to "",
        ' so no query runs and the table stays empty.
        If Not strMemberID = "" Then
            strMemberID = "(" & Mid(strMemberID, 1, Len(strMemberID) - 2) & ")"

            strSQL = "Select pkd.PackageID, pkd.ProductLevelID, pkd.ExpireDate, pkd.PackageNumber, " & _
                            " p.ProductName, p.ProductID, p.ProductCode, pkd.MemberID, m.MemberFirstName, m.MemberLastName " & _
                            "From PackageDetail pkd, Products p, Members m " & _
                            "Where pkd.ProductCode = p.ProductCode AND pkd.MemberID IN " & strMemberID & _
                            " AND  pkd.MemberID = m.MemberID " & _
                            "AND pkd.Deleted = 0 Order by pkd.PackageID, pkd.ProductLevelID "
            dt = DBUtil.List(strSQL, objCnn)

            ' The rows are sorted by PackageID and then ProductLevelID, and these variables hold
            ' the last pair inserted. Only the first row of each pair is written, which keeps the
            ' pair unique in SelectPackageTemp. Because both variables start at 0, a first row
            ' whose pair is 0 and 0 is not inserted.
            For i = 0 To dt.Rows.Count - 1
                If packageID <> dt.Rows(i)("PackageID") Or productLevelID <> dt.Rows(i)("ProductLevelID") Then
                    packageID = dt.Rows(i)("PackageID")
                    productLevelID = dt.Rows(i)("ProductLevelID")
                    If Not IsDBNull(dt.Rows(i)("ExpireDate")) Then
                        ' The date is placed in the VALUES list without added quotes, so
                        ' FormatDate's result must already be a complete SQL value. The bare
                        ' keyword NULL is used when there is no date.
                        strExpireDate = FormatDate(dt.Rows(i)("ExpireDate"))
                    Else
                        strExpireDate = "NULL"
                    End If
                    If Not IsDBNull(dt.Rows(i)("PackageNumber")) Then
                        strPackageNumber = dt.Rows(i)("PackageNumber")
                    Else
                        strPackageNumber = ""
                    End If
                    If Not IsDBNull(dt.Rows(i)("MemberFirstName")) Then
                        strFirstName = dt.Rows(i)("MemberFirstName")
                    Else
                        strFirstName = ""
                    End If
                    If Not IsDBNull(dt.Rows(i)("MemberLastName")) Then
                        strLastName = dt.Rows(i)("MemberLastName")
                    Else
                        strLastName = ""
                    End If

                    ' Numeric columns are concatenated as they are. Every text column goes through
                    ' SqlText inside single quotes.
                    strSQL = "Insert INTO SelectPackageTemp(PackageID, ProductLevelID, ExpireDate, PackageNumber, " & _
                                         " ProductName, ProductID, ProductCode, MemberID, PackageFirstName, PackageLastName) " & _
                                         " VALUES( " & dt.Rows(i)("PackageID") & ", " & dt.Rows(i)("ProductLevelID") & _
                                          ", " & strExpireDate & ", '" & SqlText(strPackageNumber) & "', '" & SqlText(dt.Rows(i)("ProductName")) & "'," & _
                                          dt.Rows(i)("ProductID") & ", '" & SqlText(dt.Rows(i)("ProductCode")) & "', " & _
                                          dt.Rows(i)("MemberID") & ", '" & SqlText(strFirstName) & "', '" & SqlText(strLastName) & "' ) "
                    DBUtil.sqlExecute(strSQL, objCnn)
                End If
            Next 'i
        End If
    End Sub

    ''' <summary>
    ''' Selects packages by the buyer name stored on PackageDetail, with no join to Members, so it
    ''' finds both member and non-member buyers. Names must match exactly.
    ''' </summary>
    Sub SearchProductPackageByBuyerName(ByVal objCnn As OdbcConnection, ByVal strFirstName As String, ByVal strLastName As String)
        Dim packageID, productLevelID As Integer
        Dim dt As DataTable
        Dim strExpireDate, strPackageNumber As String
        Dim i As Integer
        Dim strFirstNameBuy, strLastNameBuy As String
        Dim strBuyer As String
        Dim strSQL As String

        ' An empty last name searches on first name only. For example, "Ann" with "" adds only
        ' PackageFirstName = 'Ann'. Otherwise both names must match.
        If strLastName = "" Then
            strBuyer = " AND pkd.PackageFirstName = '" & SqlText(strFirstName) & "' "
        Else
            strBuyer = " AND pkd.PackageFirstName = '" & SqlText(strFirstName) & "' AND pkd.PackageLastName = '" & SqlText(strLastName) & "' "
        End If
        strSQL = "Select pkd.PackageID, pkd.ProductLevelID, pkd.ExpireDate, pkd.PackageNumber, " & _
                            " p.ProductName, p.ProductID, p.ProductCode, pkd.MemberID, pkd.PackageFirstName, pkd.PackageLastName " & _
                             "From PackageDetail pkd, Products p " & _
                             "Where pkd.ProductCode = p.ProductCode " & strBuyer & _
                             " AND pkd.Deleted = 0 Order by pkd.PackageID, pkd.ProductLevelID "
        dt = DBUtil.List(strSQL, objCnn)

        For i = 0 To dt.Rows.Count - 1
            ' This is the same one-row-per-pair filter as in the member search, relying on the
            ' same Order by.
            If packageID <> dt.Rows(i)("PackageID") Or productLevelID <> dt.Rows(i)("ProductLevelID") Then
                packageID = dt.Rows(i)("PackageID")
                productLevelID = dt.Rows(i)("ProductLevelID")

                If Not IsDBNull(dt.Rows(i)("ExpireDate")) Then
                    strExpireDate = FormatDate(dt.Rows(i)("ExpireDate"))
                Else
                    strExpireDate = "NULL"
                End If
                If Not IsDBNull(dt.Rows(i)("PackageNumber")) Then
                    strPackageNumber = dt.Rows(i)("PackageNumber")
                Else
                    strPackageNumber = ""
                End If
                If Not IsDBNull(dt.Rows(i)("PackageFirstName")) Then
                    strFirstNameBuy = dt.Rows(i)("PackageFirstName")
                Else
                    strFirstNameBuy = ""
                End If
                If Not IsDBNull(dt.Rows(i)("PackageLastName")) Then
                    strLastNameBuy = dt.Rows(i)("PackageLastName")
                Else
                    strLastNameBuy = ""
                End If

                strSQL = "Insert INTO SelectPackageTemp(PackageID, ProductLevelID, ExpireDate, PackageNumber, " & _
                                     " ProductName, ProductID, ProductCode, MemberID, PackageFirstName, PackageLastName) " & _
                                     " VALUES( " & dt.Rows(i)("PackageID") & ", " & dt.Rows(i)("ProductLevelID") & _
                                      ", " & strExpireDate & ", '" & SqlText(strPackageNumber) & "', '" & SqlText(dt.Rows(i)("ProductName")) & "'," & _
                                      dt.Rows(i)("ProductID") & ", '" & SqlText(dt.Rows(i)("ProductCode")) & "', " & _
                                      dt.Rows(i)("MemberID") & ", '" & SqlText(strFirstNameBuy) & "', '" & SqlText(strLastNameBuy) & "' ) "
                DBUtil.sqlExecute(strSQL, objCnn)
            End If
        Next 'i
    End Sub

    ''' <summary>
    ''' Selects the package lines bought under the given package product codes. An empty array runs
    ''' nothing, as in the member search.
    ''' </summary>
    Sub SearchProductPackageByPackageCode(ByVal objCnn As OdbcConnection, ByVal strProductCode() As String)
        Dim i As Integer
        Dim packageID, productLevelID As Integer
        Dim dt As DataTable
        Dim strExpireDate, strFirstName, strLastName, strPackageNumber As String
        Dim strSQL, strCode As String

        For i = 0 To strProductCode.Length - 1
            ' Each code is escaped and quoted. For example, {"A1", "B'2"} becomes "('A1', 'B''2')"
            ' after the trim below.
            strCode = strCode & "'" & SqlText(strProductCode(i)) & "', "
        Next 'i

        If Not strCode = "" Then
            strCode = "(" & Mid(strCode, 1, Len(strCode) - 2) & ")"
            strSQL = "Select pkd.PackageID, pkd.ProductLevelID, pkd.ExpireDate, pkd.PackageNumber, " & _
                             " p.ProductName, p.ProductID, p.ProductCode, pkd.MemberID, pkd.PackageFirstName, pkd.PackageLastName " & _
                             "From PackageDetail pkd, Products p " & _
                             "Where pkd.ProductCode = p.ProductCode AND pkd.ProductCode IN " & strCode & _
                             " AND  pkd.Deleted = 0 Order by pkd.PackageID, pkd.ProductLevelID "
            dt = DBUtil.List(strSQL, objCnn)

            For i = 0 To dt.Rows.Count - 1
                If packageID <> dt.Rows(i)("PackageID") Or productLevelID <> dt.Rows(i)("ProductLevelID") Then
                    packageID = dt.Rows(i)("PackageID")
                    productLevelID = dt.Rows(i)("ProductLevelID")

                    If Not IsDBNull(dt.Rows(i)("ExpireDate")) Then
                        strExpireDate = FormatDate(dt.Rows(i)("ExpireDate"))
                    Else
                        strExpireDate = "NULL"
                    End If
                    If Not IsDBNull(dt.Rows(i)("PackageNumber")) Then
                        strPackageNumber = dt.Rows(i)("PackageNumber")
                    Else
                        strPackageNumber = ""
                    End If
                    If Not IsDBNull(dt.Rows(i)("PackageFirstName")) Then
                        strFirstName = dt.Rows(i)("PackageFirstName")
                    Else
                        strFirstName = ""
                    End If
                    If Not IsDBNull(dt.Rows(i)("PackageLastName")) Then
                        strLastName = dt.Rows(i)("PackageLastName")
                    Else
                        strLastName = ""
                    End If

                    strSQL = "Insert INTO SelectPackageTemp(PackageID, ProductLevelID, ExpireDate, PackageNumber, " & _
                                         " ProductName, ProductID, ProductCode, MemberID, PackageFirstName, PackageLastName) " & _
                                         " VALUES( " & dt.Rows(i)("PackageID") & ", " & dt.Rows(i)("ProductLevelID") & _
                                          ", " & strExpireDate & ", '" & SqlText(strPackageNumber) & "', '" & SqlText(dt.Rows(i)("ProductName")) & "'," & _
                                          dt.Rows(i)("ProductID") & ", '" & SqlText(dt.Rows(i)("ProductCode")) & "', " & _
                                          dt.Rows(i)("MemberID") & ", '" & SqlText(strFirstName) & "', '" & SqlText(strLastName) & "' ) "
                    DBUtil.sqlExecute(strSQL, objCnn)
                End If
            Next 'i
        End If
    End Sub

    ''' <summary>
    ''' Reads PackageUsageTemp, so CreatePackageUseAndUnuseDetail must have run first. Max over an
    ''' empty table returns one row holding NULL, which the second branch turns into 0, just like
    ''' the no-rows case.
    ''' </summary>
    Function GetMaxNoProductInPackage(ByVal objCnn As OdbcConnection) As Integer
        Dim dt As DataTable
        Dim strSQL As String
        strSQL = "Select Max(TotalAmount) as TotalAmount From PackageUsageTemp "
        dt = DBUtil.List(strSQL, objCnn)

        If dt.Rows.Count = 0 Then
            GetMaxNoProductInPackage = 0
        ElseIf IsDBNull(dt.Rows(0)("TotalAmount")) Then
            GetMaxNoProductInPackage = 0
        Else
            GetMaxNoProductInPackage = dt.Rows(0)("TotalAmount")
        End If
    End Function

    ''' <summary>
    ''' For each selected pair, counts PackageHistory rows by PackageStatus and stores the totals in
    ''' PackageUsageTemp. The intermediate UsePackageTemp and LeftPackageTemp tables are dropped
    ''' before returning.
    ''' </summary>
    Sub CreatePackageUseAndUnuseDetail(ByVal objCnn As OdbcConnection)
        Dim strSQL As String
        Dim i, intTotalAmount, intLeftFilled, intUseFilled As Integer
        Dim dt As DataTable

        'Create Table UsePackage
        strSQL = "Drop Table If Exists UsePackageTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists UsePackageTemp " & _
                            "(PackageID int Not Null, ProductLevelID int Not Null, UseAmount int Not Null); "
        DBUtil.sqlExecute(strSQL, objCnn)

        'Insert Data into UsePackage
        strSQL = "Insert INTO UsePackageTemp Select ph.PackageID, ph.ProductLevelID, Count(ph.PackageID) " & _
                       "From SelectPackageTemp sp, PackageHistory ph " & _
                       "Where sp.PackageID = ph.PackageID AND sp.ProductLevelID = ph.ProductLevelID AND " & _
                       " PackageStatus = 1 " & _
                       "Group by ph.PackageID, ph.ProductLevelID "
        DBUtil.sqlExecute(strSQL, objCnn)

        'Create Table LeftPackageTemp
        strSQL = "Drop Table If Exists LeftPackageTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists LeftPackageTemp " & _
                            "(PackageID int Not Null, ProductLevelID int Not Null, LeftAmount int Not Null); "
        DBUtil.sqlExecute(strSQL, objCnn)

        'Insert Data into LeftPackage
        strSQL = "Insert INTO LeftPackageTemp Select ph.PackageID, ph.ProductLevelID, Count(ph.PackageID) " & _
                      "From SelectPackageTemp sp, PackageHistory ph " & _
                      "Where sp.PackageID = ph.PackageID AND sp.ProductLevelID = ph.ProductLevelID AND " & _
                      " PackageStatus = 0 " & _
                      "Group by ph.PackageID, ph.ProductLevelID "
        DBUtil.sqlExecute(strSQL, objCnn)

        'Create Table PackageUsageTemp
        strSQL = "Drop Table If Exists PackageUsageTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists PackageUsageTemp " & _
                            "(PackageID int Not Null, ProductLevelID int Not Null, TotalAmount int Not Null, UseAmount int Not Null,  " & _
                              " LeftAmount int Not Null); "
        DBUtil.sqlExecute(strSQL, objCnn)

        'Insert Data into PackageUsageTemp
        strSQL = "Select sp.PackageID, sp.ProductLevelID, mu.UseAmount, ml.LeftAmount " & _
                      "From SelectPackageTemp sp Left Outer Join UsePackageTemp mu " & _
                      " ON sp.PackageID = mu.PackageID AND sp.ProductLevelID = mu.ProductLevelID " & _
                       " Left Outer Join LeftPackageTemp ml " & _
                      " ON sp.PackageID = ml.PackageID AND sp.ProductLevelID = ml.ProductLevelID "
        dt = DBUtil.List(strSQL, objCnn)

        For i = 0 To dt.Rows.Count - 1
            If IsDBNull(dt.Rows(i)("UseAmount")) Then
                intUseFilled = 0
            Else
                intUseFilled = dt.Rows(i)("UseAmount")
            End If
            If IsDBNull(dt.Rows(i)("LeftAmount")) Then
                intLeftFilled = 0
            Else
                intLeftFilled = dt.Rows(i)("LeftAmount")
            End If

            ' For example, 3 rows with status 1 and 2 rows with status 0 give TotalAmount 5,
            ' UseAmount 3 and LeftAmount 2.
            intTotalAmount = intUseFilled + intLeftFilled

            ' The insert has no column list, so the values must follow the column order of the
            ' PackageUsageTemp definition above.
            strSQL = "Insert INTO PackageUsageTemp VALUES(" & dt.Rows(i)("PackageID") & "," & dt.Rows(i)("ProductLevelID") & _
                          ", " & intTotalAmount & ", " & intUseFilled & ", " & intLeftFilled & ")"
            DBUtil.sqlExecute(strSQL, objCnn)
        Next 'i

        ' PackageUsageTemp is kept, because GetMaxNoProductInPackage reads it and DropTempTable
        ' removes it.
        strSQL = "Drop Table If Exists UsePackageTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists LeftPackageTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)
    End Sub

    ''' <summary>
    ''' Builds PackageHistoryDetailTemp with one row per history entry of the selected pairs. Status
    ''' 1 entries carry their order data, and status 0 entries carry placeholders.
    ''' ProductInPackageHistory is a short-lived lookup that maps each code to one product.
    ''' </summary>
    Sub CreatePackageHitoryDetail(ByVal objCnn As OdbcConnection)
        Dim strSQL, strProductCode As String
        Dim i As Integer
        Dim dt As DataTable

        'Create Product in Package History
        strSQL = "Drop Table If Exists ProductInPackageHistory;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists ProductInPackageHistory " & _
                     "(ProductID int NOT NULL, ProductCode varchar(50), ProductName varchar(50)); "
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Select Distinct p.ProductID, p.ProductCode, p.ProductName " & _
                     "From PackageHistory ph, SelectPackageTemp spt, Products p " & _
                     "Where ph.PackageID = spt.PackageID AND ph.ProductLevelID = spt.ProductLevelID AND " & _
                     " p.ProductCode = ph.ProductCode " & _
                     "Order by p.ProductCode "
        dt = DBUtil.List(strSQL, objCnn)

        For i = 0 To dt.Rows.Count - 1
            ' Rows are sorted by code, and only the first product per code is kept. This keeps the
            ' later joins on ProductCode from repeating a history row when two products share a
            ' code. Because strProductCode starts as Nothing, a first code of "" compares equal
            ' and is skipped.
            If strProductCode <> dt.Rows(i)("ProductCode") Then
                strProductCode = dt.Rows(i)("ProductCode")

                strSQL = "Insert INTO ProductInPackageHistory(ProductID, ProductName, ProductCode) " & _
                               "VALUES (" & dt.Rows(i)("ProductID") & ", '" & SqlText(dt.Rows(i)("ProductName")) & "', " & _
                                "'" & SqlText(dt.Rows(i)("ProductCode")) & "' )"
                DBUtil.sqlExecute(strSQL, objCnn)
            End If
        Next 'i

        'Create PackageHistoryDetailTemp
        strSQL = "Drop Table If Exists PackageHistoryDetailTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists PackageHistoryDetailTemp " & _
                      "(PackageHistoryID int Not Null, PackageID int Not Null, ProductLevelID int Not Null, PackageStatus tinyint Not Null,  " & _
                       " ProductID int NOT NULL, ProductCode varchar(50), ProductName varchar(50), CommissionPrice Decimal (18,4),  " & _
                       " UseDate datetime, StartTime datetime, DurationTime int Not Null, StaffID int Not Null); "
        DBUtil.sqlExecute(strSQL, objCnn)

        'Insert Data To PackageHistoryDetailTemp for usage
        strSQL = "Insert INTO PackageHistoryDetailTemp Select ph.PackageHistoryID, ph.PackageID, ph.ProductLevelID, ph.PackageStatus, p.ProductID, ph.ProductCode, " & _
                        " p.ProductName, ph.CommissionPrice, ot.SaleDate, od.StartTime, od.DurationTime, od.StaffID " & _
                       "From PackageHistory ph, SelectPackageTemp spt, ProductInPackageHistory p, OrderDetail od, OrderTransaction ot " & _
                       "Where ph.TransactionID = od.TransactionID AND ph.ComputerID = od.ComputerID AND " & _
                       " ph.OrderDetailID = od.OrderDetailID AND od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID AND " & _
                       " PackageStatus = 1 AND ph.PackageID = spt.PackageID AND ph.ProductLevelID = spt.ProductLevelID AND " & _
                       " p.ProductCode = ph.ProductCode "
        DBUtil.sqlExecute(strSQL, objCnn)

        'Insert Data To PackageHistoryDetailTemp for input
        strSQL = "Insert INTO PackageHistoryDetailTemp Select ph.PackageHistoryID, ph.PackageID, ph.ProductLevelID, ph.PackageStatus, p.ProductID, ph.ProductCode, " & _
                      " p.ProductName, ph.CommissionPrice, NULL, NULL, 0, 0 " & _
                     "From PackageHistory ph, ProductInPackageHistory p, SelectPackageTemp spt " & _
                      "Where PackageStatus = 0 AND ph.PackageID = spt.PackageID AND ph.ProductLevelID = spt.ProductLevelID AND " & _
                       " p.ProductCode = ph.ProductCode "

        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists ProductInPackageHistory;"
        DBUtil.sqlExecute(strSQL, objCnn)
    End Sub

    ''' <summary>
    ''' Reads PackageHistoryDetailTemp, so CreatePackageHitoryDetail must run first. Leaves one
    ''' commission value per PackageID, ProductLevelID and ProductID in PackageCommissionDetailTemp.
    ''' </summary>
    Sub CreatePackageCommissionDetail(ByVal objCnn As OdbcConnection)
        Dim strSQL As String

        strSQL = "Drop Table If Exists CommissionProductTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists CommissionProductTemp " & _
                          "(CommissionID int Not Null, ProductID int Not Null, CommAmount Decimal(18,2), CommPercent Decimal(18,2)); "
        DBUtil.sqlExecute(strSQL, objCnn)

        ' Copies the per-product settings of activated commissions whose TypeID is 2.
        strSQL = "Insert INTO CommissionProductTemp Select c.CommissionID, cp.ProductID, cp.CommAmount, cp.CommPercent " & _
                     "From Commission c, CommissionProducts cp " & _
                      "Where c.CommissionID = cp.CommissionID AND c.TypeID = 2 AND c.Activated = 1 "
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists CommissionPriceTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists CommissionPriceTemp " & _
                          "(PackageID int Not Null, ProductLevelID int Not Null, ProductID int Not Null,  " & _
                          " CommissionPrice decimal (18,4)); "
        DBUtil.sqlExecute(strSQL, objCnn)

        ' Products with a fixed amount contribute that amount as a candidate value.
        strSQL = "Insert INTO CommissionPriceTemp Select Distinct PackageID, ProductLevelID, cp.ProductID, CommAmount " & _
                        "From PackageHistoryDetailTemp ph, CommissionProductTemp cp " & _
                        "Where ph.ProductID = cp.ProductID AND CommAmount <> 0 "
        DBUtil.sqlExecute(strSQL, objCnn)

        ' Products with a percentage contribute that share of each history row's CommissionPrice.
        ' For example, 10 percent of 250 gives 25.
        strSQL = "Insert INTO CommissionPriceTemp Select Distinct PackageID, ProductLevelID, cp.ProductID, (CommPercent * ph.CommissionPrice)/100 " & _
                       "From PackageHistoryDetailTemp ph, CommissionProductTemp cp " & _
                       "Where ph.ProductID = cp.ProductID AND CommPercent <> 0 "
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists PackageCommissionDetailTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists PackageCommissionDetailTemp " & _
                      "(PackageID int Not Null, ProductLevelID int Not Null, ProductID int Not Null,  " & _
                      " CommissionPrice decimal (18,4)); "
        DBUtil.sqlExecute(strSQL, objCnn)

        ' Max picks the largest candidate per product in each package line. For example, a fixed
        ' 30 and a percentage result of 25 give 30.
        strSQL = "Insert INTO PackageCommissionDetailTemp Select PackageID, ProductLevelID, ProductID, Max(CommissionPrice) " & _
                     "From CommissionPriceTemp " & _
                     " Group by PackageID, ProductLevelID, ProductID "
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists CommissionProductTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists CommissionPriceTemp;"
        DBUtil.sqlExecute(strSQL, objCnn)
    End Sub

    ''' <summary>
    ''' Reads the work tables, so the build steps must have run first. PackageStatus DESC lists used
    ''' entries (1) before unused ones (0), then by date and start time.
    ''' </summary>
    Function GetPackageHistoryDetail(ByVal objCnn As OdbcConnection, ByVal packageID As Integer, _
                                    ByVal productLevelID As Integer) As DataTable
        Dim sql As String
        ' Rows with status 0 carry StaffID 0, so the left join leaves their staff columns NULL
        ' unless a staff with ID 0 exists.
        sql = "Select PackageHistoryID, PackageStatus, ProductCode, ProductName, UseDate, StartTime, " & _
                 " DurationTime, s.StaffCode, s.StaffFirstName, s.StaffLastName " & _
                 "From PackageHistoryDetailTemp ph LEFT OUTER JOIN Staffs s  " & _
                 " ON ph.StaffID = s.StaffID " & _
                 "Where ph.PackageID = " & packageID & " AND ph.ProductLevelID = " & productLevelID & _
                 " Order by ph.PackageStatus DESC, ph.UseDate, ph.StartTime "

        GetPackageHistoryDetail = DBUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Drops the three tables that outlive the build steps. PackageCommissionDetailTemp is left in
    ''' place and is replaced the next time CreatePackageCommissionDetail runs.
    ''' </summary>
    Sub DropTempTable(ByVal objCnn As OdbcConnection)
        Dim sql As String

        sql = "Drop Table If Exists PackageHistoryDetailTemp;"
        DBUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists SelectPackageTemp;"
        DBUtil.sqlExecute(sql, objCnn)

        sql = "Drop Table If Exists PackageUsageTemp;"
        DBUtil.sqlExecute(sql, objCnn)
    End Sub

    ''' <summary>
    ''' The inner join omits selected package lines that have no history rows. strOrderBy is placed
    ''' first in the sort as raw SQL, for example "PackageLastName", and must name columns of this
    ''' query. The fixed keys after it settle ties.
    ''' </summary>
    Function GetPackageDetailReport(ByVal objCnn As OdbcConnection, ByVal strOrderBy As String) As DataTable
        Dim sql As String

        sql = "Select sp.PackageID, sp.ProductLevelID, ExpireDate, PackageNumber, sp.ProductName as PackageName,  " & _
                     " sp.ProductCode as PackageCode, sp.MemberID, PackageFirstName, PackageLastName,  " & _
                     " ph.ProductName, ph.ProductCode, ph.PackageStatus, ph.UseDate, ph.StartTime, ph.DurationTime " & _
                     "From SelectPackageTemp sp, PackageHistoryDetailTemp ph " & _
                     "Where ph.PackageID = sp.PackageID AND ph.ProductLevelID = sp.ProductLevelID " & _
                     "Order by " & strOrderBy & ", sp.ProductCode, sp.PackageID, sp.productLevelID, ph.PackageStatus DESC,  " & _
                     "  ph.UseDate, ph.StartTime "
        GetPackageDetailReport = DBUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Returns the header data of one package line. It normally holds one row, because the Search
    ''' methods insert each pair only once.
    ''' </summary>
    Function GetPackageDetail(ByVal objCnn As OdbcConnection, ByVal packageID As Integer, _
                                ByVal productLevelID As Integer) As DataTable

        Dim sql As String

        sql = "Select PackageNumber, ProductName, ProductCode, ExpireDate, PackageFirstName, PackageLastName " & _
                 "From SelectPackageTemp Where PackageID = " & packageID & _
                 " AND ProductlevelID = " & productLevelID

        GetPackageDetail = DBUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Returns exactly the same columns as GetPackageDetail. The commission values are read by the
    ''' history and report queries instead.
    ''' </summary>
    Function GetPackageDetailIncludeCommission(ByVal objCnn As OdbcConnection, ByVal packageID As Integer, _
                                ByVal productLevelID As Integer) As DataTable

        Dim sql As String

        sql = "Select PackageNumber, ProductName, ProductCode, ExpireDate, PackageFirstName, PackageLastName " & _
                 "From SelectPackageTemp Where PackageID = " & packageID & _
                 " AND ProductlevelID = " & productLevelID

        GetPackageDetailIncludeCommission = DBUtil.List(sql, objCnn)
    End Function

    Function GetPackageDetailReportIncludeCommission(ByVal objCnn As OdbcConnection, ByVal strOrderBy As String) As DataTable
        Dim sql As String

        ' The LEFT JOIN binds to ph before the comma join with sp is applied, so its ON clause may
        ' reference only ph and pc. History rows without a commission get a NULL CommissionPrice.
        sql = "Select sp.PackageID, sp.ProductLevelID, ExpireDate, PackageNumber, sp.ProductName as PackageName,  " & _
                     " sp.ProductCode as PackageCode, sp.MemberID, PackageFirstName, PackageLastName,  " & _
                     " ph.ProductName, ph.ProductCode, ph.PackageStatus, pc.CommissionPrice,  " & _
                     " ph.UseDate, ph.StartTime, ph.DurationTime " & _
                     "From SelectPackageTemp sp, PackageHistoryDetailTemp ph LEFT OUTER JOIN PackageCommissionDetailTemp pc " & _
                     " ON ph.PackageID = pc.PackageID AND ph.ProductLevelID = pc.ProductLevelID AND ph.ProductID = pc.ProductID " & _
                     "Where ph.PackageID = sp.PackageID AND ph.ProductLevelID = sp.ProductLevelID " & _
                     "Order by " & strOrderBy & ", sp.ProductCode, sp.PackageID, sp.productLevelID, ph.PackageStatus DESC,  " & _
                     "  ph.UseDate, ph.StartTime "
        GetPackageDetailReportIncludeCommission = DBUtil.List(sql, objCnn)
    End Function

    Function GetPackageHistoryDetailIncludeCommission(ByVal objCnn As OdbcConnection, ByVal packageID As Integer, _
                                  ByVal productLevelID As Integer) As DataTable
        Dim sql As String
        ' PackageCommissionDetailTemp holds one row per PackageID, ProductLevelID and ProductID,
        ' so the join adds at most one value per history row. Every use of the same product within
        ' a package line shows the same commission.
        sql = "Select PackageHistoryID, PackageStatus, ProductCode, ProductName, UseDate, StartTime, " & _
                 " DurationTime, s.StaffCode, s.StaffFirstName, s.StaffLastName, pc.CommissionPrice " & _
                 "From PackageHistoryDetailTemp ph LEFT OUTER JOIN Staffs s  " & _
                 " ON ph.StaffID = s.StaffID " & _
                 " LEFT OUTER JOIN PackageCommissionDetailTemp pc" & _
                 " ON  ph.PackageID = pc.PackageID AND ph.ProductLevelID = pc.ProductLevelID AND ph.ProductID = pc.ProductID " & _
                 "Where ph.PackageID = " & packageID & " AND ph.ProductLevelID = " & productLevelID & _
                 " Order by ph.PackageStatus DESC, ph.UseDate, ph.StartTime "

        GetPackageHistoryDetailIncludeCommission = DBUtil.List(sql, objCnn)
    End Function


End Class
