' Calls the PurchaseOrders service to fetch one order, fetch the active orders for a supplier
' code, and add a status log entry. Each test logs in with the login and password set in the
' constructor, on a new PurchaseOrders instance, and checks only that the result is not null.
Imports System
Imports NUnit.Framework
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceImplementation
Imports Cylatia.Web.SCWS.ServiceContracts

Namespace Cylatia.Web.SCWS.NUnit
<TestFixture()> _
Public Class TestPurchaseOrders
    Dim cPurchaseOrders As PurchaseOrders
    Dim cTestNZShippingRef, cTestAuzShippingRef, cTestCredtr, cTestPassword, cTestLogin As String
    Sub New()
        cTestNZShippingRef = "11626"
        cTestAuzShippingRef = "51558"
        cTestCredtr = "TESTSUPPLIER"
        cTestPassword = "<password>"
        cTestLogin = "TESTSUPPLIER"
    End Sub

#Region "PurchaseOrders"

    <Test()> Public Sub GetOne()

        cPurchaseOrders = New PurchaseOrders

        Dim p_POResponse As New PurchaseOrderResponse
        Dim p_PORequest As New PurchaseOrderRequest

        p_PORequest.LoginToken = New LoginToken
        p_PORequest.LoginToken.Login = cTestLogin
        p_PORequest.LoginToken.Password = cTestPassword
        ' The NZ shipping reference value is reused as the order number.
        p_PORequest.OrderNo = cTestNZShippingRef

        p_POResponse = cPurchaseOrders.GetOnePO(p_PORequest)

        ' The message reads PurchaseOrders.Count before IsNotNull runs, so the response's
        ' collection must be non-null to reach the assertion.
        Assert.IsNotNull(p_POResponse, p_POResponse.PurchaseOrders.Count.ToString + " - Records Returned")

    End Sub

    <Test()> Public Sub GetActive()

        cPurchaseOrders = New PurchaseOrders

        Dim p_POResponse As New PurchaseOrderResponse
        Dim p_PORequest As New PurchaseOrderRequest

        p_PORequest.LoginToken = New LoginToken
        p_PORequest.LoginToken.Login = cTestLogin
        p_PORequest.LoginToken.Password = cTestPassword
        ' Credtr holds the same value as the login, so the query is for the same supplier code
        ' that logs in.
        p_PORequest.Credtr = cTestCredtr

        p_POResponse = cPurchaseOrders.GetActivePO(p_PORequest)

        Assert.IsNotNull(p_POResponse, p_POResponse.PurchaseOrders.Count.ToString + " - Records Returned")

    End Sub

    <Test()> Public Sub AddStatusLog()

        cPurchaseOrders = New PurchaseOrders

        Dim p_Result As New POStatusResponse
        Dim p_Request As New POStatusRequest

        p_Request.LoginToken = New LoginToken
        p_Request.LoginToken.Login = cTestLogin
        p_Request.LoginToken.Password = cTestPassword
        ' The log is a newly created PurchaseOrderStatusLog with none of its properties set, so
        ' AddStatusLogPO receives only default values.
        p_Request.POStatusLog = New PurchaseOrderStatusLog
        p_Result = cPurchaseOrders.AddStatusLogPO(p_Request)

        ' The message reads DBResponse.ToString, so the result's DBResponse must be set for the
        ' assertion to run.
        Assert.IsNotNull(p_Result, p_Result.DBResponse.ToString)
    End Sub

#End Region

End Class
End Namespace
