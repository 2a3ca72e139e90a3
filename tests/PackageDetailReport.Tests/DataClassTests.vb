''' <summary>
''' Tests the report's data class directly against the seeded database, each test using its own
''' connection from Connect. One test builds the three work tables in order, counts them in
''' information_schema for the current schema, and checks that DropTempTable leaves none. The other
''' test first loads the PK2 selection into the package work table. It then reads the header of
''' package 101, level 1, and checks its name fields and its empty expiry date.
''' </summary>
Public Class DataClassTests

    Private ReadOnly model As New clsPackageDetailReportMySQL

    Private Function WorkTablesLeft(ByVal cnn As OdbcConnection) As Integer
        ' ODBC binds the three ? marks by position, so the loop below must add exactly three
        ' parameters, in this order.
        Dim cmd As New OdbcCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name IN (?, ?, ?)", cnn)
        For Each table In {"SelectPackageTemp", "PackageUsageTemp", "PackageHistoryDetailTemp"}
            cmd.Parameters.AddWithValue("?", table)
        Next
        Return CInt(cmd.ExecuteScalar())
    End Function

    <Fact>
    Public Sub DropTempTableRemovesTheWorkTables()
        Seed()
        Using cnn = Connect()
            model.CreatePackageDetailTempTable(cnn)
            model.CreatePackageUseAndUnuseDetail(cnn)
            model.CreatePackageHitoryDetail(cnn)
            Assert.Equal(3, WorkTablesLeft(cnn))
            model.DropTempTable(cnn)
            Assert.Equal(0, WorkTablesLeft(cnn))
        End Using
    End Sub

    <Fact>
    Public Sub GetPackageDetailIncludeCommissionReturnsThePackageHeader()
        Seed()
        Using cnn = Connect()
            model.CreatePackageDetailTempTable(cnn)
            model.SearchProductPackageByPackageCode(cnn, {"PK2"})
            Dim header = model.GetPackageDetailIncludeCommission(cnn, 101, 1)
            Assert.Equal(1, header.Rows.Count)
            Assert.Equal({"N101", "Gym Five", "PK2", "Ben", "Ko"}, {"PackageNumber", "ProductName", "ProductCode", "PackageFirstName", "PackageLastName"}.Select(Function(c) CStr(header.Rows(0)(c))))
            ' N101 is seeded with no expiry date, so the column comes back as DBNull rather than a
            ' date.
            Assert.True(IsDBNull(header.Rows(0)("ExpireDate")))
        End Using
    End Sub

End Class
