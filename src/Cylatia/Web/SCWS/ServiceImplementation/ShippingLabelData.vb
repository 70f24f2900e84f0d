Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.SystemBase
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Configuration
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Security.Principal
Imports System.Security.Permissions
Imports IBM.Data.Informix

Namespace Cylatia.Web.SCWS.ServiceImplementation

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    <WebService(Name:="ShippingLabel", Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/02")> _
    Public Class ShippingLabelData
        Implements IShippingLabel

        ''' <summary>
        ''' Used only by GetFullLabelByRef, whose Dlookup calls each receive a fresh ConfigSettings
        ''' built from the same connection string the method's own SqlConnection uses.
        ''' </summary>
        Private cDAL As DAL
        ''' <summary>
        ''' Used only by GetCustSoldInfoByRef to check the request's LoginToken before any database
        ''' work starts.
        ''' </summary>
        Private cLoginCheck As CheckLogin

        ''' <summary>
        ''' Both helper objects are created here, so every method can call them without a null
        ''' check.
        ''' </summary>
        Public Sub New()
            cDAL = New DAL
            cLoginCheck = New CheckLogin
        End Sub

        ''' <summary>
        ''' Marked directly as a web method rather than implementing IShippingLabel, and returns one
        ''' delivery-address entry for each distinct numeric our_ref found on the shipment's line
        ''' items.
        ''' </summary>
        <WebMethod()> _
        Public Function GetCustSoldInfoByRef(ByVal lvShippingEndCustDelInfoRequest As ShippingEndCustInfoRequest) As ShippingEndCustInfoResponse

            Dim lvcommand As SqlClient.SqlCommand
            Dim lvdataset As DataSet
            Dim lvds As DataSet
            Dim lvconnection As SqlClient.SqlConnection
            Dim lvadapter As SqlClient.SqlDataAdapter
            ' Rebuilt for every qualifying reference inside the loop, so each collection entry is
            ' a separate object.
            Dim lvShippingEndCustdeliveryInfo As DataTypes.ShippingEndCustDeliveryInfo = Nothing
            Dim lvShippingEndCustInfo As DataTypes.ShippingEndCustDeliveryCollection
            Dim lvShippingEndCustDelInfoResponse As New ShippingEndCustInfoResponse
            lvShippingEndCustInfo = New DataTypes.ShippingEndCustDeliveryCollection()
            Dim lvstring As String = ""
            ' DBResponse is created before the Try so the catch handlers can always write a code
            ' and description into it.
            lvShippingEndCustDelInfoResponse.DBResponse = New DataTypes.DBResponse

            'Set Collection to Nothing - inc for empty records
            lvShippingEndCustDelInfoResponse.ShippingEndCustCollection = Nothing
            ' Left as Nothing until the connection is built, so the Finally block can tell whether
            ' there is anything to close; a missing "DefaultSQL" entry fails before that point.
            lvconnection = Nothing
            lvds = New DataSet
            lvdataset = New DataSet

            'CheckLogin
            If Not cLoginCheck.RemoteLabelSvcCheck(lvShippingEndCustDelInfoRequest.LoginToken) Then
                ' The login check sits outside the Try, so a failed check reaches the caller as a
                ' SecurityException instead of being turned into a "-1" response by the generic
                ' handler.
                Throw New System.Security.SecurityException("Login/Password Invalid")
            End If

            Try

                Dim strVersion As String
                Dim strConnection As String

                strVersion = "2.00"

                ' ConnectionStrings returns Nothing for an unknown name, so a missing "DefaultSQL"
                ' entry raises a NullReferenceException here, which the generic handler reports as
                ' code "-1".
                strConnection = ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString
                lvconnection = New SqlClient.SqlConnection(strConnection)

                ' DISTINCT yields one row per invoice reference, so a reference shared by several
                ' line items is looked up and returned only once.
                lvstring = "select distinct our_ref from polineitems " & _
                           "where shipping_ref = @ShippingRef"

                lvcommand = New SqlClient.SqlCommand(lvstring, lvconnection)
                ' A missing ShippingRef is sent as an empty string, so the query still runs and
                ' can only match rows whose shipping_ref is empty.
                lvcommand.Parameters.AddWithValue("@ShippingRef", If(lvShippingEndCustDelInfoRequest.ShippingRef, ""))
                lvadapter = New SqlClient.SqlDataAdapter(lvcommand)

                lvds = New DataSet

                Debug.Print(lvstring)

                Debug.Print(Date.Now.ToString & " Start")
                ' The connection is still closed at this point, so Fill opens it for this query
                ' and closes it again afterwards.
                lvadapter.Fill(lvds, "polineitems")

                lvadapter.Dispose()

                Dim intidx As Integer = 0
                ' Tables(0) is the "polineitems" table just filled, the only table in this
                ' DataSet.
                For intidx = 0 To lvds.Tables(0).Rows.Count - 1

                    ' Blank or non-numeric references such as "A123" produce no entry, so the
                    ' result can be shorter than the row count or even empty.
                    If IsNumeric(lvds.Tables("polineitems").Rows(intidx).Item("our_ref").ToString) Then

                        lvShippingEndCustdeliveryInfo = New DataTypes.ShippingEndCustDeliveryInfo

                        ' The first character of the requested reference picks the lookup: a
                        ' leading "1" joins postcodes to dpost on unique_code, and anything else,
                        ' including an empty reference, joins them to the postcode table. Both are
                        ' inner joins, so a debtor whose postcode has no match returns no row and
                        ' gets the empty entry below.
                        If Left(lvShippingEndCustDelInfoRequest.ShippingRef, 1) = "1" Then
                            'US
                            lvstring = "select oinvoices.debtor, oinvoices.reference, account, note1, debtors.postcode, dpost.town " & _
                                       "from oinvoices, onotes, debtors, dpost " & _
                                       "where oinvoices.invoice = onotes.account " & _
                                       "And oinvoices.debtor = debtors.debtor " & _
                                       "and major = 'INVOICE' " & _
                                       "and minor = 'ADDRESS' " & _
                                       "and oinvoices.invoice = @Invoice " & _
                                       "and debtors.postcode = dpost.unique_code"

                        Else
                            'UK
                            lvstring = "select oinvoices.debtor, oinvoices.reference, account, note1, debtors.postcode, postcode.town " & _
                                       "from oinvoices, onotes, debtors, postcode " & _
                                       "where oinvoices.invoice = onotes.account " & _
                                       "And oinvoices.debtor = debtors.debtor " & _
                                       "and major = 'INVOICE' " & _
                                       "and minor = 'ADDRESS' " & _
                                       "and oinvoices.invoice = @Invoice " & _
                                       "and debtors.postcode = postcode.postcode"
                        End If

                        ' The stage description is updated so that a failure inside the loop
                        ' reports which step was running.
                        lvShippingEndCustDelInfoResponse.DBResponse.ResponseCode = "000"
                        lvShippingEndCustDelInfoResponse.DBResponse.ResponseDescription = "Get Sales Order Information"

                        ' A new command is built per reference but shares the one connection,
                        ' which is opened once below and then stays open for later iterations.
                        lvcommand = New SqlClient.SqlCommand(lvstring, lvconnection)
                        ' our_ref is passed as a parameter in its string form, as read from the
                        ' first query.
                        lvcommand.Parameters.AddWithValue("@Invoice", lvds.Tables("polineitems").Rows(intidx).Item("our_ref").ToString)

                        lvadapter = New SqlClient.SqlDataAdapter(lvcommand)
                        lvdataset = New DataSet
                        Debug.Print(lvstring)
                        Debug.Print(Date.Now.ToString & " Start")
                        ' Opened explicitly on the first pass only; because Fill leaves an
                        ' already-open connection open, it remains open until the Finally block
                        ' closes it.
                        If lvcommand.Connection.State <> ConnectionState.Open Then
                            lvcommand.Connection.Open()
                        End If
                        lvadapter.Fill(lvdataset, "Delivery")
                        Debug.Print(Date.Now.ToString & " End")

                        lvShippingEndCustDelInfoResponse.DBResponse.ResponseCode = "000"
                        lvShippingEndCustDelInfoResponse.DBResponse.ResponseDescription = "Filled Sales Order Information"

                        ' Only the first matching row is used; any further note rows for the same
                        ' invoice are ignored.
                        If lvdataset.Tables(0).Rows.Count > 0 Then
                            ' note1 is read as fixed 50-character slices: characters 1-50 are the
                            ' name, 51-100, 101-150 and 151-200 the address lines. For a
                            ' 120-character note1, Address2 gets characters 101-120 and Address3
                            ' is empty, since Mid past the end of the string returns "".
                            lvShippingEndCustdeliveryInfo.CustName = Left(lvdataset.Tables(0).Rows(0).Item("note1"), 50)
                            lvShippingEndCustdeliveryInfo.Address1 = Mid(lvdataset.Tables(0).Rows(0).Item("note1"), 51, 50)
                            lvShippingEndCustdeliveryInfo.Address2 = Mid(lvdataset.Tables(0).Rows(0).Item("note1"), 101, 50)
                            lvShippingEndCustdeliveryInfo.Address3 = Mid(lvdataset.Tables(0).Rows(0).Item("note1"), 151, 50)
                            ' The remaining columns go through sysFunction.nz with an empty-string
                            ' default, unlike note1, which is sliced directly.
                            lvShippingEndCustdeliveryInfo.CustRef = sysFunction.nz(lvdataset.Tables(0).Rows(0).Item("reference"), "")
                            lvShippingEndCustdeliveryInfo.InvoiceNo = sysFunction.nz(lvdataset.Tables(0).Rows(0).Item("account"), "")
                            lvShippingEndCustdeliveryInfo.Area = sysFunction.nz(lvdataset.Tables(0).Rows(0).Item("town"), "")
                            lvShippingEndCustdeliveryInfo.PostCode = sysFunction.nz(lvdataset.Tables(0).Rows(0).Item("postcode"), "")
                        Else
                            ' When no address row matches, an entry of empty strings is still
                            ' added, so there is one entry per numeric reference whether or not an
                            ' address was found.
                            lvShippingEndCustdeliveryInfo.CustName = ""
                            lvShippingEndCustdeliveryInfo.Address1 = ""
                            lvShippingEndCustdeliveryInfo.Address2 = ""
                            lvShippingEndCustdeliveryInfo.Address3 = ""
                            lvShippingEndCustdeliveryInfo.CustRef = ""
                            lvShippingEndCustdeliveryInfo.InvoiceNo = ""
                            lvShippingEndCustdeliveryInfo.Area = ""
                            lvShippingEndCustdeliveryInfo.PostCode = ""
                        End If

                        ' The per-reference adapter and command are disposed on each pass; the
                        ' shared connection is left to the Finally block.
                        lvadapter.Dispose()
                        lvcommand.Dispose()

                        ' Entries are added in the order of the DISTINCT result, which has no
                        ' ORDER BY.
                        lvShippingEndCustInfo.Add(lvShippingEndCustdeliveryInfo)

                    End If

                Next

                ' The collection is attached only on success, so callers see Nothing after an
                ' error and an empty collection when no reference qualified; in the latter case
                ' ResponseCode is never set and stays as DBResponse was constructed.
                lvShippingEndCustDelInfoResponse.ShippingEndCustCollection = lvShippingEndCustInfo
                Return lvShippingEndCustDelInfoResponse

            Catch ex As IfxException

                ' Informix errors are written to the debug output before HandleException decides
                ' whether to rethrow them.
                Debug.WriteLine(ex.ToString)
                For Each SErr As SqlClient.SqlError In ex.Errors
                    Debug.Print("IFX: " & SErr.ToString)
                Next SErr

                ' When HandleException returns True the original exception is rethrown with its
                ' stack intact; otherwise control leaves the Try and the method returns Nothing.
                If Cylatia.SystemBase.sysBase.HandleException(ex, "Global") Then
                    Throw
                End If

            Catch ex As Exception
                ' Every non-Informix failure ends here, including SqlException, since this method
                ' has no SqlException handler. The description carries the full exception text
                ' plus the last SQL statement built.
                lvShippingEndCustDelInfoResponse.DBResponse.ResponseCode = "-1"
                lvShippingEndCustDelInfoResponse.DBResponse.ResponseDescription = ex.ToString & " / " & lvstring
                Return lvShippingEndCustDelInfoResponse
            Finally
                ' Runs on every exit from the Try, including the early returns, so the connection
                ' opened inside the loop is always closed and disposed.
                If Not IsNothing(lvconnection) Then
                    If lvconnection.State <> ConnectionState.Closed Then
                        lvconnection.Close()
                    End If
                    lvconnection.Dispose()
                End If

            End Try

            ' Reached only when the Informix handler chooses not to rethrow, so callers must allow
            ' for a Nothing response.
            Return Nothing

        End Function

        ''' <summary>
        ''' Builds one basic label per unit and component for a shipment, with customer address and
        ''' SKU fields left blank. The order is fixed: query the lines, return "100" if there are
        ''' none, check the login against the shipment's credtr code, build the labels, then fill in
        ''' the totals.
        ''' </summary>
        Public Function GetByRef(ByVal lvShippingLabelRequest As ShippLabelRequest) As ShippLabelResponse Implements IShippingLabel.GetByRef
            Dim lvconnection As SqlClient.SqlConnection
            Dim lvShippingLabel As DataTypes.ShippingLabel = Nothing
            Dim lvShippingLabelCollection As DataTypes.ShippingLabelCollection
            Dim lvShippingLabelResponse As New ShippLabelResponse
            lvShippingLabelCollection = New DataTypes.ShippingLabelCollection()
            Dim lvstring As String = ""
            ' Created up front so every return path, including the catch handlers, has a
            ' DBResponse to write into.
            lvShippingLabelResponse.DBResponse = New DataTypes.DBResponse

            'Set Collection to Nothing - inc for empty records
            lvShippingLabelResponse.ShippingLabels = Nothing
            ' Starts as Nothing so the Finally block skips cleanup when setup fails before the
            ' connection exists.
            lvconnection = Nothing

            Try

                Dim strVersion As String
                Dim strConnection As String

                ' Copied into the Version field of every label this method builds.
                strVersion = "2.00"
                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Get Shipping Info"

                strConnection = ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString

                lvconnection = New SqlClient.SqlConnection(strConnection)

                ' The comma-joined tables act as inner joins through the WHERE clause, so a line
                ' without a matching product, supplier or shipment row is dropped. The LEFT JOIN
                ' to ibill gives one row per component with raw_material below 'Z', or one row
                ' with null raw_material and qty_required when the product has none. Products
                ' sorting at or after 'X' are excluded. Ordering by line_no and then this_id keeps
                ' each line's rows together, which the label counter below relies on.
                lvstring = "SELECT polineitems.*, isupplier.supp_description, oproduct.description, oproduct.alpha_lookup, " & _
                           " ibill.raw_material,  ibill.qty_required, shp_shipments.supplier_pi, shp_shipments.credtr, ibill.this_id " & _
                           " FROM oproduct, isupplier, shp_shipments, polineitems" & _
                           " left join ibill on  (ibill.raw_material < 'Z' AND polineitems.product = ibill.product) " & _
                           " WHERE polineitems.shipping_ref = shp_shipments.shipping_ref and " & _
                           " polineitems.extra_desc1 = isupplier.supp_code and " & _
                           " polineitems.product = oproduct.product and " & _
                           " polineitems.shipping_ref = @ShippingRef AND " & _
                           " polineitems.product < 'X' order by line_no, ibill.this_id"

                Debug.Print(lvstring)

                ' The reference is sent as a parameter; a missing one is sent as an empty string.
                Dim lvcommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(lvstring, lvconnection)
                lvcommand.Parameters.AddWithValue("@ShippingRef", If(lvShippingLabelRequest.ShippingRef, ""))
                Dim lvadapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(lvcommand)
                Dim lvds As DataSet = New DataSet

                ' A CommandTimeout of 0 removes the time limit, so a slow query waits for as long
                ' as it takes instead of failing.
                lvcommand.CommandTimeout = 0

                Debug.Print(lvstring)

                Debug.Print(Date.Now.ToString & " Start")
                lvadapter.Fill(lvds, "polineitems")
                Debug.Print(Date.Now.ToString & " End")
                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Dataset Fill"

                ' The connection was opened and closed by Fill itself, so only the adapter and
                ' command need disposing here.
                lvadapter.Dispose()
                lvcommand.Dispose()

                ' Label counter within one order line; as a Short it overflows above 32767 labels,
                ' which the generic handler reports as "-1".
                Dim cnt As Short

                cnt = 0

                Dim lvCount As Long
                Dim lvLineNo As Long

                lvCount = 0
                ' Starts at 0, so the first row with a non-zero line_no resets the counters.
                lvLineNo = 0
                ' Checked before the login, so an unknown reference returns "100" whatever
                ' credentials are supplied.
                If lvds.Tables(0).Rows.Count = 0 Then
                    lvShippingLabelResponse.DBResponse.ResponseCode = "100"
                    lvShippingLabelResponse.DBResponse.ResponseDescription = "Not Found"
                    lvShippingLabelResponse.ShippingLabels = Nothing
                    Return lvShippingLabelResponse
                End If

                ' Failure code preset, so every early return below reports a login problem unless
                ' it sets a more specific code.
                lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                lvShippingLabelResponse.ShippingLabels = Nothing

                ' The master login name is checked on its password alone and, once matched, skips
                ' the per-supplier checks, so it can read any shipment.
                If lvShippingLabelRequest.LoginToken.Login = "CYLATIA" Then
                    If lvShippingLabelRequest.LoginToken.Password <> "<MASTER_PASSWORD>" Then
                        lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                        lvShippingLabelResponse.DBResponse.ResponseDescription = "Master Login Problem"
                        lvShippingLabelResponse.ShippingLabels = Nothing
                        Return lvShippingLabelResponse
                    End If
                Else

                    ' Any other login must match the single login name and password tied to the
                    ' shipment's credtr code.
                    lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                    lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                    lvShippingLabelResponse.ShippingLabels = Nothing

                    ' credtr is taken from the first row, since every row is joined to
                    ' shp_shipments on the same shipping_ref. Trim lets a padded code such as
                    ' "1SUP  " still match.
                    If Trim(lvds.Tables(0).Rows(0)("credtr").ToString) = "1SUP" Then
                        If lvShippingLabelRequest.LoginToken.Login <> "SUPPLIERA" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                        If lvShippingLabelRequest.LoginToken.Password <> "<SUPPLIERA_PASSWORD>" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                    End If
                    ' Each recognised credtr code has its own login check; a wrong login name or a
                    ' wrong password both return "600".
                    If Trim(lvds.Tables(0).Rows(0)("credtr").ToString) = "1PRE" Then
                        If lvShippingLabelRequest.LoginToken.Login <> "SUPPLIERB" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                        If lvShippingLabelRequest.LoginToken.Password <> "<SUPPLIERB_PASSWORD>" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                    End If
                    ' The third recognised code follows the same rule: a matching login name and
                    ' password, or an early return with "600".
                    If Trim(lvds.Tables(0).Rows(0)("credtr").ToString) = "1LAZY" Then
                        If lvShippingLabelRequest.LoginToken.Login <> "SUPPLIERC" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                        If lvShippingLabelRequest.LoginToken.Password <> "<SUPPLIERC_PASSWORD>" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                    End If
                    ' A credtr code outside the three recognised values returns "601", even when
                    ' the login itself would otherwise pass.
                    If Trim(lvds.Tables(0).Rows(0)("credtr").ToString) <> "1SUP" And Trim(lvds.Tables(0).Rows(0)("credtr").ToString) <> "1PRE" And Trim(lvds.Tables(0).Rows(0)("credtr").ToString) <> "1LAZY" Then
                        lvShippingLabelResponse.DBResponse.ResponseCode = "601"
                        lvShippingLabelResponse.DBResponse.ResponseDescription = "Invalid Reference / Login Problem"
                        lvShippingLabelResponse.ShippingLabels = Nothing
                        Return lvShippingLabelResponse
                    End If

                End If

                ' Only reached by the master login, or by a supplier login whose credentials match
                ' its shipment's code.
                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Build Labels"

                For intidx As Integer = 0 To lvds.Tables("polineitems").Rows.Count - 1
                    ' The counter restarts when line_no changes, so label numbers run per order
                    ' line and continue across that line's component rows.
                    If lvLineNo <> CLng(lvds.Tables("polineitems").Rows(intidx).Item("line_no")) Then
                        cnt = 0
                        lvCount = 0
                        lvLineNo = CLng(lvds.Tables("polineitems").Rows(intidx).Item("line_no"))
                    End If


                    ' One pass per unit supplied; a qty_supplied of 0 or less produces no labels
                    ' for the row, and a null value makes CInt throw, which ends in the "-1"
                    ' handler.
                    For i = 1 To CInt(lvds.Tables("polineitems").Rows(intidx).Item("qty_supplied"))

                        ' A row without a bill-of-materials match has null qty_required and is
                        ' treated as needing one label per unit. The 1 is written back into the
                        ' DataTable row.
                        If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("qty_required")) Then
                            lvds.Tables("polineitems").Rows(intidx).Item("qty_required") = 1
                        End If
                        ' Per unit, one label for each required component. With qty_supplied 2 and
                        ' two component rows on the same line needing 3 and 1, the first row
                        ' yields labels 1-6 and the second yields 7-8.
                        For j = 1 To CShort(lvds.Tables("polineitems").Rows(intidx).Item("qty_required"))


                            cnt = cnt + 1
                            lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Main Label Loop"
                            lvShippingLabel = New DataTypes.ShippingLabel

                            lvShippingLabel.BatchNo = lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref").ToString
                            ' The + binds tighter than &, so 100 is added to line_no before
                            ' concatenation: shipping_ref "51234" with line_no 3 gives SerialNo
                            ' "51234103". All labels of one line share this serial.
                            lvShippingLabel.SerialNo = lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref").ToString & CInt(lvds.Tables("polineitems").Rows(intidx).Item("line_no")) + 100
                            lvShippingLabel.SuppMakeRef = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc5").ToString

                            ' With no component the line's product description is used; a
                            ' non-empty component code gets a placeholder text instead; an
                            ' empty-string component leaves Model unassigned.
                            If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("raw_material")) Then
                                lvShippingLabel.Model = lvds.Tables("polineitems").Rows(intidx).Item("description").ToString
                            Else

                                If lvds.Tables("polineitems").Rows(intidx).Item("raw_material").ToString <> "" Then
                                    lvShippingLabel.Model = "*Prod Update Req*"
                                End If

                            End If

                            lvShippingLabel.Style = lvds.Tables("polineitems").Rows(intidx).Item("alpha_lookup").ToString
                            lvShippingLabel.Cover = lvds.Tables("polineitems").Rows(intidx).Item("notes").ToString

                            ' The barcode is the serial plus the label counter padded to three
                            ' digits, so label 7 of the example above is "51234103007"; counts
                            ' above 999 add a fourth digit.
                            lvShippingLabel.BarCode = lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref").ToString & CInt(lvds.Tables("polineitems").Rows(intidx).Item("line_no")) + 100 & Format(cnt, "000")

                            ' The component code, when there is one, takes the label's main Code,
                            ' and the line product moves to Product and ProductCode below.
                            If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("raw_material")) Then
                                lvShippingLabel.Code = lvds.Tables("polineitems").Rows(intidx).Item("product").ToString
                            Else
                                lvShippingLabel.Code = lvds.Tables("polineitems").Rows(intidx).Item("raw_material").ToString
                            End If

                            lvShippingLabel.LabelNo = cnt
                            ' Placeholder only; the real total is filled in by the backward pass
                            ' once every label exists.
                            lvShippingLabel.LabelTotal = 0

                            If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("raw_material")) Then
                                lvShippingLabel.Product = ""
                                lvShippingLabel.ProductCode = ""
                            Else
                                lvShippingLabel.Product = lvds.Tables("polineitems").Rows(intidx).Item("description").ToString
                                lvShippingLabel.ProductCode = lvds.Tables("polineitems").Rows(intidx).Item("product").ToString
                            End If

                            ' Without a component the supplier columns describe the item itself;
                            ' with one they are moved to the SuppProduct fields and the item
                            ' fields get a placeholder text when the component code is non-empty.
                            If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("raw_material")) Then
                                lvShippingLabel.SuppItemCode = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc1").ToString
                                lvShippingLabel.SuppItem = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc2").ToString
                                lvShippingLabel.SuppProductCode = ""
                                lvShippingLabel.SuppProduct = ""
                            Else
                                If lvds.Tables("polineitems").Rows(intidx).Item("raw_material").ToString <> "" Then
                                    lvShippingLabel.SuppItemCode = "*Prod Update Req*"
                                    lvShippingLabel.SuppItem = "*Prod Update Req*"
                                End If

                                lvShippingLabel.SuppProductCode = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc1").ToString
                                lvShippingLabel.SuppProduct = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc2").ToString
                            End If
                            lvShippingLabel.SuppCover = lvds.Tables("polineitems").Rows(intidx).Item("notes").ToString

                            lvShippingLabel.SuppCustRef = lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref").ToString
                            lvShippingLabel.SuppRef = lvds.Tables("polineitems").Rows(intidx).Item("supplier_pi").ToString

                            lvShippingLabel.CustName = ""
                            lvShippingLabel.Address1 = ""
                            lvShippingLabel.Address2 = ""
                            lvShippingLabel.Address3 = ""
                            lvShippingLabel.CustRef = ""
                            ' InvoiceNo is our_ref exactly as stored; this method does no address
                            ' lookup, so the address fields stay blank.
                            lvShippingLabel.InvoiceNo = lvds.Tables("polineitems").Rows(intidx).Item("our_ref").ToString
                            lvShippingLabel.Area = ""
                            lvShippingLabel.PostCode = ""

                            lvShippingLabel.Version = strVersion

                            ' The first character of the row's shipping_ref picks one of two brand
                            ' names: "5" selects the first and anything else the second.
                            If Left(lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref"), 1) = "5" Then
                                lvShippingLabel.Brand = "Harbor"
                            Else
                                lvShippingLabel.Brand = "Summit"
                            End If

                            lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "SKU Info"

                            ' All customer SKU fields are blank in this method; only
                            ' GetFullLabelByRef fills them.
                            lvShippingLabel.CustDescription = ""
                            lvShippingLabel.CustCover = ""
                            lvShippingLabel.CustCover = ""
                            lvShippingLabel.CustRange = ""
                            lvShippingLabel.CustSKU = ""
                            lvShippingLabel.CustBarCode = ""
                            lvShippingLabel.CustDimensions = ""
                            lvShippingLabel.CustVolume = ""
                            lvShippingLabel.CustWeight = ""

                            lvShippingLabel.Version = strVersion

                            ' Set to 2 here, while GetFullLabelByRef sets 0.
                            lvShippingLabel.NoOfLabels = 2

                            lvShippingLabelCollection.Add(lvShippingLabel)
                        Next
                    Next
                    Debug.Print(Date.Now.ToString & " Record # " & intidx.ToString)

                Next

                ' Update Total Labels
                Dim lvSerialNo As String = "ZZZZZ"
                ' The starting serial "ZZZZZ" cannot equal a real serial, which always ends in
                ' digits from line_no + 100, so the first label examined always starts a new
                ' group.
                Dim lvTotalLabels As Long = 0
                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Update Totals"

                ' Walking backwards means the first label met for each serial has that group's
                ' highest LabelNo, because labels of one serial are contiguous and numbered
                ' upwards. That number is copied to every earlier label with the same serial, so
                ' labels 1-8 of "51234103" all get LabelTotal 8.
                For intidx As Integer = lvShippingLabelCollection.Count - 1 To 0 Step -1
                    If lvSerialNo <> lvShippingLabelCollection.Item(intidx).SerialNo Then
                        lvSerialNo = lvShippingLabelCollection.Item(intidx).SerialNo
                        lvTotalLabels = lvShippingLabelCollection.Item(intidx).LabelNo
                    End If
                    lvShippingLabelCollection.Item(intidx).LabelTotal = lvTotalLabels
                Next

                ' Labels are attached only after the totals pass, so callers never see a
                ' LabelTotal of 0 on success.
                lvShippingLabelResponse.ShippingLabels = lvShippingLabelCollection
                Return lvShippingLabelResponse

            Catch ex As SqlClient.SqlException

                ' Each SQL error's number and message are appended to the current stage code and
                ' description, so an error during the label build reads like "000/" followed by
                ' the error number; the state and last SQL text go to FailedRecommendation.
                For Each SQLErr As SqlClient.SqlError In ex.Errors
                    lvShippingLabelResponse.DBResponse.ResponseCode = lvShippingLabelResponse.DBResponse.ResponseCode & "/" & SQLErr.Number
                    lvShippingLabelResponse.DBResponse.ResponseDescription = lvShippingLabelResponse.DBResponse.ResponseDescription & "/" & SQLErr.Message
                    lvShippingLabelResponse.DBResponse.FailedRecommendation = lvShippingLabelResponse.DBResponse.FailedRecommendation & SQLErr.State & " / " & lvstring
                Next SQLErr

                Return lvShippingLabelResponse

            Catch ex As Exception

                ' Any other failure replaces the stage code with "-1" and puts the exception text
                ' and last SQL statement in the description.
                lvShippingLabelResponse.DBResponse.ResponseCode = "-1"
                lvShippingLabelResponse.DBResponse.ResponseDescription = ex.ToString & " / " & lvstring
                Return lvShippingLabelResponse
            Finally
                ' Covers every return in the Try, including the early "100", "600" and "601"
                ' exits.
                If Not IsNothing(lvconnection) Then
                    If lvconnection.State <> ConnectionState.Closed Then
                        lvconnection.Close()
                    End If
                    lvconnection.Dispose()
                End If

            End Try

            Return Nothing

        End Function


        ''' <summary>
        ''' Builds complete labels for a shipment using the same query, login rules, label expansion
        ''' and totals pass as GetByRef, but keeps products sorting at or after 'X'. Each label
        ''' additionally gets component details through cDAL, the invoice delivery address, customer
        ''' SKU data and a care-label type, so every label costs several extra database round trips.
        ''' </summary>
        Public Function GetFullLabelByRef(ByVal lvShippingLabelRequest As ShippLabelRequest) As ShippLabelResponse Implements IShippingLabel.GetFullLabelByRef
            Dim lvconnection As SqlClient.SqlConnection
            Dim lvShippingLabel As DataTypes.ShippingLabel = Nothing
            Dim lvShippingLabelCollection As DataTypes.ShippingLabelCollection
            Dim lvShippingLabelResponse As New ShippLabelResponse
            lvShippingLabelCollection = New DataTypes.ShippingLabelCollection()
            Dim lvstring As String = ""
            lvShippingLabelResponse.DBResponse = New DataTypes.DBResponse

            'Set Collection to Nothing - inc for empty records
            lvShippingLabelResponse.ShippingLabels = Nothing
            lvconnection = Nothing

            Try

                Dim strVersion As String
                Dim strConnection As String

                strVersion = "2.00"
                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Get Shipping Info"

                strConnection = ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString

                lvconnection = New SqlClient.SqlConnection(strConnection)

                ' Matches the GetByRef query except that there is no upper bound on
                ' polineitems.product, so every product line on the shipment is included.
                lvstring = "SELECT polineitems.*, isupplier.supp_description, oproduct.description, oproduct.alpha_lookup, " & _
                           " ibill.raw_material,  ibill.qty_required, shp_shipments.supplier_pi, shp_shipments.credtr, ibill.this_id " & _
                           " FROM oproduct, isupplier, shp_shipments, polineitems " & _
                           " left join ibill on (polineitems.product = ibill.product and ibill.raw_material < 'Z') " & _
                           " WHERE polineitems.shipping_ref = shp_shipments.shipping_ref and " & _
                           " polineitems.extra_desc1 = isupplier.supp_code and " & _
                           " polineitems.product = oproduct.product and " & _
                           " polineitems.shipping_ref = @ShippingRef order by line_no, ibill.this_id"

                Debug.Print(lvstring)

                Dim lvcommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(lvstring, lvconnection)
                lvcommand.Parameters.AddWithValue("@ShippingRef", If(lvShippingLabelRequest.ShippingRef, ""))
                Dim lvadapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(lvcommand)
                Dim lvds As DataSet = New DataSet

                ' No time limit applies to the main query, as in GetByRef.
                lvcommand.CommandTimeout = 0

                Debug.Print(lvstring)

                Debug.Print(Date.Now.ToString & " Start")
                lvadapter.Fill(lvds, "polineitems")
                Debug.Print(Date.Now.ToString & " End")

                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Dataset Fill"

                lvadapter.Dispose()
                lvcommand.Dispose()

                Dim cnt As Short

                cnt = 0

                Dim lvCount As Long
                Dim lvLineNo As Long

                lvCount = 0
                lvLineNo = 0
                ' An empty result returns "100" before any login check, as in GetByRef.
                If lvds.Tables(0).Rows.Count = 0 Then
                    lvShippingLabelResponse.DBResponse.ResponseCode = "100"
                    lvShippingLabelResponse.DBResponse.ResponseDescription = "Not Found"
                    lvShippingLabelResponse.ShippingLabels = Nothing
                    Return lvShippingLabelResponse
                End If

                lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                lvShippingLabelResponse.ShippingLabels = Nothing

                ' Same access rules as GetByRef: the master login name needs only its password,
                ' and other logins must match the shipment's credtr code.
                If lvShippingLabelRequest.LoginToken.Login = "CYLATIA" Then
                    If lvShippingLabelRequest.LoginToken.Password <> "<MASTER_PASSWORD>" Then
                        lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                        lvShippingLabelResponse.DBResponse.ResponseDescription = "Master Login Problem"
                        lvShippingLabelResponse.ShippingLabels = Nothing
                        Return lvShippingLabelResponse
                    End If
                Else

                    lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                    lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                    lvShippingLabelResponse.ShippingLabels = Nothing

                    ' credtr comes from the first row and is trimmed before comparison.
                    If Trim(lvds.Tables(0).Rows(0)("credtr").ToString) = "1SUP" Then
                        If lvShippingLabelRequest.LoginToken.Login <> "SUPPLIERA" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                        If lvShippingLabelRequest.LoginToken.Password <> "<SUPPLIERA_PASSWORD>" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                    End If
                    If Trim(lvds.Tables(0).Rows(0)("credtr").ToString) = "1PRE" Then
                        If lvShippingLabelRequest.LoginToken.Login <> "SUPPLIERB" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                        If lvShippingLabelRequest.LoginToken.Password <> "<SUPPLIERB_PASSWORD>" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                    End If
                    If Trim(lvds.Tables(0).Rows(0)("credtr").ToString) = "1LAZY" Then
                        If lvShippingLabelRequest.LoginToken.Login <> "SUPPLIERC" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                        If lvShippingLabelRequest.LoginToken.Password <> "<SUPPLIERC_PASSWORD>" Then
                            lvShippingLabelResponse.DBResponse.ResponseCode = "600"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Login Problem"
                            lvShippingLabelResponse.ShippingLabels = Nothing
                            Return lvShippingLabelResponse
                        End If
                    End If
                    ' Unrecognised credtr codes return "601".
                    If Trim(lvds.Tables(0).Rows(0)("credtr").ToString) <> "1SUP" And Trim(lvds.Tables(0).Rows(0)("credtr").ToString) <> "1PRE" And Trim(lvds.Tables(0).Rows(0)("credtr").ToString) <> "1LAZY" Then
                        lvShippingLabelResponse.DBResponse.ResponseCode = "601"
                        lvShippingLabelResponse.DBResponse.ResponseDescription = "Invalid Reference / Login Problem"
                        lvShippingLabelResponse.ShippingLabels = Nothing
                        Return lvShippingLabelResponse
                    End If

                End If

                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Build Labels"

                For intidx As Integer = 0 To lvds.Tables("polineitems").Rows.Count - 1
                    ' Counters reset per order line, relying on the ORDER BY line_no in the main
                    ' query.
                    If lvLineNo <> CLng(lvds.Tables("polineitems").Rows(intidx).Item("line_no")) Then
                        cnt = 0
                        lvCount = 0
                        lvLineNo = CLng(lvds.Tables("polineitems").Rows(intidx).Item("line_no"))
                    End If


                    ' One pass per unit supplied, and below that one label per required component,
                    ' with null qty_required taken as 1.
                    For i = 1 To CInt(lvds.Tables("polineitems").Rows(intidx).Item("qty_supplied"))
                        If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("qty_required")) Then
                            lvds.Tables("polineitems").Rows(intidx).Item("qty_required") = 1
                        End If
                        For j = 1 To CShort(lvds.Tables("polineitems").Rows(intidx).Item("qty_required"))
                            cnt = cnt + 1

                            lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Main Label Loop"
                            lvShippingLabel = New DataTypes.ShippingLabel

                            lvShippingLabel.BatchNo = lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref").ToString
                            ' The serial is shipping_ref followed by line_no + 100, shared by
                            ' every label of the line and used to group them for totals.
                            lvShippingLabel.SerialNo = lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref").ToString & CInt(lvds.Tables("polineitems").Rows(intidx).Item("line_no")) + 100

                            lvShippingLabel.SuppMakeRef = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc5").ToString

                            If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("raw_material")) Then
                                lvShippingLabel.Model = lvds.Tables("polineitems").Rows(intidx).Item("description").ToString
                            Else
                                ' With a component, Model is that component's own product
                                ' description from oproduct. Single quotes in the code are doubled
                                ' so the value stays inside the quoted literal of the Dlookup
                                ' criteria.
                                lvShippingLabel.Model = cDAL.Dlookup(New ConfigSettings(DataProviderType.Sql, strConnection), "description", "oproduct", "product = '" & Replace(lvds.Tables("polineitems").Rows(intidx).Item("raw_material").ToString, "'", "''") & "'")
                            End If
                            lvShippingLabel.Style = lvds.Tables("polineitems").Rows(intidx).Item("alpha_lookup").ToString
                            lvShippingLabel.Cover = lvds.Tables("polineitems").Rows(intidx).Item("notes").ToString

                            ' The barcode is the serial plus the three-digit label counter.
                            lvShippingLabel.BarCode = lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref").ToString & CInt(lvds.Tables("polineitems").Rows(intidx).Item("line_no")) + 100 & Format(cnt, "000")

                            If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("raw_material")) Then
                                lvShippingLabel.Code = lvds.Tables("polineitems").Rows(intidx).Item("product").ToString
                            Else
                                ' The component code, when present, becomes the label's Code,
                                ' which also keys the SKU lookup below.
                                lvShippingLabel.Code = lvds.Tables("polineitems").Rows(intidx).Item("raw_material").ToString
                            End If
                            lvShippingLabel.LabelNo = cnt
                            lvShippingLabel.LabelTotal = 0


                            If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("raw_material")) Then
                                lvShippingLabel.Product = ""
                                lvShippingLabel.ProductCode = ""
                            Else
                                lvShippingLabel.Product = lvds.Tables("polineitems").Rows(intidx).Item("description").ToString
                                lvShippingLabel.ProductCode = lvds.Tables("polineitems").Rows(intidx).Item("product").ToString
                            End If


                            If IsDBNull(lvds.Tables("polineitems").Rows(intidx).Item("raw_material")) Then
                                lvShippingLabel.SuppItemCode = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc1").ToString
                                lvShippingLabel.SuppItem = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc2").ToString
                                lvShippingLabel.SuppProductCode = ""
                                lvShippingLabel.SuppProduct = ""
                            Else
                                ' With a component, the supplier code and description come from
                                ' isupplier rows for the component's product, while the line's own
                                ' supplier columns move to the SuppProduct fields.
                                lvShippingLabel.SuppItemCode = cDAL.Dlookup(New ConfigSettings(DataProviderType.Sql, strConnection), "supp_code", "isupplier", "product = '" & Replace(lvds.Tables("polineitems").Rows(intidx).Item("raw_material").ToString, "'", "''") & "'")
                                lvShippingLabel.SuppItem = cDAL.Dlookup(New ConfigSettings(DataProviderType.Sql, strConnection), "supp_description", "isupplier", "product = '" & Replace(lvds.Tables("polineitems").Rows(intidx).Item("raw_material").ToString, "'", "''") & "'")

                                lvShippingLabel.SuppProductCode = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc1").ToString
                                lvShippingLabel.SuppProduct = lvds.Tables("polineitems").Rows(intidx).Item("extra_desc2").ToString
                            End If

                            lvShippingLabel.SuppCover = lvds.Tables("polineitems").Rows(intidx).Item("notes").ToString
                            lvShippingLabel.SuppCustRef = lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref").ToString
                            lvShippingLabel.SuppRef = lvds.Tables("polineitems").Rows(intidx).Item("supplier_pi").ToString

                            ' Only a numeric our_ref triggers an address lookup; otherwise all
                            ' address fields, InvoiceNo included, are blank, unlike GetByRef,
                            ' which copies our_ref into InvoiceNo.
                            If IsNumeric(lvds.Tables("polineitems").Rows(intidx).Item("our_ref")) Then
                                ' Unlike GetCustSoldInfoByRef, this query always uses dpost and
                                ' joins it with a LEFT JOIN, so a debtor whose postcode has no
                                ' dpost match still returns a row, with a null town.
                                lvstring = "select oinvoices.debtor, oinvoices.reference, account, note1, debtors.postcode, dpost.town " & _
                                           "from oinvoices, onotes, " & _
                                           " debtors left join dpost on debtors.postcode = dpost.unique_code " & _
                                           "where " & _
                                           " oinvoices.invoice = onotes.account " & _
                                           "And oinvoices.debtor = debtors.debtor " & _
                                           "and major = 'INVOICE' " & _
                                           "and minor = 'ADDRESS' " & _
                                           "and oinvoices.invoice = @Invoice"

                                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                                lvShippingLabelResponse.DBResponse.ResponseDescription = "Get Sales Order Information"

                                Dim lvcommand1 As SqlClient.SqlCommand
                                Dim lvdataset1 As DataSet
                                ' Runs once per label, not once per invoice, so labels of the same
                                ' line repeat the same lookup. The shared connection is closed
                                ' here, so Fill opens and closes it on each call.
                                lvcommand1 = New SqlClient.SqlCommand(lvstring, lvconnection)
                                lvcommand1.Parameters.AddWithValue("@Invoice", lvds.Tables("polineitems").Rows(intidx).Item("our_ref").ToString)

                                Dim lvadapter1 As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(lvcommand1)
                                lvdataset1 = New DataSet
                                Debug.Print(lvstring)
                                Debug.Print(Date.Now.ToString & " Start")
                                lvadapter1.Fill(lvdataset1, "Delivery")
                                Debug.Print(Date.Now.ToString & " End")

                                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                                lvShippingLabelResponse.DBResponse.ResponseDescription = "Filled Sales Order Information"

                                ' Only the first matching row is used, and note1 is split into
                                ' 50-character slices for the name and three address lines.
                                If lvdataset1.Tables(0).Rows.Count > 0 Then
                                    lvShippingLabel.CustName = Left(lvdataset1.Tables(0).Rows(0).Item("note1"), 50)
                                    lvShippingLabel.Address1 = Mid(lvdataset1.Tables(0).Rows(0).Item("note1"), 51, 50)
                                    lvShippingLabel.Address2 = Mid(lvdataset1.Tables(0).Rows(0).Item("note1"), 101, 50)
                                    lvShippingLabel.Address3 = Mid(lvdataset1.Tables(0).Rows(0).Item("note1"), 151, 50)
                                    lvShippingLabel.CustRef = sysFunction.nz(lvdataset1.Tables(0).Rows(0).Item("reference"), "")
                                    ' InvoiceNo is taken from the onotes account column of the
                                    ' matched row.
                                    lvShippingLabel.InvoiceNo = sysFunction.nz(lvdataset1.Tables(0).Rows(0).Item("account"), "")
                                    lvShippingLabel.Area = sysFunction.nz(lvdataset1.Tables(0).Rows(0).Item("town"), "")
                                    lvShippingLabel.PostCode = sysFunction.nz(lvdataset1.Tables(0).Rows(0).Item("postcode"), "")
                                Else
                                    lvShippingLabel.CustName = ""
                                    lvShippingLabel.Address1 = ""
                                    lvShippingLabel.Address2 = ""
                                    lvShippingLabel.Address3 = ""
                                    lvShippingLabel.CustRef = ""
                                    lvShippingLabel.InvoiceNo = ""
                                    lvShippingLabel.Area = ""
                                    lvShippingLabel.PostCode = ""

                                End If
                                lvadapter1.Dispose()
                                lvcommand1.Dispose()
                            Else
                                lvShippingLabel.CustName = ""
                                lvShippingLabel.Address1 = ""
                                lvShippingLabel.Address2 = ""
                                lvShippingLabel.Address3 = ""
                                lvShippingLabel.CustRef = ""
                                lvShippingLabel.InvoiceNo = ""
                                lvShippingLabel.Area = ""
                                lvShippingLabel.PostCode = ""
                            End If

                            lvShippingLabel.Version = strVersion

                            If Left(lvds.Tables("polineitems").Rows(intidx).Item("shipping_ref"), 1) = "5" Then
                                lvShippingLabel.Brand = "Harbor"
                            Else
                                lvShippingLabel.Brand = "Summit"
                            End If

                            ' Lookup SKU codes
                            lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "SKU Info"

                            ' lvstring now holds this statement, so errors from here on report the
                            ' SKU query rather than the address query.
                            lvstring = "select * from isku where product = @Product and cover = @Cover"

                            Dim lvcommand2 As SqlClient.SqlCommand = New SqlClient.SqlCommand(lvstring, lvconnection)
                            ' The SKU row is keyed on the label's trimmed Code and Cover, so a
                            ' component label is matched on the component code, not the line's
                            ' product.
                            lvcommand2.Parameters.AddWithValue("@Product", sysFunction.nz(lvShippingLabel.Code, "").Trim)
                            lvcommand2.Parameters.AddWithValue("@Cover", sysFunction.nz(lvShippingLabel.Cover, "").Trim)
                            Dim lvadapter2 As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(lvcommand2)
                            Dim lvdsSKU As DataSet = New DataSet

                            Debug.Print(lvstring)

                            Debug.Print(Date.Now.ToString & " Start")
                            lvadapter2.Fill(lvdsSKU, "CustSKU")
                            Debug.Print(Date.Now.ToString & " End")
                            ' Only the first SKU row is used; a match also replaces the brand
                            ' chosen from the shipping_ref with a fixed brand name.
                            If lvdsSKU.Tables(0).Rows.Count > 0 Then
                                lvShippingLabel.CustDescription = lvdsSKU.Tables(0).Rows(0).Item("cust_description")
                                lvShippingLabel.CustCover = lvdsSKU.Tables(0).Rows(0).Item("cust_cover")
                                lvShippingLabel.CustRange = lvdsSKU.Tables(0).Rows(0).Item("cust_range")
                                lvShippingLabel.CustSKU = lvdsSKU.Tables(0).Rows(0).Item("sku")
                                lvShippingLabel.CustBarCode = lvdsSKU.Tables(0).Rows(0).Item("barcode")
                                lvShippingLabel.CustDimensions = lvdsSKU.Tables(0).Rows(0).Item("dimensions")
                                lvShippingLabel.CustVolume = lvdsSKU.Tables(0).Rows(0).Item("volume")
                                lvShippingLabel.CustWeight = lvdsSKU.Tables(0).Rows(0).Item("weight")
                                lvShippingLabel.Brand = "MERIDIAN"
                            Else
                                ' Without a SKU match the customer fields are blank and the brand
                                ' chosen from shipping_ref stays.
                                lvShippingLabel.CustDescription = ""
                                lvShippingLabel.CustCover = ""
                                lvShippingLabel.CustCover = ""
                                lvShippingLabel.CustRange = ""
                                lvShippingLabel.CustSKU = ""
                                lvShippingLabel.CustBarCode = ""
                                lvShippingLabel.CustDimensions = ""
                                lvShippingLabel.CustVolume = ""
                                lvShippingLabel.CustWeight = ""
                            End If
                            lvadapter2.Dispose()
                            lvcommand2.Dispose()



                            lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                            lvShippingLabelResponse.DBResponse.ResponseDescription = "Fabric Care"

                            Dim lcGuide As String

                            Debug.Print("Get Fabric - " & Trim(lvds.Tables("polineitems").Rows(intidx).Item("notes").ToString))
                            Debug.Print(Date.Now.ToString & " Start")
                            ' Finds an oproduct whose description starts with the trimmed notes
                            ' text, using LIKE with a trailing %. With notes "Velvet", a product
                            ' described as "Velvet Blue" matches.
                            lcGuide = cDAL.Dlookup(New ConfigSettings(DataProviderType.Sql, strConnection), "product", "oproduct", "description like '" & Replace(Trim(lvds.Tables("polineitems").Rows(intidx).Item("notes").ToString), "'", "''") & "%'")

                            Debug.Print(Date.Now.ToString & " End")
                            ' Only a product code longer than two characters that starts with "ZY"
                            ' gives type "999"; "ZY100" gives "999", while a bare "ZY" or any
                            ' other code gives "Leather".
                            If lcGuide.Length > 2 Then
                                If Left(lcGuide, 2) = "ZY" Then
                                    lvShippingLabel.LabelType = "999"
                                Else
                                    lvShippingLabel.LabelType = "Leather"
                                End If
                            Else
                                lvShippingLabel.LabelType = "Leather"
                            End If
                            'Set Fibre Content
                            lvShippingLabel.PileFibreContent = "PILE:  Composition 1 50%"
                            ' The fibre content lines are fixed text, identical on every label.
                            lvShippingLabel.FibreContent = "       Composition 2 50%"
                            lvShippingLabel.BaseFibreContent = "BASE:  Base 1 50%"

                            ' Set to 0 here, while GetByRef sets 2.
                            lvShippingLabel.NoOfLabels = 0

                            lvShippingLabel.Version = strVersion

                            ' Each label is added once all its lookups have finished, so an error
                            ' partway through leaves the collection unattached and ShippingLabels
                            ' stays Nothing.
                            lvShippingLabelCollection.Add(lvShippingLabel)

                        Next
                    Next
                Next

                ' Update Total Labels
                Dim lvSerialNo As String = "ZZZZZ"
                ' Same sentinel as GetByRef; real serials end in digits and can never equal it.
                Dim lvTotalLabels As Long = 0
                lvShippingLabelResponse.DBResponse.ResponseCode = "000"
                lvShippingLabelResponse.DBResponse.ResponseDescription = "Update Totals"

                ' The backward pass copies each serial group's highest LabelNo into LabelTotal for
                ' every label in that group.
                For intidx As Integer = lvShippingLabelCollection.Count - 1 To 0 Step -1
                    If lvSerialNo <> lvShippingLabelCollection.Item(intidx).SerialNo Then
                        lvSerialNo = lvShippingLabelCollection.Item(intidx).SerialNo
                        lvTotalLabels = lvShippingLabelCollection.Item(intidx).LabelNo
                    End If
                    lvShippingLabelCollection.Item(intidx).LabelTotal = lvTotalLabels
                Next


                lvShippingLabelResponse.ShippingLabels = lvShippingLabelCollection
                Return lvShippingLabelResponse

            Catch ex As SqlClient.SqlException

                ' SQL errors are appended to the current stage code and description, so a failure
                ' during a per-label lookup shows the last stage reached and, through lvstring,
                ' the last SQL statement built.
                For Each SQLErr As SqlClient.SqlError In ex.Errors
                    lvShippingLabelResponse.DBResponse.ResponseCode = lvShippingLabelResponse.DBResponse.ResponseCode & "/" & SQLErr.Number
                    lvShippingLabelResponse.DBResponse.ResponseDescription = lvShippingLabelResponse.DBResponse.ResponseDescription & "/" & SQLErr.Message
                    lvShippingLabelResponse.DBResponse.FailedRecommendation = lvShippingLabelResponse.DBResponse.FailedRecommendation & SQLErr.State & " / " & lvstring
                Next SQLErr

                Return lvShippingLabelResponse

            Catch ex As Exception

                ' Any other failure, including errors raised inside the cDAL lookups, is reported
                ' as "-1" with the exception text and last SQL statement.
                lvShippingLabelResponse.DBResponse.ResponseCode = "-1"
                lvShippingLabelResponse.DBResponse.ResponseDescription = ex.ToString & " / " & lvstring
                Return lvShippingLabelResponse
            Finally
                ' The connection is closed if still open and then disposed on every exit from the
                ' Try.
                If Not IsNothing(lvconnection) Then
                    If lvconnection.State <> ConnectionState.Closed Then
                        lvconnection.Close()
                    End If
                    lvconnection.Dispose()
                End If

            End Try


            Return Nothing

        End Function
        ''' <summary>
        ''' Public, but neither part of IShippingLabel nor marked as a web method, and it has no
        ''' body.
        ''' </summary>
        Public Sub Test_Data()

        End Sub

    End Class

End Namespace
