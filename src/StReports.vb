Imports MySqlConnector
''' <summary>
''' Builds profit-and-loss report data from MySQL sales and stock documents. Sales come from
''' receipted order transactions and costs from material movement documents, both summed per PM
''' group and per day. Both methods build the same pair of material standard-cost tables on the
''' connection they are given.
''' </summary>
Public Class StReports
    ''' <summary>
    ''' Used by both methods: List runs a select and returns its rows as a DataTable, and sqlExecute
    ''' runs statements such as drop, create and insert.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    Dim FormatDocNumber As New POSMySQL.GlobalFunctions.FormatText
    Dim getInfo As New BackOfficeClass.Configuration.CCategory
    ''' <summary>
    ''' Fills the DummyMaterialStandardCost table that the cost queries read, so its MaterialStdCost
    ''' call must come before those queries.
    ''' </summary>
    Dim CostInfo As New CostingClass.pRoMiSeCosting.CostClass

    ''' <summary>
    ''' Results come back through the ByRef tables. SaleData holds mapped menu sales per PM group
    ''' per day, OtherMenuData holds order lines with ProductID 0 per day, and InvenData holds
    ''' document costs per expense and PM group per day. Every query runs on objCnn, and so do the
    ''' temporary tables.
    ''' </summary>
    Public Function ProfitLoss(ByRef SaleData As DataTable, ByRef InvenData As DataTable, ByRef OtherMenuData As DataTable, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal OrderByString As String, ByVal VATType As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim WhereDateString As String = ""
        Dim WhereStringSale As String
        Dim WhereString As String
        Dim WhereStringOther As String = ""
        Dim OrderByFullString As String
        Dim strsql As String
        Dim ResultData As DataTable
        Dim WhereStringPMGroup As String = ""

        ' ShopID 0 or below adds no shop filter, so all shops are included. The sales queries
        ' match a.ShopID, while the document queries match a.ProductLevelID.
        If ShopID > 0 Then
            WhereDateString = WhereDateString & " AND a.ShopID IN (" & ShopID.ToString & ")"
            ' The expense 1 half of the cost query changes with the period. Take SelYear 2010 with
            ' SelMonth 3: the Else branch runs, so it reads ProductLevelID 1 and not the shop.
            ' With 2009/10 or 2008/12, it keeps the shop's own ProductLevelID.
            If SelYear >= 2009 Then
                If SelYear = 2009 And SelMonth < 11 Then
                    ' WhereStringOther keeps every expense except 1, and WhereStringSale keeps
                    ' only expense 1. They feed the two halves of the UNION below.
                    WhereStringOther = WhereStringOther & " AND a.ProductLevelID IN (" & ShopID.ToString & ") AND f.ExpenseID NOT IN (1)"
                    WhereStringSale = WhereStringSale & " AND a.ProductLevelID IN (" & ShopID.ToString & ") AND f.ExpenseID=1"
                Else
                    WhereStringOther = WhereStringOther & " AND a.ProductLevelID IN (" & ShopID.ToString & ") AND f.ExpenseID NOT IN (1)"
                    WhereStringSale = WhereStringSale & " AND a.ProductLevelID IN (1) AND f.ExpenseID=1"
                End If
            Else
                WhereStringOther = WhereStringOther & " AND a.ProductLevelID IN (" & ShopID.ToString & ") AND f.ExpenseID NOT IN (1)"
                WhereStringSale = WhereStringSale & " AND a.ProductLevelID IN (" & ShopID.ToString & ") AND f.ExpenseID=1"
            End If

        End If

        ' Both dates go into the SQL text unchanged, so each must already be a valid MySQL date
        ' expression. The range is half-open: StartDate is included and EndDate is not. If either
        ' date is empty, there is no date filter at all.
        If StartDate <> "" And EndDate <> "" Then
            WhereDateString = WhereDateString & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            WhereStringOther = WhereStringOther & " AND (a.DocumentDate >= " & StartDate & " AND a.DocumentDate < " & EndDate & ")"
            WhereStringSale = WhereStringSale & " AND (a.DocumentDate >= " & StartDate & " AND a.DocumentDate < " & EndDate & ")"
        End If

        OrderByFullString = "a.SaleDate"
        If Trim(OrderByString) <> "" Then
            OrderByFullString = OrderByString
        End If

        ' Inner joins link each order line through product, department and group to a PM group by
        ' ProductGroupCode. Lines whose group has no expenseproduct mapping are therefore left
        ' out. Amounts come from orderdiscountdetail.SalePrice, summed per PM group and calendar
        ' day.
        strsql = "select DAYOFMONTH(a.SaleDate) As DayDate,MONTH(a.SaleDate) As MonthDate,YEAR(a.SaleDate) As YearDate,y.PMGroupID,y.PMGroupName,y.Ordering,SUM(c.SalePrice) As TotalSale from ordertransaction a, orderdetail b, orderdiscountdetail c, products " & _
                 "p, productdept pd, productgroup pg, expenseproduct x, expensegroupname y where a.TransactionID=b.TransactionID and a.ComputerID=b.ComputerID and b.TransactionID=c.TransactionID and b.ComputerID=c.ComputerID and b.OrderDetailID=c.OrderDetailID and a.TransactionStatusID=2 and a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) and b.ProductID=p.ProductID and p.ProductDeptID=pd.ProductDeptID and pd.ProductGroupID=pg.ProductGroupID and pg.ProductGroupCode=x.PMProductGroupCode and x.PMGroupID=y.PMGroupID " & _
                WhereDateString & " group by y.PMGroupID,y.PMGroupName,y.Ordering,DAYOFMONTH(a.SaleDate),MONTH(a.SaleDate),YEAR(a.SaleDate)"
        SaleData = objDB.List(strsql, objCnn)

        ' This query covers the order lines that the mapped query cannot reach, those with
        ' ProductID 0. They are summed per day only, with no PM group.
        strsql = "select DAYOFMONTH(a.SaleDate) As DayDate,MONTH(a.SaleDate) As MonthDate,YEAR(a.SaleDate) As YearDate,SUM(c.SalePrice) As TotalSale from ordertransaction a, orderdetail b, orderdiscountdetail c where a.TransactionID=b.TransactionID and a.ComputerID=b.ComputerID and b.TransactionID=c.TransactionID and b.ComputerID=c.ComputerID and b.OrderDetailID=c.OrderDetailID and a.TransactionStatusID=2 and a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) and b.ProductID=0 " & _
                WhereDateString & " group by DAYOFMONTH(a.SaleDate),MONTH(a.SaleDate),YEAR(a.SaleDate)"
        OtherMenuData = objDB.List(strsql, objCnn)

        CostInfo.MaterialStdCost("DummyMaterialStandardCost", SelMonth, SelYear, ShopID, objCnn)

        ' Drops any copy left by an earlier call on this session before recreating the table.
        ' Otherwise "if not exists" would keep the old rows, and the insert would clash on
        ' MaterialID.
        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost_For_ProfitLoss ", objCnn)

        ' MaterialID is the primary key. Two DummyMaterialStandardCost rows for the same material
        ' would violate it during the insert.
        objDB.sqlExecute("create temporary table if not exists DummyMaterialStandardCost_For_ProfitLoss " & _
            "(MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        ' The left outer join gives every material a row. Materials with no standard cost carry
        ' NULL cost columns.
        strsql = "select m.MaterialID,b.TotalPrice,b.TotalAmount,b.BeginningPricePerUnit,b.PricePerUnit,b.RecTotalPrice,b.RecTotalAmount from Materials m left outer join DummyMaterialStandardCost b ON m.MaterialID=b.MaterialID"
        objDB.sqlExecute("insert into DummyMaterialStandardCost_For_ProfitLoss " & strsql, objCnn)

        WhereString = "b.ProductNetPrice*dt.MovementInStock"
        If VATType = "V" Then
            WhereString = "(b.ProductNetPrice+b.ProductTax)*dt.MovementInStock"
        End If
        ' For documents without average costing, the cost depends on the expense's ExcludeVAT
        ' flag. When it is 1, the cost is the net price alone; otherwise it is net plus tax.
        ' Either way it is multiplied by the document type's MovementInStock.
        WhereString = "IF(f.ExcludeVAT=1,b.ProductNetPrice*dt.MovementInStock,(b.ProductNetPrice+b.ProductTax)*dt.MovementInStock)"

        ' With UseAvgCost = 1, the cost is standard price per unit × small units × movement.
        ' Example: TotalPrice 500, TotalAmount 100, 4 units, movement -1 gives 500×4×-1/100 = -20.
        ' A TotalAmount of 0 yields 0 instead of a division error. NULL standard values give NULL,
        ' which SUM ignores.
        strsql = "select DAYOFMONTH(a.DocumentDate) As DayDate,MONTH(a.DocumentDate) As MonthDate,YEAR(a.DocumentDate) As YearDate,f.ExpenseID,f.ExpenseName,y.PMGroupID,y.PMGroupName,SUM(IF(d.UseAvgCost = 1,IF(std.TotalAmount = 0,0,(std.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/std.TotalAmount)," & _
                WhereString & ")) As TotalPrice from document a, docdetail b, documenttype dt, documenttypegroupvalue c, documenttypegroup d, expenselink e, expense f, materials m, materialdept md, materialgroup mg, expensematerial x, expensegroupname y, DummyMaterialStandardCost_For_ProfitLoss std where a.documentid=b.documentid and a.shopid=b.shopid and a.DocumentStatus=2 and a.documenttypeid=c.documenttypeid and c.documenttypegroupid=d.documenttypegroupid and d.documenttypegroupid=e.documenttypegroupid and " & _
                "a.DocumentTypeID=dt.DocumentTypeID and a.ProductLevelID=dt.ShopID AND dt.LangID=1 and e.expenseid=f.expenseid and b.ProductID=m.materialid and m.MaterialDeptID=md.MaterialDeptID and md.MaterialGroupID=mg.MaterialGroupID and mg.MaterialGroupID=x.PMmaterialgroupid and x.PMGroupID=y.PMGroupID " & _
                "AND m.MaterialID=std.MaterialID " & _
                WhereStringOther & " group by f.ExpenseID,f.ExpenseName,y.PMGroupID,y.PMGroupName,DAYOFMONTH(a.DocumentDate),MONTH(a.DocumentDate),YEAR(a.DocumentDate) UNION select DAYOFMONTH(a.DocumentDate) As DayDate,MONTH(a.DocumentDate) As MonthDate,YEAR(a.DocumentDate) As YearDate,f.ExpenseID,f.ExpenseName,y.PMGroupID,y.PMGroupName,SUM(IF(d.UseAvgCost = 1,IF(std.TotalAmount = 0,0,(std.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/std.TotalAmount)," & _
                WhereString & ")) As TotalPrice from document a, docdetail b, documenttype dt, documenttypegroupvalue c, documenttypegroup d, expenselink e, expense f, materials m, materialdept md, materialgroup mg, expensematerial x, expensegroupname y, DummyMaterialStandardCost_For_ProfitLoss std where a.documentid=b.documentid and a.shopid=b.shopid and a.DocumentStatus=2 and a.documenttypeid=c.documenttypeid and c.documenttypegroupid=d.documenttypegroupid and d.documenttypegroupid=e.documenttypegroupid and " & _
                "a.DocumentTypeID=dt.DocumentTypeID and a.ProductLevelID=dt.ShopID AND dt.LangID=1 and e.expenseid=f.expenseid and b.ProductID=m.materialid and m.MaterialDeptID=md.MaterialDeptID and md.MaterialGroupID=mg.MaterialGroupID and mg.MaterialGroupID=x.PMmaterialgroupid and x.PMGroupID=y.PMGroupID " & _
                "AND m.MaterialID=std.MaterialID " & _
                WhereStringSale & " group by f.ExpenseID,f.ExpenseName,y.PMGroupID,y.PMGroupName,DAYOFMONTH(a.DocumentDate),MONTH(a.DocumentDate),YEAR(a.DocumentDate)"
        InvenData = objDB.List(strsql, objCnn)

        ' Both cost tables are dropped so the next call starts from fresh standard costs.
        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost_For_ProfitLoss ", objCnn)
        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost ", objCnn)

        Return ResultData

    End Function

    ''' <summary>
    ''' Returns one row per material for the chosen expense and PM group. It uses the same
    ''' standard-cost tables and the same cost formula as ProfitLoss, but filters documents only on
    ''' their own ProductLevelID, with no expense 1 or period split.
    ''' </summary>
    Public Function ProfitLossDataDetail(ByVal ExpenseID As Integer, ByVal PMGroupID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal OrderByString As String, ByVal VATType As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim WhereDateString As String = ""
        Dim WhereString, WhereString_Invit As String
        Dim OrderByFullString As String
        Dim strsql As String
        Dim ResultData As DataTable
        Dim WhereStringPMGroup As String = ""

        If ShopID > 0 Then
            WhereDateString = WhereDateString & " AND a.ProductLevelID IN (" & ShopID.ToString & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            WhereDateString = WhereDateString & " AND (a.DocumentDate >= " & StartDate & " AND a.DocumentDate < " & EndDate & ")"
        End If
        ' An ExpenseID or PMGroupID of 0 or below leaves that filter off, so every expense or
        ' group is included.
        If ExpenseID > 0 Then
            WhereDateString = WhereDateString & " AND f.ExpenseID=" & ExpenseID.ToString
        End If
        If PMGroupID > 0 Then
            WhereDateString = WhereDateString & " AND y.PMGroupID=" & PMGroupID.ToString
        End If

        ' A non-blank OrderByString replaces this whole clause, so it must contain its own "Order
        ' By" keyword.
        OrderByFullString = " Order By m.MaterialName"
        If Trim(OrderByString) <> "" Then
            OrderByFullString = OrderByString
        End If

        ' The steps from here to the drops match ProfitLoss. The leftover table is dropped,
        ' recreated with one row per material and filled from DummyMaterialStandardCost, and both
        ' tables are dropped after the query.
        CostInfo.MaterialStdCost("DummyMaterialStandardCost", SelMonth, SelYear, ShopID, objCnn)

        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost_For_ProfitLoss ", objCnn)

        objDB.sqlExecute("create temporary table if not exists DummyMaterialStandardCost_For_ProfitLoss " & _
            "(MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        strsql = "select m.MaterialID,b.TotalPrice,b.TotalAmount,b.BeginningPricePerUnit,b.PricePerUnit,b.RecTotalPrice,b.RecTotalAmount from Materials m left outer join DummyMaterialStandardCost b ON m.MaterialID=b.MaterialID"
        objDB.sqlExecute("insert into DummyMaterialStandardCost_For_ProfitLoss " & strsql, objCnn)

        WhereString = "b.ProductNetPrice*dt.MovementInStock"
        WhereString_Invit = "b.ProductNetPrice/b.UnitSmallAmount"
        If VATType = "V" Then
            WhereString = "(b.ProductNetPrice+b.ProductTax)*dt.MovementInStock"
            WhereString_Invit = ""
        End If
        WhereString = "IF(f.ExcludeVAT=1,b.ProductNetPrice*dt.MovementInStock,(b.ProductNetPrice+b.ProductTax)*dt.MovementInStock)"

        ' UnitSmallAmount and ProductNetPrice are summed signed by MovementInStock, so outgoing
        ' documents subtract. PricePerUnit is computed per row rather than summed. For example, it
        ' is std 500/100 = 5 under average costing, and otherwise the line's net price divided by
        ' its small units. Grouping includes std.TotalPrice and std.TotalAmount so those values
        ' can be listed per material.
        strsql = "select mg.MaterialGroupID,mg.MaterialGroupCode,mg.MaterialGroupName,md.MaterialDeptID,md.MaterialDeptCode,md.MaterialDeptName,m.MaterialID,m.MaterialCode,m.MaterialName,std.TotalPrice As TotalPriceStd,std.TotalAmount As TotalAmountStd,u.UnitSmallName As UnitName,SUM(b.UnitSmallAmount*dt.MovementInStock) As UnitSmallAmount,SUM(b.ProductNetPrice*dt.MovementInStock) As ProductNetPrice,IF(d.UseAvgCost = 1,std.TotalPrice/std.TotalAmount,b.ProductNetPrice/b.UnitSmallAmount) As PricePerUnit,SUM(IF(d.UseAvgCost = 1,IF(std.TotalAmount = 0,0,(std.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/std.TotalAmount)," & _
                 WhereString & ")) As TotalPrice from document a, docdetail b, documenttype dt, documenttypegroupvalue c, documenttypegroup d, expenselink e, expense f, materials m, materialdept md, materialgroup mg, expensematerial x, expensegroupname y, DummyMaterialStandardCost_For_ProfitLoss std, UnitSmall u where a.documentid=b.documentid and a.shopid=b.shopid and a.DocumentStatus=2 and a.documenttypeid=c.documenttypeid and c.documenttypegroupid=d.documenttypegroupid and d.documenttypegroupid=e.documenttypegroupid and " & _
                 "a.DocumentTypeID=dt.DocumentTypeID AND a.ProductLevelID=dt.ShopID AND dt.LangID=1 and e.expenseid=f.expenseid and b.ProductID=m.materialid and m.MaterialDeptID=md.MaterialDeptID and md.MaterialGroupID=mg.MaterialGroupID and mg.MaterialGroupID=x.PMmaterialgroupid and x.PMGroupID=y.PMGroupID " & _
                 "AND m.MaterialID=std.MaterialID AND m.UnitSmallID=u.UnitSmallID " & WhereDateString & " group by mg.MaterialGroupID,mg.MaterialGroupCode,mg.MaterialGroupName,md.MaterialDeptID,md.MaterialDeptCode,md.MaterialDeptName,m.MaterialID,m.MaterialCode,m.MaterialName,std.TotalPrice,std.TotalAmount,u.UnitSmallName " & OrderByFullString
        ' The join to UnitSmall through m.UnitSmallID drops materials whose small unit has no
        ' match.
        ResultData = objDB.List(strsql, objCnn)

        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost_For_ProfitLoss ", objCnn)
        objDB.sqlExecute("Drop Table If Exists DummyMaterialStandardCost ", objCnn)

        Return ResultData

    End Function

End Class
