''' <summary>
''' Checks the history popup that each report row links to. The popup's URL is taken from the
''' window.open call in the row's first cell. The tests check the popup's heading and its item grid,
''' with used items listed before unused ones. They also check the commission column and its
''' used/unused total, and that each request closes the connection it opened.
''' </summary>
Public Class HistoryPageTests

    ''' <summary>Runs a report of PK1 and opens the history window of its first row's link.</summary>
    Private Function OpenHistoryOfN100(ByVal showCommission As Boolean) As String
        Dim rows = GridRows(Report(False, showCommission, "PK1"), "dtgDisplayReport")
        ' rows(0) is the header, so rows(1)(0) is N100's cell; group 1 is the quoted URL passed to
        ' window.open.
        Return GetPage(Regex.Match(rows(1)(0), "window.open\('([^']*)'").Groups(1).Value)
    End Function

    <Fact>
    Public Sub HistoryWindowShowsThePackageAndItsItemsUsedFirst()
        Dim page = OpenHistoryOfN100(False)
        Assert.Contains("N100 - PK1 Spa Ten<br>คุณAnn Lee<br>วันหมดอายุ ", page)
        Dim rows = GridRows(page, "dtgDisplayHistoryDetail")
        Assert.Equal({"No", "Product Name", "Use Date", "Use Time", "Staff Name"}, rows(0))
        ' There are four rows: the header plus N100's three history rows (one used Massage, then
        ' unused Facial and Sauna).
        Assert.Equal(4, rows.Count)
        Assert.Equal({"1.", "MAS Massage"}, rows(1).Take(2))
        Assert.Contains("2026", rows(1)(2))
        Assert.Equal({"13:30 - 15:00", "S7 Cat  Wong"}, rows(1).Skip(3))
        ' Unused items have no order line or staff, so their date, time and staff cells show
        ' dashes.
        Assert.Equal({"-", "-", "-"}, rows(2).Skip(2))
        Assert.Equal({"-", "-", "-"}, rows(3).Skip(2))

        ' Each request closes the connection that it opened, also when the package is not found.
        Dim before = OpenConnectionIDs()
        For i = 1 To 3
            GetPage("ViewPackageHistoryDetail.aspx?PackageID=100&ProductLevelID=1&ShowCommission=0")
            Assert.Empty(OpenConnectionIDs().Except(before))
            ' Package 999 has no row, so the page fails and WebClient throws; the connection must
            ' still be closed.
            Assert.Throws(Of WebException)(Function() GetPage("ViewPackageHistoryDetail.aspx?PackageID=999&ProductLevelID=1&ShowCommission=0"))
            Assert.Empty(OpenConnectionIDs().Except(before))
        Next
    End Sub

    <Fact>
    Public Sub HistoryWindowWithCommissionTotalsUsedOverUnused()
        Dim rows = GridRows(OpenHistoryOfN100(True), "dtgDisplayHistoryDetail")
        Assert.Equal("CommissionPrice", rows(0)(5))
        Assert.Equal("50.00", rows(1)(5))
        ' The order of the two unused rows is not fixed, so they are sorted before comparing:
        ' Facial at 5% of 200 gives 10.00, and Sauna has no commission.
        Assert.Equal({"0.00", "10.00"}, {rows(2)(5), rows(3)(5)}.OrderBy(Function(c) c))
        ' The total is shown as used/unused: 50.00 from Massage over 0 + 10 = 10.00.
        Assert.Equal({"&nbsp;", "Total Commission Price", "-", "-", "-", "50.00/10.00"}, rows(4))
    End Sub

End Class
