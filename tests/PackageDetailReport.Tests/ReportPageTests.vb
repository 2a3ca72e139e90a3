''' <summary>
''' Drives the report page through HTTP as a browser would. The tests check the opening lists and
''' which one is enabled, switching between package and buyer selection, and the grid built for each
''' kind of selection. They also cover the commission columns and totals, paging through a long
''' report, and a submit with nothing chosen. The page HTML is read with regular expressions, using
''' the helpers below and the shared Site module.
''' </summary>
Public Class ReportPageTests

    ''' <summary>A list's options as "value|text", with "*" before a selected one.</summary>
    Private Function Options(ByVal page As String, ByVal list As String) As String()
        ' Singleline lets .*? run across line breaks, so it stops at this list's own closing tag.
        Dim html = Regex.Match(page, "<select name=""" & list & """.*?</select>", RegexOptions.Singleline).Value
        ' Group 1 matches only when the option carries selected="selected", which then adds the *
        ' prefix.
        Return Regex.Matches(html, "<option( selected=""selected"")? value=""([^""]*)"">([^<]*)</option>").Cast(Of Match) _
            .Select(Function(m) If(m.Groups(1).Success, "*", "") & m.Groups(2).Value & "|" & m.Groups(3).Value).ToArray()
    End Function

    Private Function IsDisabled(ByVal page As String, ByVal list As String) As Boolean
        ' A disabled list is recognised by the aspNetDisabled class within its opening select tag.
        Return Regex.IsMatch(page, "<select name=""" & list & """[^>]*aspNetDisabled")
    End Function

    ''' <summary>The buyer's name, the last line of a grid row's first cell.</summary>
    Private Function Buyer(ByVal row As String()) As String
        ' Adding 4 skips the "<br>" itself; the buyer comes after the cell's last break.
        Return row(0).Substring(row(0).LastIndexOf("<br>") + 4)
    End Function

    <Fact>
    Public Sub OpeningListsPackagesOfSetFourOncePerCodeAndTheBuyers()
        Seed()
        Dim page = GetPage("PackageDetailReport.aspx")
        Assert.Contains("รายงานแสดงรายละเอียดของ Package", page)
        ' Product 2 repeats code PK1, product 4 is deleted, and the type-1 products belong to
        ' another set, so only two codes are listed.
        Assert.Equal({"PK1|PK1 Spa Ten", "PK2|PK2 Gym Five"}, Options(page, "lstPackageName"))
        ' Each value packs MemberID, first name and last name; the walk-in buyer has ID 0, taken
        ' from package N102.
        Assert.Equal({"10,Anna,Lee|คุณAnna  Lee", "11,Ben,Ko|คุณBen  Ko", "0,Walk,In|คุณWalk  In"}, Options(page, "lstMemberName"))
        Assert.Matches("id=""optByPackageName""[^>]*checked=""checked""", page)
        Assert.True(IsDisabled(page, "lstMemberName"))
        Assert.False(IsDisabled(page, "lstPackageName"))

        ' Each request closes the connection that it opened.
        Dim before = OpenConnectionIDs()
        For i = 1 To 3
            GetPage("PackageDetailReport.aspx")
            Assert.Empty(OpenConnectionIDs().Except(before))
        Next
    End Sub

    <Fact>
    Public Sub SwitchingOptionSwapsTheEnabledListAndClearsTheOther()
        Seed()
        ' Naming the radio button as __EVENTTARGET raises its change postback; the PK1 selection
        ' sent with it is cleared, but the list keeps its options.
        Dim page = PostBack(GetPage("PackageDetailReport.aspx"), "ReportBy=optByMemberName", "__EVENTTARGET=optByMemberName", "lstPackageName=PK1")
        Assert.True(IsDisabled(page, "lstPackageName"))
        Assert.False(IsDisabled(page, "lstMemberName"))
        Assert.Equal({"PK1|PK1 Spa Ten", "PK2|PK2 Gym Five"}, Options(page, "lstPackageName"))

        page = PostBack(page, "ReportBy=optByPackageName", "__EVENTTARGET=optByPackageName", "lstMemberName=11,Ben,Ko")
        Assert.False(IsDisabled(page, "lstPackageName"))
        Assert.True(IsDisabled(page, "lstMemberName"))
        Assert.DoesNotContain(Options(page, "lstMemberName"), Function(o) o.StartsWith("*"))
    End Sub

    <Fact>
    Public Sub ReportByPackageHasOneRowPerPackageLevelWithUseDatesAndPadding()
        Dim rows = GridRows(Report(False, False, "PK1", "PK2"), "dtgDisplayReport")
        Assert.Equal({"Package Detail", "1", "2", "3"}, rows(0))
        ' There are five rows: the header, N100, N102, N101, and the grid's pager row.
        Assert.Equal(5, rows.Count)
        Assert.Contains("window.open('ViewPackageHistoryDetail.aspx?PackageID=100&ProductLevelID=1&ShowCommission=0'", rows(1)(0))
        ' The expiry date follows the number as dd/MM/yy; 2027-01-31 becomes 31/01/27.
        Assert.EndsWith(">N100</A>   (31/01/27)<br>Spa Ten<br>Ann Lee", rows(1)(0))
        ' Only N100's Massage was used, on order 1 dated 2026-11-02, so 02/11/26 is shown; the
        ' unused items show "-".
        Assert.Equal({"02/11/26", "-", "-"}, rows(1).Skip(1))
        Assert.EndsWith(">N102</A>   (01/03/27)<br>Spa Ten<br>Walk In", rows(2)(0))
        ' N102 has a single item, so the columns for items 2 and 3 are padded with &nbsp;.
        Assert.Equal({"-", "&nbsp;", "&nbsp;"}, rows(2).Skip(1))
        Assert.EndsWith(">N101</A> <br>Gym Five<br>Ben Ko", rows(3)(0))
        Assert.Equal({"05/11/26", "&nbsp;", "&nbsp;"}, rows(3).Skip(1))
    End Sub

    <Fact>
    Public Sub ReportByBuyerFindsMembersByIDOthersByNameInNameOrder()
        ' Anna Lee's package is recorded under "Ann": only her MemberID finds it.
        Dim rows = GridRows(Report(True, False, "0,Walk,In", "10,Anna,Lee", "11,Ben,Ko"), "dtgDisplayReport")
        ' Rows come in name order; Anna is found through MemberID 10 even though the package
        ' records "Ann".
        Assert.Equal({"Anna Lee", "Ben Ko", "Walk In"}, rows.Skip(1).Take(3).Select(AddressOf Buyer))
        Assert.Equal(5, rows.Count)
    End Sub

    <Fact>
    Public Sub CommissionTakesTheLargerActiveTypeTwoAmountAndSums()
        Dim rows = GridRows(Report(False, True, "PK1", "PK2"), "dtgDisplayReport")
        Assert.Equal({"Package Detail", "1", "2", "3", "Commission Summary"}, rows(0))
        ' For Massage, the fixed 50 is larger than 10% of 300, which is 30, so 50.00 is shown.
        Assert.Equal("02/11/26<br>50.00", rows(1)(1))
        Assert.Equal({"-<br>0.00", "-<br>10.00"}, rows(1).Skip(2).Take(2).OrderBy(Function(c) c))
        ' The summary cell adds N100's amounts: 50 + 0 + 10 = 60.00.
        Assert.Equal("<br>60.00", rows(1)(4))
        Assert.Equal({"-<br>50.00", "&nbsp;", "&nbsp;", "<br>50.00"}, rows(2).Skip(1))
        Assert.Equal({"05/11/26<br>10.00", "&nbsp;", "&nbsp;", "<br>10.00"}, rows(3).Skip(1))
        ' The grand total is 60 + 50 + 10 = 120.00.
        Assert.Equal({"Total Commission Summary", "&nbsp;", "&nbsp;", "&nbsp;", "120.00"}, rows(4))
    End Sub

    <Fact>
    Public Sub PagerRebuildsTheReportForTheNextPage()
        Seed()
        ' Product 8 is in set 4; its eleven levels each get one unused Massage history row, enough
        ' to need a second page.
        Insert("Products", {8, "PK9", "Pager", 4, 0})
        For level = 1 To 11
            Insert("PackageDetail", {200, level, "PK9", "P" & level, Nothing, 0, "Pat", "Page", 0})
            Insert("PackageHistory", {200 + level, 200, level, 0, "MAS", 300, Nothing, Nothing, Nothing})
        Next
        Try
            Dim page = Report(False, False, "PK9")
            ' Twelve rows: the header, ten packages on the first page, and the pager row.
            Assert.Equal(12, GridRows(page, "dtgDisplayReport").Count)
            ' Group 1 is the pager control's postback target for the link showing "2", with quotes
            ' HTML-encoded as &#39;.
            Dim pager = Regex.Match(page, "__doPostBack\(&#39;(dtgDisplayReport[^&]*)&#39;,&#39;&#39;\)"">2<").Groups(1).Value
            ' The selection is sent again so that the report can be rebuilt for page 2.
            page = PostBack(page, "__EVENTTARGET=" & pager, "ReportBy=optByPackageName", "lstPackageName=PK9")
            Dim rows = GridRows(page, "dtgDisplayReport")
            ' Page 2 holds only P11, between the header and the pager row.
            Assert.Equal(3, rows.Count)
            Assert.Contains(">P11</A>", rows(1)(0))
        Finally
            Exec("DELETE FROM PackageHistory WHERE PackageID = ?", 200)
            Exec("DELETE FROM PackageDetail WHERE PackageID = ?", 200)
            Exec("DELETE FROM Products WHERE ProductID = ?", 8)
        End Try
    End Sub

    <Fact>
    Public Sub SubmitWithNothingSelectedBuildsNoReport()
        Seed()
        ' Submit is sent with neither list having a selection, so no grid is rendered and GridRows
        ' returns no rows.
        Dim page = PostBack(GetPage("PackageDetailReport.aspx"), "ReportBy=optByPackageName", "cmdSubmit=Submit")
        Assert.Contains("รายงานแสดงรายละเอียดของ Package", page)
        Assert.Empty(GridRows(page, "dtgDisplayReport"))
    End Sub

End Class
