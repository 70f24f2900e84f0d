Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Tests

    <TestFixture()> _
    Public Class OrderLineTests

        <SetUp()> _
        Public Sub Rows()
            TestDatabase.Clear()
            ' Statuses 20, 35 and 50 put one invoice below, one inside and one above the 30 to 40
            ' window that both tests use, so only J2 and its rows may come back.
            TestDatabase.Exec("insert into oinvoices (invoice, order_status) values ('J1', '20'), ('J2', '35'), ('J3', '50')")
            TestDatabase.Exec("insert into olineitems (invoice, inv_line, debtor, product, qty_ordered, cost, komment, inv_date) values " & _
                              "('J2', 2, 'D2', 'P22', 3, 9.5, 'second', null), ('J2', 1, 'D2', 'P21', 1, 2.25, 'first', '2026-01-01 00:00:00'), " & _
                              "('J1', 1, 'D1', 'P11', 1, 1, '', '2026-01-01 00:00:00'), ('J3', 1, 'D3', 'P31', 1, 1, '', '2026-01-01 00:00:00')")
            TestDatabase.Exec("insert into obill (invoice, inv_line, bill_item, raw_material, qty_required, cost_each) values " & _
                              "('J2', 1, 2, 'RAW2', 4, 1.5), ('J2', 1, 1, 'RAW1', 2, 0.75), ('J1', 1, 1, 'RAWX', 1, 1), ('J3', 1, 1, 'RAWY', 1, 1)")
        End Sub

        <Test()> _
        Public Sub GetOlineitemsByStatusReturnsTheLinesOfInvoicesInsideTheWindow()
            Dim response As MobileOlineitemsDataResponse = New MobileOrderData().GetOlineitemsByStatus(New MobileOlineitemsDataRequest With {.LowStatus = "30", .HighStatus = "40"})
            Assert.AreEqual("0", response.DBResponse.ResponseCode)
            Dim lines As MobileOlineitemsCollection = response.MobileOlineitemsCollection
            Assert.AreEqual(2, lines.Count)
            ' One joined string checks seven fields of the first line at once.
            Assert.AreEqual("J2|1|D2|P21|first|1|2.25", String.Join("|", lines(0).Invoice, lines(0).Inv_line, lines(0).Debtor, lines(0).Product, lines(0).Komment, lines(0).Qty_ordered, lines(0).Cost))
            Assert.AreEqual("P22", lines(1).Product)
            ' A text inv_date that cannot be read as a date must make the call fail; Assert.Catch
            ' accepts any exception type.
            TestDatabase.Exec("update olineitems set inv_date = 'not a date' where invoice = 'J2'")
            Assert.Catch(Sub() Call New MobileOrderData().GetOlineitemsByStatus(New MobileOlineitemsDataRequest With {.LowStatus = "30", .HighStatus = "40"}))
            TestDatabase.Exec("delete from olineitems")
        End Sub

        <Test()> _
        Public Sub GetObillByStatusReturnsTheBillLinesOfInvoicesInsideTheWindow()
            Dim response As MobileObillDataResponse = New MobileOrderData().GetObillByStatus(New MobileObillDataRequest With {.LowStatus = "30", .HighStatus = "40"})
            Assert.AreEqual("0", response.DBResponse.ResponseCode)
            Dim bills As MobileObillCollection = response.MobileObillCollection
            Assert.AreEqual(2, bills.Count)
            Assert.AreEqual("J2|1|1|RAW1|2|0.75", String.Join("|", bills(0).Invoice, bills(0).Inv_line, bills(0).Bill_item, bills(0).Raw_material, bills(0).Qty_required, bills(0).Cost_each))
            Assert.AreEqual("RAW2", bills(1).Raw_material)
        End Sub

    End Class

End Namespace
