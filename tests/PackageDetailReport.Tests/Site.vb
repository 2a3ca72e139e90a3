' What the tests share: the site started by start.sh, its database, and a browser's postback.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Site
    Public ReadOnly BaseUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/"
    Private seeded As Boolean

    Public Function Connect() As OdbcConnection
        Dim config = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Web.config"))
        Dim cnn As New OdbcConnection(config.<configuration>.<connectionStrings>.<add>.@connectionString)
        cnn.Open()
        Return cnn
    End Function

    ''' <summary>The IDs of the database connections open now, the one that asks left out.</summary>
    Public Function OpenConnectionIDs() As Long()
        Using cnn = Connect(), cmd As New OdbcCommand("SELECT ID FROM information_schema.PROCESSLIST WHERE ID <> CONNECTION_ID()", cnn), reader = cmd.ExecuteReader()
            Dim ids As New List(Of Long)
            While reader.Read()
                ids.Add(CLng(reader(0)))
            End While
            Return ids.ToArray()
        End Using
    End Function

    ''' <summary>Inserts rows of values, in the table's column order, as parameters.</summary>
    Public Sub Insert(ByVal table As String, ByVal ParamArray rows()() As Object)
        Dim marks = rows.Select(Function(row) "(" & String.Join(",", row.Select(Function(v) "?")) & ")")
        Exec("INSERT INTO " & table & " VALUES " & String.Join(", ", marks), rows.SelectMany(Function(row) row).ToArray())
    End Sub

    Public Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Using cnn = Connect(), cmd As New OdbcCommand(sql, cnn)
            For Each value In values
                cmd.Parameters.AddWithValue("?", If(value, DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the point-of-sale rows with a small known set: packages PK1 (N100 of member Anna
    ''' Lee, recorded on the package as "Ann"; N102 of the non-member Walk In) and PK2 (N101 of
    ''' member Ben Ko); a deleted package, a product of another set and a second product under
    ''' code PK1 that the package list must leave out.
    ''' </summary>
    Public Sub Seed()
        If seeded Then Return
        For Each table In {"Products", "Members", "PackageDetail", "PackageHistory", "OrderTransaction", "OrderDetail", "Staffs", "Commission", "CommissionProducts"}
            Exec("DELETE FROM " & table)
        Next
        Insert("Products", {1, "PK1", "Spa Ten", 4, 0}, {2, "PK1", "Spa Ten", 4, 0}, {3, "PK2", "Gym Five", 4, 0}, {4, "OLD", "Old", 4, 1},
               {5, "MAS", "Massage", 1, 0}, {6, "FAC", "Facial", 1, 0}, {7, "SAU", "Sauna", 1, 0})
        Insert("Members", {10, "Anna", "Lee", 0}, {11, "Ben", "Ko", 0})
        Insert("PackageDetail", {100, 1, "PK1", "N100", "2027-01-31", 10, "Ann", "Lee", 0},
               {101, 1, "PK2", "N101", Nothing, 11, "Ben", "Ko", 0}, {102, 1, "PK1", "N102", "2027-03-01", 0, "Walk", "In", 0})
        Insert("OrderTransaction", {1, 1, "2026-11-02"}, {2, 1, "2026-11-05"})
        Insert("OrderDetail", {1, 1, 1, "2026-11-02 13:30", 90, 7}, {2, 2, 1, "2026-11-05 09:00", 60, 7})
        Insert("Staffs", {7, "S7", "Cat", "Wong"})
        ' N100: Massage used, Facial and Sauna unused; N101: Facial used; N102: Massage unused.
        Insert("PackageHistory", {1, 100, 1, 1, "MAS", 300, 1, 1, 1}, {2, 100, 1, 0, "FAC", 200, Nothing, Nothing, Nothing},
               {3, 100, 1, 0, "SAU", 100, Nothing, Nothing, Nothing}, {4, 101, 1, 1, "FAC", 200, 2, 1, 2},
               {5, 102, 1, 0, "MAS", 300, Nothing, Nothing, Nothing})
        ' Massage: fixed 50 beats 10% of 300. Facial: 5% of 200; the fixed amounts of another
        ' TypeID and of an inactive commission don't count. Sauna has none.
        Insert("Commission", {1, 2, 1}, {2, 2, 1}, {3, 1, 1}, {4, 2, 0})
        Insert("CommissionProducts", {1, 5, 50, 0}, {2, 5, 0, 10}, {2, 6, 0, 5}, {3, 6, 999, 0}, {4, 6, 888, 0})
        seeded = True
    End Sub

    Public Function GetPage(ByVal url As String) As String
        Using client As New WebClient With {.Encoding = Encoding.UTF8}
            Return client.DownloadString(BaseUrl & url)
        End Using
    End Function

    ''' <summary>
    ''' Posts a page's form back as a browser does: its hidden fields (a field given here takes
    ''' the place of the hidden one) and the given "name=value" fields.
    ''' </summary>
    Public Function PostBack(ByVal page As String, ByVal ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        Dim body As New List(Of String)
        For Each m As Match In Regex.Matches(page, "name=""(__\w+)"" id=""__\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each field In fields
            Dim pair = field.Split({"="c}, 2)
            If form.ContainsKey(pair(0)) Then form(pair(0)) = pair(1) Else body.Add(pair(0) & "=" & Uri.EscapeDataString(pair(1)))
        Next
        For Each pair In form
            body.Add(pair.Key & "=" & Uri.EscapeDataString(pair.Value))
        Next
        Using client As New WebClient With {.Encoding = Encoding.UTF8}
            client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return client.UploadString(BaseUrl & "PackageDetailReport.aspx", String.Join("&", body))
        End Using
    End Function

    ''' <summary>The cells of each row of a grid, the header row first.</summary>
    Public Function GridRows(ByVal page As String, ByVal gridID As String) As List(Of String())
        Dim rows As New List(Of String())
        Dim start = page.IndexOf("id=""" & gridID & """")
        If start < 0 Then Return rows
        Dim table = page.Substring(start, page.IndexOf("</table>", start) - start)
        For Each row As Match In Regex.Matches(table, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            rows.Add(Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).Select(Function(c) c.Groups(1).Value).ToArray())
        Next
        Return rows
    End Function

    ''' <summary>Opens the report page and submits a selection, as a user does.</summary>
    Public Function Report(ByVal byMember As Boolean, ByVal showCommission As Boolean, ByVal ParamArray selected() As String) As String
        Seed()
        Dim page = GetPage("PackageDetailReport.aspx")
        Dim fields As New List(Of String)
        If byMember Then
            page = PostBack(page, "ReportBy=optByMemberName", "__EVENTTARGET=optByMemberName")
            fields.Add("ReportBy=optByMemberName")
            fields.AddRange(selected.Select(Function(s) "lstMemberName=" & s))
        Else
            fields.Add("ReportBy=optByPackageName")
            fields.AddRange(selected.Select(Function(s) "lstPackageName=" & s))
        End If
        If showCommission Then fields.Add("chkShowCommissionPrice=on")
        fields.Add("cmdSubmit=Submit")
        Return PostBack(page, fields.ToArray())
    End Function
End Module
