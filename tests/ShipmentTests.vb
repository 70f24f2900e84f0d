Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Tests

    ''' <summary>
    ''' Tests of the shipment service and the end-customer lookup; every test starts from the four
    ''' shipments of Rows, so each assertion is made against rows set here or inserted by the test
    ''' itself.
    ''' </summary>
    <TestFixture()> _
    Public Class ShipmentTests

        ''' <summary>
        ''' Builds a request for the VENDORADMIN login with the given password; tests set the
        ''' shipment fields afterwards, and a wrong password makes the services throw instead of
        ''' answering.
        ''' </summary>
        Private Function Request(ByVal password As String) As ShipmentRequest
            Dim r As New ShipmentRequest
            r.LoginToken = New LoginToken With {.Login = "VENDORADMIN", .Password = password}
            Return r
        End Function

        ''' <summary>
        ''' Runs before each test and wipes every table first, so rows from earlier tests cannot
        ''' leak in. The four shipments cover the cases the queries separate: statuses 3 and 1 under
        ''' creditor 1PRE, status 7 under the same creditor, a second creditor 1SUP, and S400 with
        ''' no date.
        ''' </summary>
        <SetUp()> _
        Public Sub Rows()
            TestDatabase.Clear()
            TestDatabase.Exec("insert into shp_shipments values ('S100', '2026-03-04 00:00:00', '3', 'FWD', 'SYD', 'OCEAN STAR', '1PRE', 'PI1')")
            TestDatabase.Exec("insert into shp_shipments values ('S200', '2026-04-05 00:00:00', '7', 'FWD', 'PER', 'SEA', '1PRE', 'PI2')")
            TestDatabase.Exec("insert into shp_shipments values ('S300', '2026-05-06 00:00:00', '2', 'FWD2', 'MEL', 'WAVE', '1SUP', 'PI3')")
            TestDatabase.Exec("insert into shp_shipments values ('S400', null, '1', 'FWD', 'SYD', 'NOT SAILED', '1PRE', 'PI4')")
        End Sub

        <Test()> _
        Public Sub GetOneReturnsTheShipmentOfTheReference()
            Dim r As ShipmentRequest = Request("<VENDORADMIN_LABEL_PASSWORD>")
            r.ShippingRef = "S100"
            Dim shipments As ShipmentCollection = New Shipments().GetOne(r).ShipmentCollection
            Assert.AreEqual(1, shipments.Count)
            Assert.AreEqual("S100", shipments(0).ShippingRef)
            ' The date is expected in the text form CStr gives under the current culture, so the
            ' comparison holds whatever culture the tests run in.
            Assert.AreEqual(CStr(#3/4/2026#), shipments(0).ShipmentDate)
            Assert.AreEqual("SYD", shipments(0).Destination)
            Assert.AreEqual("OCEAN STAR", shipments(0).Vessel)
            r.ShippingRef = "S400"
            ' A null shipment date comes back as an empty string rather than failing.
            Assert.AreEqual("", New Shipments().GetOne(r).ShipmentCollection(0).ShipmentDate)
        End Sub

        ''' <summary>
        ''' The request carries PREMIER while the rows hold 1PRE, so the service must map one to the
        ''' other before filtering; S200 (status 7) and S300 (creditor 1SUP) drop out, leaving S100
        ''' and S400 in that order.
        ''' </summary>
        <Test()> _
        Public Sub GetActiveMapsTheCreditorAndKeepsStatusesBelowSeven()
            Dim r As ShipmentRequest = Request("<VENDORADMIN_LABEL_PASSWORD>")
            r.Credtr = "PREMIER"
            Dim shipments As ShipmentCollection = New Shipments().GetActive(r).ShipmentCollection
            Assert.AreEqual("S100|S400", shipments(0).ShippingRef & "|" & shipments(1).ShippingRef)
            Assert.AreEqual(2, shipments.Count)
        End Sub

        <Test()> _
        Public Sub AddStatusLogInsertsOneLogRow()
            Dim r As ShipmentRequest = Request("<VENDORADMIN_LABEL_PASSWORD>")
            r.ShippingRef = "S100" : r.Credtr = "1PRE" : r.OldStatus = "3" : r.NewStatus = "4" : r.xDocument = "DOC"
            Dim shipments As New Shipments()
            ' The time is read before the calls and again after them, so a minute boundary crossed
            ' during the test still matches one of the two.
            Dim before As String = Format(Now, "HH:mm")
            Assert.AreEqual("0", shipments.AddStatusLog(r).ResponseCode)
            ' The same request sent twice adds a second row rather than replacing the first.
            Assert.AreEqual("0", shipments.AddStatusLog(r).ResponseCode)
            Dim log As DataTable = TestDatabase.Query("select * from shp_status_log order by this_id")
            Assert.AreEqual(2, log.Rows.Count)
            ' The second row holds the request's fields, the user label recorded for this login,
            ' and today's date as two-digit month, day and year.
            Assert.AreEqual("S100|1PRE|3|4|label|DOC|" & Format(Today, "MM/dd/yy"), String.Join("|", log.Rows(1)("shipping_ref"), log.Rows(1)("credtr"), log.Rows(1)("old_status"), log.Rows(1)("new_status"), log.Rows(1)("chg_user"), log.Rows(1)("document"), log.Rows(1)("chg_date")))
            Assert.Contains(log.Rows(1)("chg_time"), New String() {before, Format(Now, "HH:mm")})
        End Sub

        ''' <summary>
        ''' The log is checked to be empty after the throw, which shows the password is refused
        ''' before any insert.
        ''' </summary>
        <Test()> _
        Public Sub AWrongPasswordThrowsBeforeAnyDatabaseWork()
            Dim r As ShipmentRequest = Request("wrong")
            r.ShippingRef = "S100"
            Assert.Throws(Of System.Security.SecurityException)(Sub() Call New Shipments().AddStatusLog(r))
            Assert.AreEqual(0L, TestDatabase.Scalar("select count(*) from shp_status_log"))
        End Sub

        <Test()> _
        Public Sub GetEndCustByShippingRefCutsNameAndAddressFromTheNote()
            ' Three lines over two order references: two for 500, which has an invoice, a debtor
            ' and a note, and one for 501, which has none of them.
            TestDatabase.Exec("insert into polineitems (shipping_ref, line_no, our_ref, qty_supplied) values ('S100', 1, '500', 1), ('S100', 2, '500', 1), ('S100', 3, '501', 1)")
            TestDatabase.Exec("insert into oinvoices (invoice, debtor, reference) values ('500', 'D1', 'REF500')")
            TestDatabase.Exec("insert into debtors (debtor, postcode) values ('D1', 'PC1')")
            ' The address note is a fixed-width record: name, first and second address lines of 50
            ' characters each, then a 30-character third line.
            TestDatabase.Exec("insert into onotes values ('500', 'INVOICE', 'ADDRESS', @p1)", "JANE DOE".PadRight(50) & "1 MAIN ST".PadRight(50) & "SUBURB".PadRight(50) & "CITY".PadRight(30))
            Dim r As New ShippingEndCustInfoRequest With {.ShippingRef = "S100", .LoginToken = New LoginToken With {.Login = "VENDORADMIN", .Password = "wrong"}}
            ' A wrong password throws first; the correct one is then set on the same request
            ' object.
            Assert.Throws(Of System.Security.SecurityException)(Sub() Call New ShippingEndCustInfo().GetEndCustByShippingRef(r))
            r.LoginToken.Password = "<VENDORADMIN_LABEL_PASSWORD>"
            Dim response As ShippingEndCustInfoResponse = New ShippingEndCustInfo().GetEndCustByShippingRef(r)
            Assert.AreEqual("Filled Sales Order Information", response.DBResponse.ResponseDescription)
            Dim found As ShippingEndCustDeliveryInfo = response.ShippingEndCustCollection(0)
            ' Three lines yield two entries, and the second is expected to have an empty name.
            Assert.AreEqual(2, response.ShippingEndCustCollection.Count)
            Assert.AreEqual("JANE DOE", found.CustName.Trim)
            Assert.AreEqual("1 MAIN ST", found.Address1.Trim)
            Assert.AreEqual("CITY", found.Address3.Trim)
            ' Area is expected to be empty here, because no postcode row exists for PC1.
            Assert.AreEqual("REF500|500|PC1|", String.Join("|", found.CustRef, found.InvoiceNo, found.PostCode, found.Area))
            Assert.AreEqual("", response.ShippingEndCustCollection(1).CustName)
        End Sub

    End Class

End Namespace
