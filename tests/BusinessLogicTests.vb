Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Tests

    <TestFixture()> _
    Public Class BusinessLogicTests

        <SetUp()> _
        Public Sub Empty()
            TestDatabase.Clear()
        End Sub

        <Test()> _
        Public Sub InsertManifestWritesTheRow()
            Dim request As New ManifestInsertRequest With {.Manifest = New Cylatia.Web.SCWS.DataTypes.Manifest With {.Pre_ship = "C1", .Invoice = "J1", .Product = "P1", .Vessel = "V1", .Destination = "PER"}}
            Assert.IsTrue(New Cylatia.Web.SCWS.ServiceImplementation.Manifest().InsertManifest(request).SuccessFlag)
            Dim row As DataRow = TestDatabase.Query("select * from x02_manifest").Rows(0)
            Assert.AreEqual("C1|J1|P1|V1|PER", String.Join("|", row("pre_ship"), row("invoice"), row("product"), row("vessel"), row("destination")))
        End Sub

        <Test()> _
        Public Sub AddFinishedItemStocktakeByRecWritesAllFifteenFields()
            Dim rec As New FinishedItemStockTakeRec With {.Reference = "R1", .Sdate = #3/4/2026#, .Stime = "10:11", .Invoice = "J1", .Location = "A01", .Line = 2, .Item = 3, _
                .Bitem = 4, .Product = "P1", .User = "ann", .Lqty = 5.5, .Lcost = 6.25, .Bqty = 7, .Bcost = 8.5, .Bline = 9}
            Dim response As FinishedItemStocktakedResponse = New FinishedItemStocktake().AddFinishedItemStocktakeByRec(New FinishedItemStocktakedRequest With {.FinishedItemStocktakeRec = rec})
            Assert.AreEqual("0", response.DBInsertResponse)
            Dim row As DataRow = TestDatabase.Query("select * from x02_stktake").Rows(0)
            Assert.AreEqual("R1|10:11|J1|A01|2|3|4|P1|ann|5.5|6.25|7|8.5|9", String.Join("|", row("reference"), row("stime"), row("invoice"), row("location"), row("line"), row("item"), _
                row("bitem"), row("product"), row("user"), row("lqty"), row("lcost"), row("bqty"), row("bcost"), row("bline")))
            Assert.AreEqual(#3/4/2026#, row("sdate"))
        End Sub

        <Test()> _
        Public Sub AddFinishedItemStocktakeByBarcodeWritesTheScan()
            Dim scan As New FinishedItemBarcode With {.Reference = "B123", .Sdate = #3/4/2026#, .Stime = "09:30", .Location = "B02"}
            Dim response As FinishedItemStktakeBarcodeResponse = New FinishedItemStocktake().AddFinishedItemStocktakeByBarcode(New FinishedItemStktakeBarcodeRequest With {.FinishedItemBarcode = scan})
            Assert.AreEqual("0", response.DBResponse.ResponseCode)
            Dim row As DataRow = TestDatabase.Query("select * from x02_stktake").Rows(0)
            Assert.AreEqual("B123|09:30|B02|" & #3/4/2026#.ToString, String.Join("|", row("reference"), row("stime"), row("location"), row("sdate")))
        End Sub

        <Test()> _
        Public Sub AddProductionItemStocktakeWritesAllNineteenFields()
            Dim rec As New ProductionStocktakeRec With {.Reference = "R2", .Sdate = #3/4/2026#, .Stime = "10:11", .Invoice = "J2", .Location = "A02", .Line = 1, .Item = 2, .Bline = 3, _
                .Bitem = 4, .Pitem = 5, .Barcode = "BC", .Product = "P2", .User = "bob", .Lqty = 1.5, .Lcost = 2.5, .Bqty = 3.5, .Bcost = 4.5, .Date_entered = #3/5/2026#, .Time_entered = "11:12"}
            Dim response As DBResponse = New ProductionItemStocktake().AddProductionItemStocktake(New ProductionItemStocktakedRequest With {.ProductionStocktakeRec = rec}).DBResponse
            Assert.AreEqual("0|0", response.ResponseCode & "|" & response.ResponseDescription)
            Dim row As DataRow = TestDatabase.Query("select * from x02_prod_stocktake").Rows(0)
            Assert.AreEqual("R2|10:11|J2|A02|1|2|3|4|5|BC|P2|bob|1.5|2.5|3.5|4.5|11:12", String.Join("|", row("reference"), row("stime"), row("invoice"), row("location"), row("line"), row("item"), _
                row("bline"), row("bitem"), row("pitem"), row("barcode"), row("product"), row("user"), row("lqty"), row("lcost"), row("bqty"), row("bcost"), row("time_entered")))
            Assert.AreEqual(New Date() {#3/4/2026#, #3/5/2026#}, New Date() {row("sdate"), row("date_entered")})
        End Sub

        <Test()> _
        Public Sub AFailingInsertReturnsTheDatabaseError()
            TestDatabase.Exec("alter table x02_prod_stocktake rename to x02_prod_stocktake_away")
            TestDatabase.Exec("alter table x02_manifest rename to x02_manifest_away")
            Try
                Dim rec As New ProductionStocktakeRec With {.Sdate = #3/4/2026#, .Date_entered = #3/4/2026#}
                StringAssert.Contains("no such table", New ProductionItemStocktake().AddProductionItemStocktake(New ProductionItemStocktakedRequest With {.ProductionStocktakeRec = rec}).DBResponse.ResponseDescription)
                Assert.IsFalse(New Cylatia.Web.SCWS.ServiceImplementation.Manifest().InsertManifest(New ManifestInsertRequest With {.Manifest = New Cylatia.Web.SCWS.DataTypes.Manifest}).SuccessFlag)
            Finally
                TestDatabase.Exec("alter table x02_prod_stocktake_away rename to x02_prod_stocktake")
                TestDatabase.Exec("alter table x02_manifest_away rename to x02_manifest")
            End Try
        End Sub

    End Class

End Namespace
