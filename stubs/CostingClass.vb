' Stand-in for the maker's costing engine (CostingClass), which can't be had here: it writes into TableName,
' per material, the month's weighted average cost at the shop (every shop when ShopID is 0) from approved documents.
Namespace CostingClass.pRoMiSeCosting
    Public Class CostClass
        Public Sub MaterialStdCost(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection)
            Dim strsql As String = "Drop Table If Exists " & TableName & "; create temporary table " & TableName & _
                " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID)); " & _
                "insert into " & TableName & " select MaterialID, BeginAmount*BeginPrice+RecPrice, BeginAmount+RecAmount, BeginPrice, IFNULL((BeginAmount*BeginPrice+RecPrice)/NULLIF(BeginAmount+RecAmount,0),0), RecPrice, RecAmount from " & _
                "(select b.ProductID As MaterialID, SUM(IF(a.DocumentDate < @StartDate, b.UnitSmallAmount*dt.MovementInStock, 0)) As BeginAmount, " & _
                "IFNULL(SUM(IF(a.DocumentDate < @StartDate AND dt.MovementInStock=1, b.ProductNetPrice, 0))/NULLIF(SUM(IF(a.DocumentDate < @StartDate AND dt.MovementInStock=1, b.UnitSmallAmount, 0)),0),0) As BeginPrice, " & _
                "SUM(IF(a.DocumentDate >= @StartDate AND dt.MovementInStock=1, b.ProductNetPrice, 0)) As RecPrice, SUM(IF(a.DocumentDate >= @StartDate AND dt.MovementInStock=1, b.UnitSmallAmount, 0)) As RecAmount " & _
                "from document a, docdetail b, documenttype dt where a.DocumentID=b.DocumentID and a.ShopID=b.ShopID and a.DocumentStatus=2 and a.DocumentTypeID=dt.DocumentTypeID and a.ProductLevelID=dt.ShopID AND dt.LangID=1 " & _
                "AND a.DocumentDate < @EndDate AND (@ShopID=0 OR a.ProductLevelID=@ShopID) group by b.ProductID) s"
            Using Command As New MySqlCommand(strsql, objCnn)
                Dim StartDate As New Date(SelYear, SelMonth, 1)
                Command.Parameters.AddWithValue("@StartDate", StartDate)
                Command.Parameters.AddWithValue("@EndDate", StartDate.AddMonths(1))
                Command.Parameters.AddWithValue("@ShopID", ShopID)
                Command.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
