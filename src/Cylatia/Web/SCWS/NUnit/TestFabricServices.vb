Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports CylatiaSystem
Imports System.ServiceModel

Imports System.Data.SqlClient
Imports nunit.framework

Imports Cylatia.Web.SCWS.DataTypes


Namespace Cylatia.Web.SCWS.NUnit
''' <summary>
''' NUnit finds this class through TestFixture and runs each Test method on its own. Every test
''' builds its own FabricData instance in cFabricData before calling it, so no test relies on state
''' left by another or on the order the tests run in.
''' </summary>
<TestFixture()> _
Public Class TestFabricServices

    ''' <summary>
    ''' These fixed lookup keys are shared by the tests. Each assertion that expects a record passes
    ''' only if FabricData finds data for the matching value, so changing one of these means picking
    ''' a value known to exist.
    ''' </summary>
    Private cTestRollCode As String = "5887101"
    Private cFabricData As Cylatia.Web.SCWS.ServiceImplementation.FabricData
    Private cFabricName As String = "BRIGATA"
    Private cFabricColour As String = "CYPRESS"
    Private cProduct As String = "YBRICYP"
    Private cNZShippingRef As String = "11626"
    Private cAUSShippingRef As String = "51736"
    Private cInvoice As String = "666666"

    ''' <summary>
    ''' Calls GetByCredtr with an empty ShippingRef, so only the login identifies the data. The test
    ''' checks only that the response and its FabricData are not Nothing, not what they contain.
    ''' </summary>
    <Test()> Public Sub TestGetFabricDataByCredtr()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim lcRequest As Cylatia.Web.SCWS.ServiceContracts.FabricDataRequest
        Dim lcResponse As New Cylatia.Web.SCWS.ServiceContracts.FabricDataResponse

        lcRequest = New Cylatia.Web.SCWS.ServiceContracts.FabricDataRequest
        lcRequest.LoginToken = New Cylatia.Web.SCWS.DataTypes.LoginToken
        lcRequest.LoginToken.Login = "DEMOCUSTOMER"
        lcRequest.LoginToken.Password = ""
        lcRequest.ShippingRef = ""

        lcResponse = cFabricData.GetByCredtr(lcRequest)
        Assert.IsNotNull(lcResponse, "No response")
        Assert.IsNotNull(lcResponse.FabricData, "No fabric records returned")

    End Sub

    ''' <summary>
    ''' Exercises GetByShipRef with the NZ shipping reference. TestGetFabricDataByShipRef_AUZ below
    ''' is the same except that it uses cAUSShippingRef, so the pair covers both references through
    ''' the same path.
    ''' </summary>
    <Test()> Public Sub TestGetFabricDataByShipRef_NZ()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim lcRequest As Cylatia.Web.SCWS.ServiceContracts.FabricDataRequest
        Dim lcResponse As New Cylatia.Web.SCWS.ServiceContracts.FabricDataResponse

        lcRequest = New Cylatia.Web.SCWS.ServiceContracts.FabricDataRequest
        lcRequest.LoginToken = New Cylatia.Web.SCWS.DataTypes.LoginToken
        lcRequest.LoginToken.Login = "I"
        lcRequest.LoginToken.Password = "<password>"
        lcRequest.ShippingRef = cNZShippingRef

        lcResponse = cFabricData.GetByShipRef(lcRequest)
        Assert.IsNotNull(lcResponse, "No response")
        Assert.IsNotNull(lcResponse.FabricData, "No fabric records returned")

    End Sub

    <Test()> Public Sub TestGetFabricDataByShipRef_AUZ()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim lcRequest As Cylatia.Web.SCWS.ServiceContracts.FabricDataRequest
        Dim lcResponse As New Cylatia.Web.SCWS.ServiceContracts.FabricDataResponse

        lcRequest = New Cylatia.Web.SCWS.ServiceContracts.FabricDataRequest
        lcRequest.LoginToken = New Cylatia.Web.SCWS.DataTypes.LoginToken
        lcRequest.LoginToken.Login = "I"
        lcRequest.LoginToken.Password = "<password>"
        lcRequest.ShippingRef = cAUSShippingRef

        lcResponse = cFabricData.GetByShipRef(lcRequest)
        Assert.IsNotNull(lcResponse, "No response")
        Assert.IsNotNull(lcResponse.FabricData, "No fabric records returned")

    End Sub

    ''' <summary>
    ''' Uses the one-argument GetFabric overload, keyed by the product code in cProduct.
    ''' </summary>
    <Test()> Public Sub TestGetFabricByProductCode()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim lcFabricData As New Cylatia.Web.SCWS.DataTypes.FabricData

        lcFabricData = cFabricData.GetFabric(cProduct)
        Assert.IsNotNull(lcFabricData, "Fabric Record Returned")
    End Sub

    ''' <summary>
    ''' Uses the two-argument GetFabric overload, keyed by fabric name and colour rather than by
    ''' product code.
    ''' </summary>
    <Test()> Public Sub TestGetFabricByNameColour()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim lcFabricData As New Cylatia.Web.SCWS.DataTypes.FabricData

        lcFabricData = cFabricData.GetFabric(cFabricName, cFabricColour)
        Assert.IsNotNull(lcFabricData, "Fabric Record Returned")
    End Sub

    ''' <summary>
    ''' Besides checking for Nothing, this checks that the returned MobileRollMaster carries the
    ''' same Roll_code that was requested.
    ''' </summary>
    <Test()> Public Sub TestGetRollMaster()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim lcRollMaster As New Cylatia.Web.SCWS.DataTypes.MobileRollMaster

        lcRollMaster = cFabricData.GetRollMaster(cTestRollCode)
        Assert.IsNotNull(lcRollMaster, "Roll Master Retrieved")
        Assert.AreEqual(lcRollMaster.Roll_code, cTestRollCode)
        cFabricData = Nothing

    End Sub

    <Test()> Public Sub TestExistsOjsched()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim bExists As Boolean
        bExists = False
        ' This passes only when ExistsOjsched reports True for cInvoice, so that invoice must be
        ' present for the test to succeed.
        bExists = cFabricData.ExistsOjsched(cInvoice)
        Assert.IsNotNull(bExists, "Fabric Record Returned")
        Assert.IsTrue(bExists, "Exists in OJsched")
    End Sub

    <Test()> Public Sub TestGetNextIBatchNo()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim lcNextIBatchNo As String
        ' GetNextIBatchNo takes no input. The assertion only needs a string that is not Nothing,
        ' and it puts the returned value in the failure message.
        lcNextIBatchNo = cFabricData.GetNextIBatchNo()
        Assert.IsNotNull(lcNextIBatchNo, "Next IBatch is " & lcNextIBatchNo)
        cFabricData = Nothing

    End Sub

    <Test()> Public Sub TestGetNextRollStkBatchNo()
        cFabricData = New Cylatia.Web.SCWS.ServiceImplementation.FabricData
        Dim lcFabricData As New Cylatia.Web.SCWS.DataTypes.FabricData

        ' Performs the same name-and-colour GetFabric lookup and check as
        ' TestGetFabricByNameColour.
        lcFabricData = cFabricData.GetFabric(cFabricName, cFabricColour)
        Assert.IsNotNull(lcFabricData, "Fabric Record Returned")
    End Sub


End Class
End Namespace
