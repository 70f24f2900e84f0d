Imports System.IO
Imports System.Net

Namespace Tests

    ''' <summary>The services as a user reaches them: started by the README command, called by SOAP.</summary>
    <TestFixture()> _
    Public Class HostTests

        ''' <summary>
        ''' start.sh must serve every service under this site; setup waits on it before any test
        ''' runs, and every request below is built from it.
        ''' </summary>
        Private Const Site As String = "http://127.0.0.1:18080/"
        ''' <summary>
        ''' The process that exec setsid takes over from the shell; StopTheServices negates its id
        ''' to signal the whole group that start.sh launched.
        ''' </summary>
        Private mHost As Process
        ''' <summary>
        ''' Holds the TestDatabase path in force before this fixture, so that teardown can hand
        ''' later fixtures their own database back.
        ''' </summary>
        Private mTestDatabase As String

        <OneTimeSetUp()> _
        Public Sub StartTheServices()
            ' Four levels up from the test output directory is the folder that holds start.sh,
            ' .run and src.
            Dim root As String = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, "../../../.."))
            ' A session of its own, so that stopping it stops every service it started.
            mHost = Process.Start(New ProcessStartInfo("bash", "-c 'mkdir -p .run; exec setsid ./start.sh > .run/start.log 2>&1 < /dev/null'") With {.UseShellExecute = False, .WorkingDirectory = root})
            ' TestDatabase is pointed at the application's own database file, so the rows these
            ' tests insert and read are the ones the running services see.
            mTestDatabase = TestDatabase.FilePath
            TestDatabase.FilePath = Path.Combine(root, "src/App_Data/erp.db")
            ' Start-up can take minutes, so the Shipments WSDL is fetched every two seconds until
            ' it answers; once the four-minute deadline passes, the When filter stops catching the
            ' WebException, and the setup and every test in the fixture fail instead of waiting
            ' forever.
            Dim deadline As Date = Now.AddMinutes(4)
            Do
                Try
                    Using client As New WebClient
                        client.DownloadString(Site & "Shipments.asmx?wsdl")
                    End Using
                    Exit Do
                Catch ex As WebException When Now < deadline
                    Threading.Thread.Sleep(2000)
                End Try
            Loop
        End Sub

        <OneTimeTearDown()> _
        Public Sub StopTheServices()
            ' The path is put back before the services are stopped, so other fixtures get their
            ' own database even if starting kill throws; WaitForExit holds teardown until the
            ' signal has been sent.
            TestDatabase.FilePath = mTestDatabase
            ' "-s TERM --" spelled out: procps kill reads "-TERM -PID" as other signals and pids.
            Process.Start(New ProcessStartInfo("kill", "-s TERM -- -" & mHost.Id) With {.UseShellExecute = False}).WaitForExit()
        End Sub

        <SetUp()> _
        Public Sub Empty()
            ' Each test begins with the application database emptied, so the services read only
            ' the rows that test inserts.
            TestDatabase.Clear()
        End Sub

        ''' <summary>Checks that the service's WSDL offers the operation, then calls it with a SOAP 1.1 POST.</summary>
        Private Function CallService(ByVal service As String, ByVal ns As String, ByVal operation As String, ByVal body As String) As String
            Using client As New WebClient
                ' If the service lacks the operation, this fails the test with a readable
                ' assertion before any POST is tried.
                StringAssert.Contains("soapAction=""" & ns & "/" & operation & """", client.DownloadString(Site & service & ".asmx?wsdl"))
                ' SOAP 1.1 needs the text/xml content type and a SOAPAction header holding the
                ' quoted namespace and operation, which is the same string the WSDL check looked
                ' for.
                client.Headers.Add("Content-Type", "text/xml; charset=utf-8")
                client.Headers.Add("SOAPAction", """" & ns & "/" & operation & """")
                ' The body's "<ns>" marker becomes an xmlns attribute, so "<GetOneRequest <ns>>"
                ' turns into an element whose default namespace is the service's; a SOAP fault
                ' arrives as an HTTP error, which UploadString raises as a WebException, failing
                ' the test.
                Return client.UploadString(Site & service & ".asmx", "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & _
                                           body.Replace("<ns>", "xmlns=""" & ns & """") & "</soap:Body></soap:Envelope>")
            End Using
        End Function

        ''' <summary>
        ''' A shared login token for the services that check one; the password's angle brackets are
        ''' written as &amp;lt; and &amp;gt; so they stay text inside the XML.
        ''' </summary>
        Private Const Label As String = "<LoginToken><Login>VENDORADMIN</Login><Password>&lt;VENDORADMIN_LABEL_PASSWORD&gt;</Password></LoginToken>"

        <Test()> _
        Public Sub Shipments()
            TestDatabase.Exec("insert into shp_shipments values ('S100', '2026-03-04 00:00:00', '3', 'FWD', 'SYD', 'OCEAN STAR', '1PRE', 'PI1')")
            StringAssert.Contains("<Vessel>OCEAN STAR</Vessel>", CallService("Shipments", "http://Cylatia.Web.SCWS.DataTypes/2007/02", "GetOne", "<GetOneRequest <ns>>" & Label & "<ShippingRef>S100</ShippingRef></GetOneRequest>"))
        End Sub

        <Test()> _
        Public Sub ShippingEndCustInfo()
            ' The lookup is chained: the line item's our_ref '500' names the invoice, the invoice
            ' names debtor D1 and the customer reference, and the onotes row hangs the address
            ' note on the same invoice.
            TestDatabase.Exec("insert into polineitems (shipping_ref, line_no, our_ref, qty_supplied) values ('S100', 1, '500', 1)")
            TestDatabase.Exec("insert into oinvoices (invoice, debtor, reference) values ('500', 'D1', 'REF500')")
            TestDatabase.Exec("insert into debtors (debtor, postcode) values ('D1', 'PC1')")
            TestDatabase.Exec("insert into onotes values ('500', 'INVOICE', 'ADDRESS', @p1)", "JANE DOE".PadRight(180))
            StringAssert.Contains("<CustRef>REF500</CustRef>", CallService("ShippingEndCustInfo", "http://Cylatia.Web.SCWS.ServiceContracts/2007/02", "GetEndCustByShippingRef", "<GetByShippingRefRequest <ns>>" & Label & "<ShippingRef>S100</ShippingRef></GetByShippingRefRequest>"))
        End Sub

        <Test()> _
        Public Sub PurchaseOrders()
            TestDatabase.Exec("insert into poorders values ('PO1', '2026-01-02 00:00:00', '2', 'CALL BACK', '1SUP')")
            ' GetOnePO is called with no LoginToken, and the reply must still carry the order's
            ' follow-up comment.
            StringAssert.Contains("<FollowUpComments>CALL BACK</FollowUpComments>", CallService("PurchaseOrders", "http://Cylatia.Web.SCWS.DataTypes/2007/02", "GetOnePO", "<GetOneRequest <ns>><OrderNo>PO1</OrderNo></GetOneRequest>"))
        End Sub

        <Test()> _
        Public Sub Retailers()
            ' The request asks for price book PB while this debtor's is PB1, yet Store One is
            ' expected, so a price book that extends the requested text must match.
            TestDatabase.Exec("insert into debtors values ('D1', 'PB1', '02 1111', '', 'A', '')")
            TestDatabase.Exec("insert into dinfo values ('D1', 'Store One', '', '', '', '2000')")
            StringAssert.Contains("<StoreName>Store One</StoreName>", CallService("Retailers", "http://Cylatia.Web.SCWS.ServiceContracts/2007/02", "GetRetailersByPriceBook", _
                "<GetRetailersByPriceBookRequest <ns>><LoginToken><Login>PARTNERONE</Login><Password>&lt;PARTNERONE_PASSWORD&gt;</Password></LoginToken><Country>AU</Country><PriceBook>PB</PriceBook></GetRetailersByPriceBookRequest>"))
        End Sub

        <Test()> _
        Public Sub Warranty()
            ' ResponseCode -1 is the expected reply here even though the row is written, as the
            ' Scalar check below shows.
            StringAssert.Contains("<ResponseCode>-1</ResponseCode>", CallService("Warranty", "http://Cylatia.Web.SCWS.ServiceContracts/2007/03", "Insert", _
                "<InsertRequest <ns>><LoginToken><Login>PARTNERONE</Login><Password>&lt;PARTNERONE_PASSWORD&gt;</Password></LoginToken><Warranty><last_name>Doe</last_name><price_purchase>10.5</price_purchase><date_submit>2026-03-04T00:00:00</date_submit></Warranty></InsertRequest>"))
            Assert.AreEqual("Doe", TestDatabase.Scalar("select last_name from web_warranty"))
        End Sub

        <Test()> _
        Public Sub MobileOrderData()
            ' Status 35 falls inside the 30 to 40 window the request asks for, so line P21 is
            ' expected in the reply.
            TestDatabase.Exec("insert into oinvoices (invoice, order_status) values ('J2', '35')")
            TestDatabase.Exec("insert into olineitems (invoice, inv_line, product, inv_date) values ('J2', 1, 'P21', '2026-01-01 00:00:00')")
            StringAssert.Contains("<Product>P21</Product>", CallService("MobileOrderData", "http://Cylatia.Web.SCWS.ServiceContracts/2007/03", "GetOlineitemsByStatus", _
                "<GetOlineitemsByStatusRequest <ns>><LowStatus>30</LowStatus><HighStatus>40</HighStatus></GetOlineitemsByStatusRequest>"))
        End Sub

        <Test()> _
        Public Sub Manifest()
            ' No login token is sent; both the SuccessFlag and the stored row are checked.
            StringAssert.Contains("<SuccessFlag>true</SuccessFlag>", CallService("Manifest", "http://Cylatia.Web.SCWS.ServiceContracts/2007/02", "InsertManifest", _
                "<InsertRequest <ns>><Manifest><Pre_ship>C1</Pre_ship><Invoice>J1</Invoice></Manifest></InsertRequest>"))
            Assert.AreEqual("C1", TestDatabase.Scalar("select pre_ship from x02_manifest where invoice = 'J1'"))
        End Sub

        <Test()> _
        Public Sub FinishedItemStocktake()
            ' Success shows as ResponseCode 0, and the row stored under the barcode reference must
            ' keep the location sent.
            StringAssert.Contains("<ResponseCode>0</ResponseCode>", CallService("FinishedItemStocktake", "http://Cylatia.Web.SCWS.ServiceContracts/2007/03", "AddFinishedItemStocktakeByBarcode", _
                "<AddFinishedItemStocktakeByBarcodeRequest <ns>><FinishedItemBarcode><Reference>B123</Reference><Sdate>2026-03-04T00:00:00</Sdate><Location>B02</Location></FinishedItemBarcode></AddFinishedItemStocktakeByBarcodeRequest>"))
            Assert.AreEqual("B02", TestDatabase.Scalar("select location from x02_stktake where reference = 'B123'"))
        End Sub

        <Test()> _
        Public Sub ProductionItemStocktake()
            ' This operation reports 0 in ResponseDescription rather than in ResponseCode; the
            ' count checks that exactly one row was written.
            StringAssert.Contains("<ResponseDescription>0</ResponseDescription>", CallService("ProductionItemStocktake", "http://Cylatia.Web.SCWS.ServiceContracts/2007/03", "AddProductionItemStocktake", _
                "<AddProductionItemStocktakeRequest <ns>><ProductionStocktakeRec><Reference>R2</Reference><Sdate>2026-03-04T00:00:00</Sdate><Date_entered>2026-03-04T00:00:00</Date_entered></ProductionStocktakeRec></AddProductionItemStocktakeRequest>"))
            Assert.AreEqual(1L, TestDatabase.Scalar("select count(*) from x02_prod_stocktake where reference = 'R2'"))
        End Sub

        <Test()> _
        Public Sub ProductData()
            TestDatabase.Exec("insert into oproduct values ('P1', 'Sofa', 'SOFA', 2)")
            TestDatabase.Exec("insert into polineitems (shipping_ref, line_no, product, qty_supplied) values ('S1', 1, 'P1', 1)")
            StringAssert.Contains("<Product>Sofa</Product>", CallService("ProductData", "http://Cylatia.Web.SCWS.ServiceContracts/2007/02", "GetProductDataByShippingRef", _
                "<GetProductDataByShippingRefRequest <ns>><ShippingReference>S1</ShippingReference></GetProductDataByShippingRefRequest>"))
        End Sub

        <Test()> _
        Public Sub FabricData()
            ' The line's notes equal the description VELVET RED, which is the only link between
            ' the line and ZX100, and the reply is expected to name ZX100 as the cover code.
            TestDatabase.Exec("insert into oproduct values ('ZX100', 'VELVET RED', 'VR', 1)")
            TestDatabase.Exec("insert into polineitems (shipping_ref, line_no, qty_supplied, notes) values ('S1', 1, 1, 'VELVET RED')")
            StringAssert.Contains("<CoverCode>ZX100</CoverCode>", CallService("FabricData", "http://Cylatia.Web.SCWS.ServiceContracts/2007/02", "GetByShipRef", _
                "<FabricRequest <ns>><ShippingRef>S1</ShippingRef></FabricRequest>"))
        End Sub

        <Test()> _
        Public Sub ShippingLabelData()
            ' The shipment, its line and the supply all carry creditor 1PRE, and the line's
            ' extra_desc1 SC1 matches the isupplier row for P1; with these rows, the label barcode
            ' is expected to be S1101001.
            TestDatabase.Exec("insert into shp_shipments (shipping_ref, credtr) values ('S1', '1PRE')")
            TestDatabase.Exec("insert into polineitems (shipping_ref, line_no, product, extra_desc1, qty_supplied, credtr) values ('S1', 1, 'P1', 'SC1', 1, '1PRE')")
            TestDatabase.Exec("insert into isupplier (supp_code, product) values ('SC1', 'P1')")
            TestDatabase.Exec("insert into oproduct values ('P1', 'Sofa', 'SOFA', 1)")
            StringAssert.Contains("<BarCode>S1101001</BarCode>", CallService("ShippingLabelData", "http://Cylatia.Web.SCWS.ServiceContracts/2007/02", "GetByRef", _
                "<GetByRefRequest <ns>><LoginToken><Login>SUPPLIERB</Login><Password>&lt;SUPPLIERB_PASSWORD&gt;</Password></LoginToken><ShippingRef>S1</ShippingRef></GetByRefRequest>"))
        End Sub

        <Test()> _
        Public Sub WarehouseGun()
            ' The two numbers in iuser_info equal the third and fourth values of the ion_hand row;
            ' the scanned serial reaches stock through x02_cont_load, which ties it to invoice
            ' S12345, the key of that row.
            TestDatabase.Exec("insert into iuser_info values (2026, 12)")
            TestDatabase.Exec("insert into x02_cont_load (barcode, invoice) values ('12345601001', 'S12345')")
            TestDatabase.Exec("insert into ion_hand values ('S12345', 'A1', 2026, 12, 'Sofa', 3, 1, 'WH01 BAY01', 'F')")
            Dim reply As String = CallService("WarehouseGun", "http://Cylatia.Web.SCWS.ServiceImplementation/2009/01", "QuerySerial", _
                "<pWarehouseQueryMessage <ns>><IOHSerial>12345601001</IOHSerial></pWarehouseQueryMessage>")
            ' The result code and the on-hand quantity 3 from ion_hand must both appear in the
            ' same reply.
            StringAssert.Contains("<ResultCode>QUERYOK</ResultCode>", reply)
            StringAssert.Contains("<IOHQtyOnHand>3</IOHQtyOnHand>", reply)
        End Sub

    End Class

End Namespace
