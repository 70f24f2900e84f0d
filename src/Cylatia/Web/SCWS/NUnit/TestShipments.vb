' Drives the Shipments service through three calls: fetch one shipment by shipping reference,
' fetch active shipments for a supplier code, and add a status log entry. Each test uses a new
' Shipments instance and a ShipmentRequest carrying the login and password from the constructor.
' Each asserts only that the result is not null.
Imports System
Imports NUnit.Framework
Imports Cylatia.Web.SCWS.ServiceImplementation
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.DataTypes


Namespace Cylatia.Web.SCWS.NUnit
<TestFixture()> _
Public Class TestShipments
    Dim cShipments As Shipments
    Dim cTestNZShippingRef, cTestAuzShippingRef, cTestLogin, cTestPassword As String
    Sub New()
        cTestNZShippingRef = "11626"
        cTestAuzShippingRef = "51558"
        cTestLogin = "TESTSUPPLIER"
        cTestPassword = "<password>"
    End Sub
#Region "Shipments"
    <Test()> Public Sub GetOne()

        cShipments = New Shipments

        Dim p_ShipResponse As New ShipmentResponse
        Dim p_ShipRequest As New ShipmentRequest

        p_ShipRequest.LoginToken = New LoginToken
        p_ShipRequest.LoginToken.Login = cTestLogin
        p_ShipRequest.LoginToken.Password = cTestPassword
        ' Uses the NZ reference, while AddStatusLog uses the AU one.
        p_ShipRequest.ShippingRef = cTestNZShippingRef

        p_ShipResponse = cShipments.GetOne(p_ShipRequest)

        Assert.IsNotNull(p_ShipResponse, p_ShipResponse.ShipmentCollection.Count.ToString + " - Records Returned")

    End Sub

    <Test()> Public Sub GetActive()

        cShipments = New Shipments

        Dim p_ShipResponse As New ShipmentResponse
        Dim p_ShipRequest As New ShipmentRequest

        p_ShipRequest.LoginToken = New LoginToken
        p_ShipRequest.LoginToken.Login = cTestLogin
        p_ShipRequest.LoginToken.Password = cTestPassword
        ' The login name doubles as the Credtr value for the active-shipments query.
        p_ShipRequest.Credtr = cTestLogin

        p_ShipResponse = cShipments.GetActive(p_ShipRequest)

        Assert.IsNotNull(p_ShipResponse, p_ShipResponse.ShipmentCollection.Count.ToString + " - Records Returned")

    End Sub

    ''' <summary>
    ''' Unlike the other two calls, AddStatusLog returns a DBResponse directly rather than a
    ''' ShipmentResponse.
    ''' </summary>
    <Test()> Public Sub AddStatusLog()

        cShipments = New Shipments

        Dim p_Result As New DBResponse
        Dim p_Request As New ShipmentRequest

        p_Request.LoginToken = New LoginToken
        p_Request.LoginToken.Login = cTestLogin
        p_Request.LoginToken.Password = cTestPassword
        p_Request.ShippingRef = cTestAuzShippingRef
        p_Request.OldStatus = "1SSH"
        ' Old and new status carry the same value, so the entry names one status on both sides,
        ' and xDocument carries the comment text.
        p_Request.NewStatus = "1SSH"
        p_Request.xDocument = "Test Comment by the Remote Label System"
        p_Result = cShipments.AddStatusLog(p_Request)

        ' ToString gives DBResponse's own text if it overrides ToString, and otherwise gives its
        ' type name.
        Assert.IsNotNull(p_Result, p_Result.ToString)
    End Sub
#End Region

End Class
End Namespace
