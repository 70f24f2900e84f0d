' NUnit tests call ShippingLabelData directly by building requests that carry a login token and a
' shipping reference, then check what comes back. GetCustSoldInfoByRef is exercised for
' end-customer sale records and GetByRef for label records, each against the two references held
' in fields. Two negative cases expect ShippingLabels to be Nothing: one for an unknown reference
' and one for a reference requested under an export login that the test expects to be refused.
' Every test creates its own ShippingLabelData in the shared cLabels field and clears it in
' Finally, so no test relies on the run order.
Imports NUnit.Framework
Imports Cylatia.Web.SCWS.ServiceImplementation
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Cylatia.Web.SCWS.NUnit
<TestFixture()> Public Class TestShippingLabels

    ''' <summary>
    ''' Shared by all tests but reassigned at the start of each one, so no instance carries over
    ''' from one test to the next.
    ''' </summary>
    Private cLabels As ShippingLabelData
    ''' <summary>
    ''' The positive tests assume the backing data returns a non-empty collection for these two
    ''' references.
    ''' </summary>
    Private cTestNZShippingRef As String = "12061"
    Private cTestAuzShippingRef As String = "51558"

    <Test()> Public Sub GetEndCustInfoByShipmentMaster()
        Try
            cLabels = New ShippingLabelData
            Dim pLabels As New ShippingLabelData
            Dim pResp As New ShippingEndCustInfoResponse
            Dim pReq As New ShippingEndCustInfoRequest

            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = "SUPPLIERADMIN"
            pReq.LoginToken.Password = "<ADMIN_PASSWORD>"
            pReq.ShippingRef = cTestNZShippingRef


            pResp = cLabels.GetCustSoldInfoByRef(pReq)
            ' The message argument is built before IsNotNull runs. A response whose
            ' ShippingEndCustCollection is Nothing therefore throws NullReferenceException here,
            ' and the Catch reports it as a failure. With a collection present, the message reads,
            ' for example, "3 - Records Returned".
            Assert.IsNotNull(pResp, pResp.ShippingEndCustCollection.Count & " - Records Returned")

            cLabels = Nothing
        Catch ex As Exception
            ' Assert.Fail throws, so any exception from the service, or from building an assertion
            ' message, is reported with its full stack text.
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            ' Runs on both the pass and fail paths, and clears the field when the Try exited
            ' before its own reset.
            If Not cLabels Is Nothing Then
                cLabels = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub AUSGetEndCustInfoByShipmentMaster()
        Try
            cLabels = New ShippingLabelData
            Dim pLabels As New ShippingLabelData
            Dim pResp As New ShippingEndCustInfoResponse
            Dim pReq As New ShippingEndCustInfoRequest

            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = "SUPPLIERADMIN"
            pReq.LoginToken.Password = "<ADMIN_PASSWORD>"
            pReq.ShippingRef = cTestAuzShippingRef 'Sys Prod AU shipment


            pResp = cLabels.GetCustSoldInfoByRef(pReq)
            Assert.IsNotNull(pResp, pResp.ShippingEndCustCollection.Count & " - Records Returned")
            ' Zero-based loop over the collection, so an empty collection runs no iterations.
            For myrow As Integer = 0 To pResp.ShippingEndCustCollection.Count - 1
                ' Writes one debug line per record: invoice number, " - ", customer, ":" and
                ' customer name.
                Debug.Print(pResp.ShippingEndCustCollection(myrow).InvoiceNo & " - " & pResp.ShippingEndCustCollection(myrow).Customer & ":" & pResp.ShippingEndCustCollection(myrow).CustName)
            Next

            cLabels = Nothing
        Catch ex As Exception
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            If Not cLabels Is Nothing Then
                cLabels = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub GetLabelsByShipmentMaster()
        Try
            cLabels = New ShippingLabelData
            Dim pResp As New ShippLabelResponse
            Dim pReq As New ShippLabelRequest

            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = "SUPPLIERADMIN"
            pReq.LoginToken.Password = "<ADMIN_PASSWORD>"
            pReq.ShippingRef = cTestNZShippingRef


            pResp = cLabels.GetByRef(pReq)
            ' As with the end-customer tests, the message reads ShippingLabels.Count first, so a
            ' Nothing collection ends in the Catch rather than in a plain assertion failure.
            Assert.IsNotNull(pResp, pResp.ShippingLabels.Count & " - Records Returned")

            cLabels = Nothing
        Catch ex As Exception
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            If Not cLabels Is Nothing Then
                cLabels = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub AUSGetLabelsByShipmentMaster()
        Try
            cLabels = New ShippingLabelData
            Dim pResp As New ShippLabelResponse
            Dim pReq As New ShippLabelRequest

            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = "SUPPLIERADMIN"
            pReq.LoginToken.Password = "<ADMIN_PASSWORD>"
            pReq.ShippingRef = cTestAuzShippingRef


            pResp = cLabels.GetByRef(pReq)
            Assert.IsNotNull(pResp, pResp.ShippingLabels.Count & " - Records Returned")

            cLabels = Nothing
        Catch ex As Exception
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            If Not cLabels Is Nothing Then
                cLabels = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub GetLabelsInvalidShippingRef()
        Try
            cLabels = New ShippingLabelData
            Dim pResp As New ShippLabelResponse
            Dim pReq As New ShippLabelRequest

            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = "SUPPLIERADMIN"
            pReq.LoginToken.Password = "<ADMIN_PASSWORD>"
            ' A reference expected to match no shipment.
            pReq.ShippingRef = "99999"


            pResp = cLabels.GetByRef(pReq)
            ' Passes only when ShippingLabels is Nothing. The message reads the DBResponse code,
            ' description, failed key and recommendation, so DBResponse has to be filled in on
            ' this path or the message itself throws.
            Assert.IsNull(pResp.ShippingLabels, _
                         "DB Reponse: " & pResp.DBResponse.ResponseCode & " - " & _
                         pResp.DBResponse.ResponseDescription & "  <--->  Failed ID:" & _
                         pResp.DBResponse.FailedKey_ID & " - " & _
                         pResp.DBResponse.FailedRecommendation)

        Catch ex As Exception
            ' An AssertionException from the IsNull above is also caught here and re-reported
            ' through Assert.Fail with its stack text.
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            If Not cLabels Is Nothing Then
                cLabels = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub GetLabelsByShipmentFAILWrongLoginToReference()
        Try
            cLabels = New ShippingLabelData
            Dim pResp As New ShippLabelResponse
            Dim pReq As New ShippLabelRequest

            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = "EXPORTPARTNER"
            pReq.LoginToken.Password = "<EXPORT_PASSWORD_A>"
            ' A reference that this login is expected not to be allowed to read, so labels should
            ' come back as Nothing.
            pReq.ShippingRef = "11624"

            pResp = cLabels.GetByRef(pReq)
            Assert.IsNull(pResp.ShippingLabels, _
                         "DB Reponse: " & pResp.DBResponse.ResponseCode & " - " & _
                         pResp.DBResponse.ResponseDescription & "  <--->  Failed ID:" & _
                         pResp.DBResponse.FailedKey_ID & " - " & _
                         pResp.DBResponse.FailedRecommendation)

        Catch ex As Exception
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            If Not cLabels Is Nothing Then
                cLabels = Nothing
            End If
        End Try
    End Sub

    <Test()> Public Sub GetLabelsByShipmentLAZBOYTHAILAND()
        Try
            cLabels = New ShippingLabelData
            Dim pResp As New ShippLabelResponse
            Dim pReq As New ShippLabelRequest

            pReq.LoginToken = New LoginToken
            pReq.LoginToken.Login = "EXPORTPARTNER"
            pReq.LoginToken.Password = "<EXPORT_PASSWORD_B>"
            pReq.ShippingRef = "11626"

            pResp = cLabels.GetByRef(pReq)
            ' Unlike the two negative tests, this export login and reference are expected to yield
            ' labels, and the count appears in the message.
            Assert.IsNotNull(pResp.ShippingLabels, pResp.ShippingLabels.Count & " - Records Returned")

        Catch ex As Exception
            Assert.Fail("Exception - " & ex.ToString)
        Finally
            If Not cLabels Is Nothing Then
                cLabels = Nothing
            End If
        End Try
    End Sub

End Class
End Namespace
