' Runs both report jobs of StReports on a database of your own:
' dotnet run --project example -- "<connection string>" <month> <year> <shop ID> [<expense ID> <PM group ID>]
Module Program
    Sub Main(ByVal args As String())
        ' Arguments 1 to 3 are required: too few arguments throw IndexOutOfRangeException, and
        ' text that CInt can't convert throws InvalidCastException.
        Dim SelMonth As Integer = CInt(args(1))
        Dim SelYear As Integer = CInt(args(2))
        Dim ShopID As Integer = CInt(args(3))
        ' A month outside 1 to 12 makes this constructor throw ArgumentOutOfRangeException.
        Dim FirstDay As New Date(SelYear, SelMonth, 1)
        Dim StartDate As String = "'" & FirstDay.ToString("yyyy-MM-dd") & "'"
        ' Both dates are quoted SQL date literals, as the tests pass them; the end is the next
        ' month's first day, so month 12 ends on the first of January of the next year.
        Dim EndDate As String = "'" & FirstDay.AddMonths(1).ToString("yyyy-MM-dd") & "'"
        Dim SaleData, InvenData, OtherMenuData As DataTable
        Dim Reports As New ProfitLossReport.StReports

        Using Cnn As New MySqlConnection(args(0))
            Cnn.Open()
            Reports.ProfitLoss(SaleData, InvenData, OtherMenuData, SelMonth, SelYear, StartDate, EndDate, ShopID, "", "V", Cnn)
            PrintTable("SaleData", SaleData)
            PrintTable("InvenData", InvenData)
            PrintTable("OtherMenuData", OtherMenuData)
            ' A missing expense or PM group ID becomes 0, which the tests show leaves that filter
            ' off.
            PrintTable("ProfitLossDataDetail", Reports.ProfitLossDataDetail(If(args.Length > 4, CInt(args(4)), 0), If(args.Length > 5, CInt(args(5)), 0), SelMonth, SelYear, StartDate, EndDate, ShopID, "", "V", Cnn))
        End Using
    End Sub

    Sub PrintTable(ByVal Name As String, ByVal Table As DataTable)
        Console.WriteLine(Name)
        Console.WriteLine(String.Join(vbTab, From Column In Table.Columns.Cast(Of DataColumn)() Select Column.ColumnName))
        For Each Row As DataRow In Table.Rows
            Console.WriteLine(String.Join(vbTab, Row.ItemArray))
        Next
        Console.WriteLine()
    End Sub
End Module
