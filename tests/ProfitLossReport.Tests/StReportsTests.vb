''' <summary>
''' Checks StReports against the small data set DbFixture loads into a fresh database, which xUnit
''' builds once for this class and shares among its tests. Each test runs a report on the fixture's
''' connection, sums the returned tables with DataTable.Compute and compares the sums with figures
''' worked out by hand from that data. Several tests then check that the two Dummy tables are gone.
''' </summary>
Public Class StReportsTests
    Implements IClassFixture(Of DbFixture)

    Private ReadOnly Db As DbFixture
    Private ReadOnly Reports As New ProfitLossReport.StReports
    ''' <summary>
    ''' xUnit makes a new instance for each test, so these start as Nothing each time.
    ''' </summary>
    Private SaleData, InvenData, OtherMenuData As DataTable

    Public Sub New(ByVal Fixture As DbFixture)
        Db = Fixture
    End Sub

    ''' <summary>
    ''' Compute gives DBNull when no row matches, and CDec of that throws, so a filter that matches
    ''' nothing fails the test instead of summing to 0.
    ''' </summary>
    Private Shared Function Sum(ByVal Table As DataTable, ByVal Column As String, ByVal Filter As String) As Decimal
        Return CDec(Table.Compute("SUM(" & Column & ")", Filter))
    End Function

    Private Sub AssertDummyTablesGone()
        For Each Table As String In {"DummyMaterialStandardCost", "DummyMaterialStandardCost_For_ProfitLoss"}
            ' Runs on the report's own connection, where a leftover temporary table would still be
            ' found, so the select must throw.
            Assert.Throws(Of MySqlException)(Function() Db.DB.List("SELECT 1 FROM " & Table, Db.Cnn))
        Next
    End Sub

    <Fact>
    Public Sub ProfitLossGivesTheMonthsSalesAndStockCostOfTheShop()
        Reports.ProfitLoss(SaleData, InvenData, OtherMenuData, 11, 2026, "'2026-11-01'", "'2026-12-01'", 1, "", "V", Db.Cnn)

        ' The voided bill, October's bill, shop 2's bill and the item without product are left out.
        Assert.Equal(2, SaleData.Rows.Count)
        Assert.Equal(300D, Sum(SaleData, "TotalSale", "PMGroupID=1 AND DayDate=3"))
        Assert.Equal(50D, Sum(SaleData, "TotalSale", "PMGroupID=2 AND DayDate=3"))
        Assert.Equal(20D, Sum(OtherMenuData, "TotalSale", "DayDate=3"))
        Assert.Equal(1, OtherMenuData.Rows.Count)
        ' Purchase excludes VAT: net 1200, not October's; cost of sale at average cost 2200/20 a kg; transfer with tax.
        Assert.Equal(3, InvenData.Rows.Count)
        Assert.Equal(1200D, Sum(InvenData, "TotalPrice", "ExpenseID=2 AND PMGroupID=1 AND DayDate=2"))
        ' 5 kg at 2200/20 = 110 a kg gives 550, counted negative as a cost of sale; the 400 in
        ' document 3's row is not used.
        Assert.Equal(-550D, Sum(InvenData, "TotalPrice", "ExpenseID=1 AND PMGroupID=1 AND DayDate=10"))
        ' 107 is the 100 net plus the 7 tax of document 4's cola row.
        Assert.Equal(107D, Sum(InvenData, "TotalPrice", "ExpenseID=3 AND PMGroupID=2 AND DayDate=12"))
        AssertDummyTablesGone()
    End Sub

    <Fact>
    Public Sub ProfitLossDataDetailGivesTheCostPerMaterial()
        Dim Detail As DataTable = Reports.ProfitLossDataDetail(0, 0, 11, 2026, "'2026-11-01'", "'2026-12-01'", 1, "", "V", Db.Cnn)

        Assert.Equal({"Beef", "Cola"}, From Row In Detail.Rows.Cast(Of DataRow)() Select CStr(Row("MaterialName")))
        Assert.Equal("kg", CStr(Detail.Rows(0)("UnitName")))
        Assert.Equal(2200D, Sum(Detail, "TotalPriceStd", "MaterialName='Beef'"))
        Assert.Equal(20D, Sum(Detail, "TotalAmountStd", "MaterialName='Beef'"))
        ' The expected figures net November's two beef rows: 10 − 5 = 5 kg, 1200 − 400 = 800, and
        ' at average cost 1200 − 550 = 650.
        Assert.Equal(5D, Sum(Detail, "UnitSmallAmount", "MaterialName='Beef'"))
        Assert.Equal(800D, Sum(Detail, "ProductNetPrice", "MaterialName='Beef'"))
        Assert.Equal(650D, Sum(Detail, "TotalPrice", "MaterialName='Beef'"))
        Assert.Equal(107D, Sum(Detail, "TotalPrice", "MaterialName='Cola'"))
        AssertDummyTablesGone()
    End Sub

    <Fact>
    Public Sub AnotherConnectionDoesNotShareTheWorkTableOfARunningReport()
        ' The fixture chose its database with ChangeDatabase after opening, so the name must be
        ' added here for the new connections to reach it.
        Dim CnnString As String = Db.Cnn.ConnectionString & ";Database=" & Db.Cnn.Database
        Using Locker As New MySqlConnection(CnnString), Other As New MySqlConnection(CnnString)
            Locker.Open()
            Other.Open()
            ' The detail waits at its last query with its work table filled, where another run would drop and refill it.
            Db.DB.sqlExecute("LOCK TABLES unitsmall WRITE", Locker)
            Dim Detail = Task.Run(Function() Reports.ProfitLossDataDetail(0, 0, 11, 2026, "'2026-11-01'", "'2026-12-01'", 1, "", "V", Db.Cnn))
            ' Waits until the process list shows a session blocked by the lock, or until the
            ' report ends without being blocked.
            Do Until Detail.IsCompleted OrElse Db.DB.List("SELECT 1 FROM information_schema.processlist WHERE State='Waiting for table metadata lock'", Other).Rows.Count > 0
            Loop
            ' Other is a separate session, so it can't see the work table filled on Db.Cnn, and
            ' the select throws.
            Dim Missing As Exception = Record.Exception(Function() Db.DB.List("SELECT * FROM DummyMaterialStandardCost_For_ProfitLoss", Other))
            ' This must come before Detail.Result, which would otherwise wait forever for the
            ' blocked report.
            Db.DB.sqlExecute("UNLOCK TABLES", Locker)

            Assert.IsType(Of MySqlException)(Missing)
            Assert.Equal(650D, Sum(Detail.Result, "TotalPrice", "MaterialName='Beef'"))
        End Using
    End Sub

    <Fact>
    Public Sub ProfitLossDataDetailFiltersByExpenseAndPMGroupAndOrdersAsAsked()
        Dim Detail As DataTable = Reports.ProfitLossDataDetail(1, 0, 11, 2026, "'2026-11-01'", "'2026-12-01'", 1, "", "V", Db.Cnn)
        Assert.Equal(-550D, Sum(Detail, "TotalPrice", "MaterialName='Beef'"))
        Assert.Equal(1, Detail.Rows.Count)

        Detail = Reports.ProfitLossDataDetail(0, 2, 11, 2026, "'2026-11-01'", "'2026-12-01'", 1, "", "V", Db.Cnn)
        Assert.Equal("Cola", CStr(Assert.Single(Detail.Rows.Cast(Of DataRow)())("MaterialName")))

        ' The order argument is an SQL clause; with it empty, Beef came first.
        Detail = Reports.ProfitLossDataDetail(0, 0, 11, 2026, "'2026-11-01'", "'2026-12-01'", 1, " Order By m.MaterialName DESC", "V", Db.Cnn)
        Assert.Equal("Cola", CStr(Detail.Rows(0)("MaterialName")))
    End Sub

    <Fact>
    Public Sub ShopZeroAndEmptyDatesLeaveOutNoShopAndNoMonth()
        Reports.ProfitLoss(SaleData, InvenData, OtherMenuData, 11, 2026, "", "", 0, "", "V", Db.Cnn)

        Assert.Equal(300D + 777D + 400D, Sum(SaleData, "TotalSale", "PMGroupID=1"))
        Assert.Equal(1000D + 1200D, Sum(InvenData, "TotalPrice", "ExpenseID=2"))
    End Sub

    <Theory>
    <InlineData(10, 20)>
    <InlineData(11, 5)>
    Public Sub FromNovember2009ACostOfSaleComesFromProductLevelOne(ByVal SelMonth As Integer, ByVal CostOfSaleDay As Integer)
        Dim StartDate As String = "'2009-" & SelMonth & "-01'"
        Reports.ProfitLoss(SaleData, InvenData, OtherMenuData, SelMonth, 2009, StartDate, "'2009-" & (SelMonth + 1) & "-01'", 2, "", "V", Db.Cnn)

        ' Assert.Single needs exactly one row: in October 2009 the one dated the 20th at
        ' ProductLevelID 2, and in November the one dated the 5th at ProductLevelID 1.
        Assert.Equal(CostOfSaleDay, CInt(Assert.Single(InvenData.Select("ExpenseID=1"))("DayDate")))
    End Sub
End Class
