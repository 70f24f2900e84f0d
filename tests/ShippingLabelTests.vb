Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Tests

    <TestFixture()> _
    Public Class ShippingLabelTests

        ''' <summary>
        ''' The fixed-width address note: name, two address lines of 50 characters each, then a
        ''' third line of 30.
        ''' </summary>
        Private Shared ReadOnly Note As String = "JANE DOE".PadRight(50) & "1 MAIN ST".PadRight(50) & "SUBURB".PadRight(50) & "CITY".PadRight(30)

        ''' <summary>
        ''' The shipping reference defaults to S1, the shipment of creditor 1PRE.
        ''' </summary>
        Private Shared Function Request(ByVal login As String, ByVal password As String, Optional ByVal shippingRef As String = "S1") As ShippLabelRequest
            Return New ShippLabelRequest With {.ShippingRef = shippingRef, .LoginToken = New LoginToken With {.Login = login, .Password = password}}
        End Function

        ''' <summary>
        ''' Joins the fields that identify a label in a fixed order, so a whole label list can be
        ''' compared as one array of strings.
        ''' </summary>
        Private Shared Function Describe(ByVal label As ShippingLabel) As String
            Return String.Join("|", label.SerialNo, label.BarCode, label.LabelNo, label.LabelTotal, label.Code, label.Model, label.Product, label.ProductCode, label.SuppItemCode, label.SuppItem)
        End Function

        <SetUp()> _
        Public Sub Rows()
            TestDatabase.Clear()
            TestDatabase.Exec("insert into shp_shipments (shipping_ref, credtr, supplier_pi) values ('S1', '1PRE', 'PI1'), ('S9', 'OTHER', 'PI9')")
            TestDatabase.Exec("insert into polineitems (shipping_ref, line_no, our_ref, product, extra_desc1, extra_desc2, extra_desc5, qty_supplied, notes, credtr) values " & _
                              "('S1', 1, '500', 'P1', 'SC1', 'Supp item', 'MK5', 2, 'VELVET RED', '1PRE'), ('S1', 2, 'X1', 'P2', 'SC1', 'Supp table', 'MK6', 1, 'VELVET RED', '1PRE'), " & _
                              "('S1', 3, 'X2', 'XZ', 'SC1', '', '', 1, 'VELVET RED', '1PRE'), ('S9', 1, '', 'P1', 'SC1', '', '', 1, '', 'OTHER')")
            ' Supplier item SC1 is tied to product P1 and SR1 to the component R1.
            TestDatabase.Exec("insert into isupplier values ('SC1', 'Supp sofa', 'P1', 1, 'N', '1PRE'), ('SR1', 'Supp leg', 'R1', 1, 'N', '1PRE')")
            TestDatabase.Exec("insert into oproduct values ('P1', 'Sofa', 'SOFA', 1), ('P2', 'Table', 'TABLE', 1), ('XZ', 'Spare', 'SPARE', 1), ('R1', 'Leg', 'LEG', 1), ('ZY100', 'VELVET RED', 'VR', 1)")
            ' P2 is built from two of R1, so its one supplied piece is expected to become two
            ' labels for the component.
            TestDatabase.Exec("insert into ibill (product, raw_material, qty_required) values ('P2', 'R1', 2)")
            TestDatabase.Exec("insert into oinvoices (invoice, debtor, reference) values ('500', 'D1', 'REF500')")
            TestDatabase.Exec("insert into debtors (debtor, postcode) values ('D1', '2000')")
            TestDatabase.Exec("insert into postcode values ('2000', 'NSW', 'SYDNEY')")
            TestDatabase.Exec("insert into onotes values ('500', 'INVOICE', 'ADDRESS', @p1)", Note)
            ' The SKU row is keyed by product P1 and the cover VELVET RED, which is the note on
            ' every S1 line.
            TestDatabase.Exec("insert into isku values ('P1', 'VELVET RED', 'Cust sofa', 'Cust cover', 'Cust range', 'SKU1', '9300', '2x1', '3', '40')")
        End Sub

        <Test()> _
        Public Sub GetByRefGivesALabelPerSuppliedPieceWithTotalsPerSerial()
            Dim response As ShippLabelResponse = New ShippingLabelData().GetByRef(Request("SUPPLIERB", "<SUPPLIERB_PASSWORD>"))
            Assert.AreEqual("000", response.DBResponse.ResponseCode)
            Dim labels As New List(Of String)
            For Each label As ShippingLabel In response.ShippingLabels
                labels.Add(Describe(label))
            Next
            Assert.AreEqual(New String() { _
                "S1101|S1101001|1|2|P1|Sofa|||SC1|Supp item", "S1101|S1101002|2|2|P1|Sofa|||SC1|Supp item", _
                "S1102|S1102001|1|2|R1|*Prod Update Req*|Table|P2|*Prod Update Req*|*Prod Update Req*", "S1102|S1102002|2|2|R1|*Prod Update Req*|Table|P2|*Prod Update Req*|*Prod Update Req*"}, labels.ToArray())
            ' The first label takes SuppRef from the shipment's supplier_pi, SuppMakeRef from
            ' extra_desc5, Cover from the line's notes and InvoiceNo from its order reference;
            ' NoOfLabels is 2.
            Assert.AreEqual("PI1|MK5|VELVET RED|500|Summit|2", String.Join("|", response.ShippingLabels(0).SuppRef, response.ShippingLabels(0).SuppMakeRef, response.ShippingLabels(0).Cover, response.ShippingLabels(0).InvoiceNo, response.ShippingLabels(0).Brand, response.ShippingLabels(0).NoOfLabels))
        End Sub

        ''' <summary>
        ''' SUPPLIERA and a wrong password both get 600, the master login sees all four labels,
        ''' SUPPLIERB asking for S9 (creditor OTHER) gets 601, and an unknown reference gets 100.
        ''' </summary>
        <Test()> _
        Public Sub GetByRefChecksTheLoginAgainstTheCreditor()
            Assert.AreEqual("600", New ShippingLabelData().GetByRef(Request("SUPPLIERA", "<SUPPLIERA_PASSWORD>")).DBResponse.ResponseCode)
            Assert.AreEqual("600", New ShippingLabelData().GetByRef(Request("SUPPLIERB", "wrong")).DBResponse.ResponseCode)
            Dim master As ShippLabelResponse = New ShippingLabelData().GetByRef(Request("CYLATIA", "<MASTER_PASSWORD>"))
            Assert.AreEqual(4, master.ShippingLabels.Count)
            Dim other As ShippLabelResponse = New ShippingLabelData().GetByRef(Request("SUPPLIERB", "<SUPPLIERB_PASSWORD>", "S9"))
            Assert.AreEqual("601", other.DBResponse.ResponseCode)
            ' A refused shipment returns no label list at all, not an empty one.
            Assert.IsNull(other.ShippingLabels)
            Dim missing As ShippLabelResponse = New ShippingLabelData().GetByRef(Request("SUPPLIERB", "<SUPPLIERB_PASSWORD>", "NONE"))
            Assert.AreEqual("100|Not Found", missing.DBResponse.ResponseCode & "|" & missing.DBResponse.ResponseDescription)
        End Sub

        <Test()> _
        Public Sub GetFullLabelByRefAddsCustomerSkuAndFabricGuide()
            Dim response As ShippLabelResponse = New ShippingLabelData().GetFullLabelByRef(Request("SUPPLIERB", "<SUPPLIERB_PASSWORD>"))
            Assert.AreEqual("000", response.DBResponse.ResponseCode, response.DBResponse.ResponseDescription)
            Assert.AreEqual(5, response.ShippingLabels.Count)
            Dim first As ShippingLabel = response.ShippingLabels(0)
            ' The name and address lines are cut from the note; Area is expected to be empty here
            ' even though a postcode row exists.
            Assert.AreEqual("JANE DOE|1 MAIN ST|CITY|REF500|500||2000", String.Join("|", first.CustName.Trim, first.Address1.Trim, first.Address3.Trim, first.CustRef, first.InvoiceNo, first.Area, first.PostCode))
            ' Customer description, SKU, barcode, dimensions, volume and weight come from the SKU
            ' row matched on product and cover; LabelType is expected to be 999.
            Assert.AreEqual("Cust sofa|SKU1|9300|2x1|3|40|MERIDIAN|999", String.Join("|", first.CustDescription, first.CustSKU, first.CustBarCode, first.CustDimensions, first.CustVolume, first.CustWeight, first.Brand, first.LabelType))
            Dim component As ShippingLabel = response.ShippingLabels(2)
            ' The component label takes supplier item SR1 from isupplier rather than the line's
            ' SC1, and carries no customer name or SKU.
            Assert.AreEqual("R1|Leg|SR1|Supp leg||", String.Join("|", component.Code, component.Model, component.SuppItemCode, component.SuppItem, component.CustName, component.CustSKU))
            Assert.AreEqual("S1103|1|1", String.Join("|", response.ShippingLabels(4).SerialNo, response.ShippingLabels(4).LabelNo, response.ShippingLabels(4).LabelTotal))
        End Sub

        <Test()> _
        Public Sub GetCustSoldInfoByRefGivesTheCustomerOfEachNumericOrder()
            Dim request As New ShippingEndCustInfoRequest With {.ShippingRef = "S1", .LoginToken = New LoginToken With {.Login = "VENDORADMIN", .Password = "<VENDORADMIN_LABEL_PASSWORD>"}}
            Dim response As ShippingEndCustInfoResponse = New ShippingLabelData().GetCustSoldInfoByRef(request)
            Assert.AreEqual(1, response.ShippingEndCustCollection.Count)
            Dim info As ShippingEndCustDeliveryInfo = response.ShippingEndCustCollection(0)
            Assert.AreEqual("JANE DOE|1 MAIN ST|REF500|500|SYDNEY|2000", String.Join("|", info.CustName.Trim, info.Address1.Trim, info.CustRef, info.InvoiceNo, info.Area, info.PostCode))
            ' After a successful call, the same request with a changed password must now throw.
            request.LoginToken.Password = "wrong"
            Assert.Throws(Of System.Security.SecurityException)(Sub() Call New ShippingLabelData().GetCustSoldInfoByRef(request))
        End Sub

    End Class

End Namespace
