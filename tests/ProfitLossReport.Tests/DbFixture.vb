' A fresh database on the server that test.sh starts, with src/Schema.sql and a small data set of its own.
Public Class DbFixture
    Implements IDisposable

    Public ReadOnly Cnn As New MySqlConnection(Environment.GetEnvironmentVariable("PROFITLOSS_TEST_DB"))
    Public ReadOnly DB As New POSMySQL.POSControl.CDBUtil
    Private ReadOnly DbName As String = "profitloss_" & Guid.NewGuid().ToString("N")

    ' Shop 1 sells in November 2026: a bill of food 300, drink 50 and an item without product 20, a voided bill,
    ' a bill of October and one of shop 2. Beef: 10 kg in October for 1000, 10 kg in November for 1200, 5 kg used
    ' at average cost; 24 cans of cola received with tax. Shop 2 uses cola in 2009 at ProductLevelID 1 and 2.
    Private Const Data As String = "
INSERT INTO productgroup VALUES (1,'FOOD'),(2,'DRINK');
INSERT INTO productdept VALUES (1,1),(2,2);
INSERT INTO products VALUES (1,1),(2,2);
INSERT INTO expenseproduct VALUES ('FOOD',1),('DRINK',2);
INSERT INTO expensegroupname VALUES (1,'Food',1),(2,'Beverage',2);
INSERT INTO ordertransaction VALUES (1,1,1,2,1,'2026-11-03'),(2,1,1,4,2,'2026-11-03'),(3,1,1,2,3,'2026-10-30'),(4,1,2,2,4,'2026-11-04');
INSERT INTO orderdetail VALUES (1,1,1,1,0),(1,1,2,2,0),(1,1,3,0,0),(2,1,1,1,0),(3,1,1,1,0),(4,1,1,1,0);
INSERT INTO orderdiscountdetail VALUES (1,1,1,300),(1,1,2,50),(1,1,3,20),(2,1,1,999),(3,1,1,777),(4,1,1,400);
INSERT INTO materialgroup VALUES (1,'MEAT','Meat'),(2,'BEV','Beverage');
INSERT INTO materialdept VALUES (1,'BEEF','Beef',1),(2,'SODA','Soda',2);
INSERT INTO materials VALUES (1,'M1','Beef',1,1),(2,'M2','Cola',2,2);
INSERT INTO unitsmall VALUES (1,'kg'),(2,'can');
INSERT INTO expensematerial VALUES (1,1),(2,2);
INSERT INTO expense VALUES (1,'Cost of sale',0),(2,'Purchase',1),(3,'Transfer',0);
INSERT INTO documenttypegroup VALUES (1,0),(2,1),(3,0);
INSERT INTO documenttypegroupvalue VALUES (1,1),(2,2),(3,3);
INSERT INTO expenselink VALUES (1,2),(2,1),(3,3);
INSERT INTO documenttype VALUES (1,1,1,1),(2,1,1,-1),(3,1,1,1),(2,2,1,-1);
INSERT INTO document VALUES (1,1,1,2,1,'2026-10-05'),(2,1,1,2,1,'2026-11-02'),(3,1,2,2,1,'2026-11-10'),(4,1,3,2,1,'2026-11-12'),
 (11,2,2,2,1,'2009-10-05'),(12,2,2,2,2,'2009-10-20'),(13,2,2,2,1,'2009-11-05'),(14,2,2,2,2,'2009-11-20');
INSERT INTO docdetail VALUES (1,1,1,10,1000,70),(2,1,1,10,1200,84),(3,1,1,5,400,28),(4,1,2,24,100,7),
 (11,2,2,1,10,0),(12,2,2,1,10,0),(13,2,2,1,10,0),(14,2,2,1,10,0);"

    Public Sub New()
        Cnn.Open()
        DB.sqlExecute("CREATE DATABASE " & DbName, Cnn)
        Cnn.ChangeDatabase(DbName)
        DB.sqlExecute(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql")) & Data, Cnn)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DB.sqlExecute("DROP DATABASE " & DbName, Cnn)
        Cnn.Dispose()
    End Sub
End Class
