' Calls the ProductData service to look up product data either by shipping reference or by
' supplier code. Each test puts a new ProductData instance in the shared field, logs in with the
' supplier code and password, and asserts only that a response object is returned.
Imports System
Imports NUnit.Framework
Imports Cylatia.Web.SCWS.ServiceImplementation
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts

Namespace Cylatia.Web.SCWS.NUnit
<TestFixture()> _
Public Class TestProductData

    Dim cProductData As ServiceImplementation.ProductData
    ''' <summary>
    ''' cTestCredtr serves two roles: it is the login name in every test and the Credtr filter in
    ''' the by-supplier tests.
    ''' </summary>
    Dim cTestNZShippingRef, cTestAuzShippingRef, cTestCredtr As String
    Sub New()
        cTestNZShippingRef = "11626"
        cTestAuzShippingRef = "51558"
        cTestCredtr = "TESTSUPPLIER"
    End Sub

#Region "Product Data Tests"

    ''' <summary>
    ''' Only ShippingReference is set on the request, and Credtr keeps whatever default
    ''' ProductDataRequest gives it.
    ''' </summary>
    <Test()> Public Sub NZGetProductDataByShippingRef()
        cProductData = New ServiceImplementation.ProductData

        Dim p_ProductDataResponse As New ProductDataResponse
        Dim p_ProductDataRequest As New ProductDataRequest

        p_ProductDataRequest.LoginToken = New LoginToken
        p_ProductDataRequest.LoginToken.Login = cTestCredtr
        p_ProductDataRequest.LoginToken.Password = "<password>"
        p_ProductDataRequest.ShippingReference = cTestNZShippingRef

        p_ProductDataResponse = cProductData.GetProductDataByShippingRef(p_ProductDataRequest)

        ' Passes for any non-null response, including one with zero records. The message reads
        ' ProductUpdate.Count before the assertion runs, so ProductUpdate must be non-null to
        ' reach it.
        Assert.IsNotNull(p_ProductDataResponse, p_ProductDataResponse.ProductUpdate.Count.ToString + " - Records Returned")
    End Sub

    <Test()> Public Sub NZGetProductDataByCredtr()
        cProductData = New ServiceImplementation.ProductData

        Dim p_ProductDataResponse As New ProductDataResponse
        Dim p_ProductDataRequest As New ProductDataRequest

        p_ProductDataRequest.LoginToken = New LoginToken
        p_ProductDataRequest.LoginToken.Login = cTestCredtr
        p_ProductDataRequest.LoginToken.Password = "<password>"
        p_ProductDataRequest.Credtr = cTestCredtr

        p_ProductDataResponse = cProductData.GetProductDataByCredtr(p_ProductDataRequest)

        Assert.IsNotNull(p_ProductDataResponse, p_ProductDataResponse.ProductUpdate.Count.ToString + " - Records Returned")
    End Sub

    ''' <summary>
    ''' Identical to the NZ lookup except for the shipping reference, which here is
    ''' cTestAuzShippingRef.
    ''' </summary>
    <Test()> Public Sub AUSGetProductDataByShippingRef()
        cProductData = New ServiceImplementation.ProductData

        Dim p_ProductDataResponse As New ProductDataResponse
        Dim p_ProductDataRequest As New ProductDataRequest

        p_ProductDataRequest.LoginToken = New LoginToken
        p_ProductDataRequest.LoginToken.Login = cTestCredtr
        p_ProductDataRequest.LoginToken.Password = "<password>"
        p_ProductDataRequest.ShippingReference = cTestAuzShippingRef

        p_ProductDataResponse = cProductData.GetProductDataByShippingRef(p_ProductDataRequest)

        Assert.IsNotNull(p_ProductDataResponse, p_ProductDataResponse.ProductUpdate.Count.ToString + " - Records Returned")
    End Sub

    ''' <summary>
    ''' Sends the same request as NZGetProductDataByCredtr, since no field in it names a country, so
    ''' the two tests differ only in name.
    ''' </summary>
    <Test()> Public Sub AUSGetProductDataByCredtr()
        cProductData = New ServiceImplementation.ProductData

        Dim p_ProductDataResponse As New ProductDataResponse
        Dim p_ProductDataRequest As New ProductDataRequest

        p_ProductDataRequest.LoginToken = New LoginToken
        p_ProductDataRequest.LoginToken.Login = cTestCredtr
        p_ProductDataRequest.LoginToken.Password = "<password>"
        p_ProductDataRequest.Credtr = cTestCredtr

        p_ProductDataResponse = cProductData.GetProductDataByCredtr(p_ProductDataRequest)

        Assert.IsNotNull(p_ProductDataResponse, p_ProductDataResponse.ProductUpdate.Count.ToString + " - Records Returned")
    End Sub

#End Region


End Class
End Namespace
