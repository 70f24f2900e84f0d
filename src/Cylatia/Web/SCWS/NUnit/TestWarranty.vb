' NUnit tests submit a warranty registration by calling ServiceImplementation.Warranty.Insert in
' process. GetWarranty builds a fully populated DataTypes.Warranty with fixed placeholder values
' for the tests that send one. The tests vary the login or leave the warranty out, then either
' check that a response came back or accept the exception Insert raises. Each test creates its own
' service instance in cWarranty and releases it in Finally.
Imports NUnit.Framework
Imports Cylatia.Web.SCWS.ServiceImplementation
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Cylatia.Web.SCWS.NUnit
<TestFixture()> _
Public Class TestWarranty

    ''' <summary>
    ''' Reassigned at the start of every test, so nothing persists between tests.
    ''' </summary>
    Private cWarranty As ServiceImplementation.Warranty
    ''' <summary>
    ''' Default credentials. TestWarrantyInvalidLogin keeps this password but swaps the login.
    ''' </summary>
    Private cLogin As String = "RETAILPARTNER"
    Private cPassword As String = "<RETAIL_PASSWORD>"

    ''' <summary>
    ''' Returns a new instance on each call, so one test's changes to it cannot leak into another.
    ''' </summary>
    Public Function GetWarranty() As DataTypes.Warranty

        Dim pWarr As New DataTypes.Warranty

        ''Set random values
        With pWarr
            .address = "Address"
            .city = "."
            .city_purchase = "."
            .country = "."
            ' The only value that differs between runs, because it is set to the current date.
            .date_submit = Date.Today
            .email = "."
            .first_name = "."
            .initials = "."
            .ip_address = "."
            .last_name = "."
            .postcode = "."
            ' Purchase month and year are strings, while the price is a Decimal literal marked by
            ' the D suffix.
            .month_purchase = "9"
            .price_purchase = 1000.59D
            .prod_combination = "."
            .product_name = "."
            .product_serial = "."
            .q1_answer = "."
            .q1_other = "."
            .q2_answer = "."
            .q2_other = "."
            .q3_answer = "."
            .q3_answer = "."
            .q4_1_answer = "."
            .q4_2_answer = "."
            .q4_3_answer = "."
            .q4_4_answer = "."
            .q4_5_answer = "."
            .q4_6_answer = "."
            .q4_7_answer = "."
            .q4_8_answer = "."
            .q4_other = "."
            .q5_1_answer = "."
            .q5_2_answer = "."
            .q5_3_answer = "."
            .q6_2_spouse_answer = "."
            .q6_3_spouse_answer = "."
            .q6_3_you_answer = "."
            .q6_4_spouse_answer = "."
            .q6_4_you_answer = "."
            .q6_5_spouse_answer = "."
            .q6_5_you_answer = "."
            .q6_6_spouse_answer = "."
            .q6_6_you_answer = "."
            .q6_7_spouse_answer = "."
            .q6_7_you_answer = "."
            .q6_8_spouse_answer = "."
            .q6_8_you_answer = "."
            .q6_9_spouse_answer = "."
            .q6_9_spouse_other = "."
            .q6_9_you_answer = "."
            .q6_9_you_other = "q6"
            .q7_answer = "q7"
            .q8_answer = "q8"
            .q9_answer = "q9"""
            .sales_person = "Sam"
            .state = "NSW"
            .state_purchase = "State Purch"
            .store_purchase = "Store Purch"
            .suburb = "Suburb"
            .title = "Mr"""
            .year_purchase = "2007"
        End With
        Return pWarr
    End Function

    <Test()> Public Sub TestWarrantyInsert()
        Try
            cWarranty = New ServiceImplementation.Warranty
            Dim pReq As New WarrantyRequest
            Dim pResp As New WarrantyResponse

            pReq.Warranty = GetWarranty()
            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = cLogin
            pReq.LoginToken.Password = cPassword

            ' Because Insert runs in the same process, any server-side exception surfaces directly
            ' inside this Try.
            pResp = cWarranty.Insert(pReq)

            ' The message is built first from DBReponse, so a response without DBReponse throws
            ' NullReferenceException, which the Catch reports as a failure.
            Assert.IsNotNull(pResp, pResp.DBReponse.ResponseCode & " " & pResp.DBReponse.ResponseDescription)
        Catch ex As Exception
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            If Not cWarranty Is Nothing Then
                cWarranty = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub TestWarrantyInvalidLogin()
        Try
            cWarranty = New ServiceImplementation.Warranty
            Dim pReq As New WarrantyRequest
            Dim pResp As New WarrantyResponse

            pReq.Warranty = GetWarranty()
            pReq.LoginToken = New LoginToken
            ' A login other than cLogin, paired with the valid password.
            pReq.LoginToken.Login = "Test"
            pReq.LoginToken.Password = cPassword

            pResp = cWarranty.Insert(pReq)

            Assert.IsNotNull(pResp, pResp.DBReponse.ResponseCode & " " & pResp.DBReponse.ResponseDescription)
        Catch ex As System.Security.SecurityException
            Assert.IsNotNull(ex, ex.ToString)
        Catch ex As Exception
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            If Not cWarranty Is Nothing Then
                cWarranty = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub TestWarrantyInvalidWarranty()
        Try
            cWarranty = New ServiceImplementation.Warranty
            Dim pReq As New WarrantyRequest
            Dim pResp As New WarrantyResponse


            ' No Warranty is assigned, so Insert receives whatever the request holds by default.
            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = cLogin
            pReq.LoginToken.Password = cPassword

            pResp = cWarranty.Insert(pReq)

            Assert.IsNotNull(pResp, pResp.DBReponse.ResponseCode & " " & pResp.DBReponse.ResponseDescription)
        Catch ex As Exception
            ' Catches every exception, including an assertion failure from above, and treats it as
            ' an expected outcome, since a caught exception is never Nothing.
            Assert.IsNotNull(ex, ex.ToString)
        Finally
            If Not cWarranty Is Nothing Then
                cWarranty = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub TestWarrantyNoWarranty()
        Try
            cWarranty = New ServiceImplementation.Warranty
            Dim pReq As New WarrantyRequest
            Dim pResp As New WarrantyResponse

            ' Same request shape as TestWarrantyInvalidWarranty: credentials only, with no
            ' Warranty set.
            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = cLogin
            pReq.LoginToken.Password = cPassword

            pResp = cWarranty.Insert(pReq)

            Assert.IsNotNull(pResp, pResp.DBReponse.ResponseCode & " " & pResp.DBReponse.ResponseDescription)
        Catch ex As Exception
            ' As in the test above, any exception from Insert or from the assertion is accepted.
            Assert.IsNotNull(ex, ex.ToString)
        Finally
            If Not cWarranty Is Nothing Then
                cWarranty = Nothing
            End If
        End Try
    End Sub

End Class
End Namespace
