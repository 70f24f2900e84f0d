Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Tests

    <TestFixture()> _
    Public Class PurchaseOrderTests

        <SetUp()> _
        Public Sub Rows()
            TestDatabase.Clear()
            ' Two orders of one creditor with statuses 2 and 5, plus a third under another
            ' creditor, give the active query one order to keep, one to drop at five, and one to
            ' skip by creditor.
            TestDatabase.Exec("insert into poorders values ('PO1', '2026-01-02 00:00:00', '2', 'CALL BACK', '1SUP')")
            TestDatabase.Exec("insert into poorders values ('PO2', '2026-02-03 00:00:00', '5', 'DONE', '1SUP')")
            TestDatabase.Exec("insert into poorders values ('PO3', '2026-03-04 00:00:00', '1', '', '1PRE')")
        End Sub

        <Test()> _
        Public Sub GetOnePOReturnsTheOrder()
            Dim orders As PurchaseOrderCollection = New PurchaseOrders().GetOnePO(New PurchaseOrderRequest With {.OrderNo = "PO1"}).PurchaseOrders
            Assert.AreEqual(1, orders.Count)
            Assert.AreEqual("PO1|2|CALL BACK", String.Join("|", orders(0).OrderNo, orders(0).OrderStatus, orders(0).FollowUpComments))
            ' The stored timestamp is expected back as a Date at midnight.
            Assert.AreEqual(#1/2/2026#, orders(0).OrderDate)
        End Sub

        <Test()> _
        Public Sub GetActivePOMapsTheCreditorAndKeepsStatusesBelowFive()
            ' The request's creditor code is not the 1SUP stored on the orders, yet PO1 is
            ' expected, so the service must translate the code before filtering.
            Dim orders As PurchaseOrderCollection = New PurchaseOrders().GetActivePO(New PurchaseOrderRequest With {.Credtr = "SUPERB"}).PurchaseOrders
            Assert.AreEqual(1, orders.Count)
            Assert.AreEqual("PO1", orders(0).OrderNo)
            ' A code with no translation gives an empty collection, not an exception.
            Assert.AreEqual(0, New PurchaseOrders().GetActivePO(New PurchaseOrderRequest With {.Credtr = "UNKNOWN"}).PurchaseOrders.Count)
        End Sub

        <Test()> _
        Public Sub AddStatusLogPOChecksTheLoginAndReturnsTheErrorOfItsEmptyCommand()
            ' The request carries only a login token, and with a wrong password the call must
            ' throw SecurityException.
            Dim request As New POStatusRequest With {.LoginToken = New LoginToken With {.Login = "SUPERB", .Password = "wrong"}}
            Assert.Throws(Of System.Security.SecurityException)(Sub() Call New PurchaseOrders().AddStatusLogPO(request))
            request.LoginToken.Password = "<SUPERB_PASSWORD>"
            ' With the right password the login passes but nothing else in the request is set; the
            ' failure that follows is expected inside DBResponse, with exception text replacing
            ' the "Initialisation" description, rather than thrown.
            Dim response As DBResponse = New PurchaseOrders().AddStatusLogPO(request).DBResponse
            Assert.AreNotEqual("Initialisation", response.ResponseDescription)
            StringAssert.Contains("Exception", response.ResponseDescription)
        End Sub

    End Class

End Namespace
