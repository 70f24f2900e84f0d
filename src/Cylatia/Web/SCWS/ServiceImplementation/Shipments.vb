Imports Microsoft.VisualBasic
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports Cylatia.SystemBase

Imports IBM.Data.Informix
Imports System.Data
Imports System.IO.MemoryStream
Imports System.Configuration
Namespace Cylatia.Web.SCWS.ServiceImplementation
    <WebService(Namespace:="http://Cylatia.Web.SCWS.DataTypes/2007/02", Name:="Shipments")> _
    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Class Shipments
        Implements ServiceContracts.IShipments

        ''' <summary>
        ''' Each instance holds its own login checker, and every request method calls it on the
        ''' request's LoginToken before touching the database.
        ''' </summary>
        Private cLoginCheck As New CheckLogin

#Region " IShipments Members "

        ''' <summary>
        ''' Looks up shipments by one shipping reference in shp_shipments and maps every matching
        ''' row into a DataTypes.Shipment inside a ShipmentResponse; an unknown reference gives an
        ''' empty collection rather than an error.
        ''' </summary>
        Public Function GetOne(ByVal GetOneRequest As ServiceContracts.ShipmentRequest) As ServiceContracts.ShipmentResponse Implements ServiceContracts.IShipments.GetOne
            ' A failed token check throws SecurityException before any connection is built, so
            ' callers get a fault instead of an empty response.
            If cLoginCheck.RemoteLabelSvcCheck(GetOneRequest.LoginToken) = False Then
                Throw New System.Security.SecurityException("Login/Password Invalid")
            End If

            Dim returnService As New ServiceContracts.ShipmentResponse
            Dim shipment As DataTypes.Shipment = Nothing
            Dim shipmentCnt As DataTypes.ShipmentCollection = New DataTypes.ShipmentCollection

            Try
                ' The "DefaultIFX" entry must exist in the configuration connection strings, or
                ' the lookup fails inside the Try and the exception is rethrown.
                Dim strConnection As String = ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
                Dim sSQL As String
                Dim ds As DataSet
                Dim row As Integer
                Dim ifxSQLConnection As IfxConnection = New IfxConnection(strConnection)

                sSQL = "SELECT shipping_ref, shipment_date, shipment_status, freight_fwd, eta_port, vessel " & _
                                " FROM shp_shipments " & _
                                " WHERE shipping_ref = ?"

                Dim ifxCommand As New IfxCommand(sSQL, ifxSQLConnection)
                ' A Nothing reference is sent as an empty string, so the query runs and simply
                ' matches no rows instead of binding a null.
                ifxCommand.Parameters.Add(New IfxParameter("shipping_ref", If(GetOneRequest.ShippingRef, "")))
                ' Debug.Print calls only run in debug builds, so these timing and row-count traces
                ' cost nothing in release.
                Debug.Print(sSQL)
                Debug.Print(Date.Now.ToString & " Start")
                Dim ifxDataAdapter As New IfxDataAdapter(ifxCommand)
                ds = New DataSet
                ' A CommandTimeout of 0 means the query may run without any time limit.
                ifxCommand.CommandTimeout = 0
                ' The connection is never opened here; the data adapter's Fill opens a closed
                ' connection itself and closes it again when done. The table name is only a label,
                ' since the code reads it back as Tables.Item(0), the only table in this fresh
                ' DataSet.
                ifxDataAdapter.Fill(ds, "Product")
                Debug.Print(Date.Now.ToString & " end - " & ds.Tables.Item(0).Rows.Count.ToString)
                If ds.Tables.Item(0).Rows.Count > 0 Then
                    Debug.Print(ds.Tables.Item(0).Rows(0).ToString)
                End If


                ' With zero rows the loop body never runs and the response carries an empty,
                ' non-null collection.
                For row = 0 To ds.Tables.Item(0).Rows.Count - 1
                    shipment = New DataTypes.Shipment
                    shipment.ShippingRef = nz(ds.Tables.Item(0).Rows(row).Item("shipping_ref"), "")
                    ' A null date becomes an empty string; otherwise the value goes through CDate
                    ' and CStr, so its text form follows the server's current culture settings.
                    shipment.ShipmentDate = If(IsDBNull(ds.Tables.Item(0).Rows(row).Item("shipment_date")), "", CStr(CDate(ds.Tables.Item(0).Rows(row).Item("shipment_date"))))
                    shipment.ShipmentStatus = nz(ds.Tables.Item(0).Rows(row).Item("shipment_status"), "")
                    shipment.FreightFwdr = nz(ds.Tables.Item(0).Rows(row).Item("freight_fwd"), "")
                    shipment.Destination = nz(ds.Tables.Item(0).Rows(row).Item("eta_port"), "")
                    shipment.Vessel = nz(ds.Tables.Item(0).Rows(row).Item("vessel"), "")
                    ' No voyage column is selected, so Voyage is always returned empty.
                    shipment.Voyage = ""

                    shipmentCnt.Add(shipment)

                Next row

                ' Disposal happens only on the normal path; both Catch blocks just trace and
                ' rethrow the original exception.
                ifxDataAdapter.Dispose()
                ifxCommand.Dispose()
                ifxSQLConnection.Close()


                returnService.ShipmentCollection = shipmentCnt
                Return returnService

            Catch ex As IfxException
                Debug.Print(ex.ToString())
                Throw
            Catch ex As Exception
                Debug.Print(ex.ToString())
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Lists the shipments for one creditor whose status sorts below '7', building the same
        ''' response shape as GetOne.
        ''' </summary>
        Public Function GetActive(ByVal GetActiveRequest As ServiceContracts.ShipmentRequest) As ServiceContracts.ShipmentResponse Implements ServiceContracts.IShipments.GetActive
            If cLoginCheck.RemoteLabelSvcCheck(GetActiveRequest.LoginToken) = False Then
                Throw New System.Security.SecurityException("Login/Password Invalid")
            End If

            Dim returnService As New ServiceContracts.ShipmentResponse
            Dim shipment As DataTypes.Shipment = Nothing
            Dim shipmentCnt As DataTypes.ShipmentCollection = New DataTypes.ShipmentCollection

            Try
                Dim strConnection As String = ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
                Dim sSQL, sAgent As String
                Dim ds As DataSet
                Dim row As Integer
                Dim ifxSQLConnection As IfxConnection = New IfxConnection(strConnection)

                ' Maps the request's Credtr name to an agent code used in the query.
                ' LAZBOYTHAILAND and CYLATIA share the same code, and any other value, including
                ' Nothing, gets "ZZZZ". Only these fixed literals are ever placed in the SQL text,
                ' never the request value itself.
                Select Case GetActiveRequest.Credtr
                    Case "LAZBOYTHAILAND"
                        sAgent = "1LAZY"
                    Case "PREMIER"
                        sAgent = "1PRE"
                    Case "SUPERB"
                        sAgent = "1SUP"
                    Case "CYLATIA"
                        sAgent = "1LAZY"
                    Case Else
                        sAgent = "ZZZZ"

                End Select


                ' The status test compares text, not numbers. For example '3' < '7' is true, while
                ' '7' and '9' are excluded.
                sSQL = "SELECT shipping_ref, shipment_date, shipment_status, freight_fwd, eta_port, vessel  " & _
                                " FROM shp_shipments " & _
                                " WHERE credtr = '" & sAgent & "' " & _
                                "  AND shipment_status < '7'"

                Dim ifxCommand As New IfxCommand(sSQL, ifxSQLConnection)
                Debug.Print(sSQL)
                Debug.Print(Date.Now.ToString & " Start")
                Dim ifxDataAdapter As New IfxDataAdapter(ifxCommand)
                ds = New DataSet
                ifxCommand.CommandTimeout = 0
                ' As in GetOne, Fill opens and closes the connection, and Tables.Item(0) is the
                ' table just filled.
                ifxDataAdapter.Fill(ds, "Product")
                Debug.Print(Date.Now.ToString & " end - " & ds.Tables.Item(0).Rows.Count.ToString)
                If ds.Tables.Item(0).Rows.Count > 0 Then
                    Debug.Print(ds.Tables.Item(0).Rows(0).ToString)
                End If


                ' Each row is mapped field for field exactly as in GetOne, so a change to the
                ' Shipment mapping has to be made in both places.
                For row = 0 To ds.Tables.Item(0).Rows.Count - 1
                    shipment = New DataTypes.Shipment
                    shipment.ShippingRef = nz(ds.Tables.Item(0).Rows(row).Item("shipping_ref"), "")
                    shipment.ShipmentDate = If(IsDBNull(ds.Tables.Item(0).Rows(row).Item("shipment_date")), "", CStr(CDate(ds.Tables.Item(0).Rows(row).Item("shipment_date"))))
                    shipment.ShipmentStatus = nz(ds.Tables.Item(0).Rows(row).Item("shipment_status"), "")
                    shipment.FreightFwdr = nz(ds.Tables.Item(0).Rows(row).Item("freight_fwd"), "")
                    shipment.Destination = nz(ds.Tables.Item(0).Rows(row).Item("eta_port"), "")
                    shipment.Vessel = nz(ds.Tables.Item(0).Rows(row).Item("vessel"), "")
                    shipment.Voyage = ""

                    shipmentCnt.Add(shipment)

                Next row

                ifxDataAdapter.Dispose()
                ifxCommand.Dispose()
                ifxSQLConnection.Close()


                returnService.ShipmentCollection = shipmentCnt
                Return returnService

            Catch ex As IfxException
                Debug.Print(ex.ToString())
                Throw
            Catch ex As Exception
                Debug.Print(ex.ToString())
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Exposed as a web method directly rather than through IShipments. It inserts one row into
        ''' root.shp_status_log and reports the outcome in a DBResponse instead of throwing, unless
        ''' the exception handler asks for a rethrow.
        ''' </summary>
        <WebMethod()> _
        Public Function AddStatusLog(ByVal AddStatusLogRequest As ServiceContracts.ShipmentRequest) As DataTypes.DBResponse
            If cLoginCheck.RemoteLabelSvcCheck(AddStatusLogRequest.LoginToken) = False Then
                Throw New System.Security.SecurityException("Login/Password Invalid")
            End If


            Dim responseStatus As New Cylatia.Web.SCWS.DataTypes.DBResponse()
            ' These values are what the caller sees if a failure leaves the response untouched.
            ' Success overwrites them with "0" and an empty description.
            responseStatus.ResponseCode = "-1"
            responseStatus.ResponseDescription = "Initialisation"

            If cLoginCheck.RemoteLabelSvcCheck(AddStatusLogRequest.LoginToken) = False Then
                Throw New System.Security.SecurityException("Login/Password Invalid")
            End If
            Dim sSQLStatus As String = Nothing
            Dim iResult As Integer
            Dim ifxCommand As IfxCommand
            Dim ifxSQLConnection As IfxConnection = Nothing
            Dim iCounter As Integer

            Try
                Dim strConnection As String = ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
                ifxSQLConnection = New IfxConnection(strConnection)
                ' ExecuteNonQuery needs an open connection, unlike Fill, so it is opened
                ' explicitly here and closed in the Finally block.
                ifxSQLConnection.Open()

                ' The change date and time come from the web server's clock, not the database's.
                ' They are written as MM/dd/yy and as 24-hour HH:mm text straight into the SQL,
                ' and chg_user is always the literal 'label'.
                sSQLStatus = "Insert into root.shp_status_log " &
                             "(this_id, shipping_ref, credtr, old_status, new_status, chg_date, chg_user, chg_time, document) " &
                             "VALUES (0, ?, ?, ?, ?, '" &
                                      Format(Today, "MM/dd/yy") & "', 'label', '" & Format(Now, "HH:mm") & "', ?)"
                ifxCommand = New IfxCommand(sSQLStatus, ifxSQLConnection)
                ' The ? markers are bound by position, so these Add calls must stay in the same
                ' order as the column list: shipping_ref, credtr, old_status, new_status,
                ' document. Any Nothing value is sent as an empty string.
                ifxCommand.Parameters.Add(New IfxParameter("shipping_ref", If(AddStatusLogRequest.ShippingRef, "")))
                ifxCommand.Parameters.Add(New IfxParameter("credtr", If(AddStatusLogRequest.Credtr, "")))
                ifxCommand.Parameters.Add(New IfxParameter("old_status", If(AddStatusLogRequest.OldStatus, "")))
                ifxCommand.Parameters.Add(New IfxParameter("new_status", If(AddStatusLogRequest.NewStatus, "")))
                ifxCommand.Parameters.Add(New IfxParameter("document", If(AddStatusLogRequest.xDocument, "")))
                ' Unlike the lookups above, the insert is limited to 90 seconds.
                ifxCommand.CommandTimeout = 90
                ' The affected row count is stored but not checked, so success means only that no
                ' exception was raised.
                iResult = ifxCommand.ExecuteNonQuery()
                responseStatus.ResponseCode = "0"
                responseStatus.ResponseDescription = ""

            Catch ex As IfxException
                Debug.WriteLine(sSQLStatus & vbCrLf & ex.ToString)
                ' Every provider error is folded into the response. The first sets the code and
                ' description, and later ones are appended after " / " or a line break. For
                ' example, two errors with native codes -1 and -2 give the ResponseCode "-1 / -2".
                For iCounter = 0 To ex.Errors.Count - 1
                    If iCounter > 0 Then
                        responseStatus.ResponseCode = responseStatus.ResponseCode & " / " & CStr(ex.Errors.Item(iCounter).NativeError)
                        responseStatus.ResponseDescription = responseStatus.ResponseDescription & vbCrLf & ex.Errors.Item(iCounter).Message &
                                                        vbCrLf & vbTab & "State:" & ex.Errors.Item(iCounter).SQLState &
                                                        vbCrLf
                    Else
                        responseStatus.ResponseCode = CStr(ex.Errors.Item(iCounter).NativeError)
                        responseStatus.ResponseDescription = ex.Errors.Item(iCounter).Message &
                                                        vbCrLf & vbTab & "State:" & ex.Errors.Item(iCounter).SQLState &
                                                        vbCrLf

                    End If
                Next iCounter
                ' The exception is rethrown only when this handler returns True. Otherwise control
                ' falls through and the filled-in error response is returned.
                If sysBase.HandleException(ex, "Data Policy") = True Then
                    Throw
                End If
            Catch ex As Exception
                Debug.WriteLine(ex.ToString)
                ' The exception's HelpLink is used as the code when it is set; otherwise the code
                ' stays "-1", and the full exception text becomes the description.
                responseStatus.ResponseCode = If(ex.HelpLink, "-1")
                responseStatus.ResponseDescription = ex.ToString
                If sysBase.HandleException(ex, "Global Policy") = True Then
                    Throw
                End If

            Finally
                ' Runs on success, on a handled error and before a rethrow, so the connection
                ' opened above is closed on every path.
                If ifxSQLConnection IsNot Nothing Then
                    ifxSQLConnection.Close()
                End If
            End Try
            Return responseStatus

        End Function

        Public Function Confirm(ByVal ConfirmRequest As ServiceContracts.ShipmentRequest) As DataTypes.DBResponse Implements ServiceContracts.IShipments.Confirm
            If cLoginCheck.RemoteLabelSvcCheck(ConfirmRequest.LoginToken) = False Then
                Throw New System.Security.SecurityException("Login/Password Invalid")
            End If
            Throw New Exception("The method or operation is not implemented.")
        End Function

#End Region

    End Class

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    <WebService([Namespace]:="http://Cylatia.Web.SCWS.ServiceContracts/2007/02", Name:="ShippingEndCustInfo")> _
    Public Class ShippingEndCustInfo
        Implements ServiceContracts.IShippingEndCustInfo

        Private cLoginCheck As New CheckLogin

        ''' <summary>
        ''' Finds the distinct order references on a shipment in polineitems, then for each one
        ''' reads the invoice's debtor, address note and town. It returns one end-customer entry per
        ''' reference. Any exception is caught and reported through DBResponse with code "-1", never
        ''' thrown.
        ''' </summary>
        Public Function GetEndCustByShippingRef(ByVal lvGetByShippingRefRequest As ServiceContracts.ShippingEndCustInfoRequest) As ServiceContracts.ShippingEndCustInfoResponse Implements ServiceContracts.IShippingEndCustInfo.GetEndCustByShippingRef
            If cLoginCheck.RemoteLabelSvcCheck(lvGetByShippingRefRequest.LoginToken) = False Then
                Throw New System.Security.SecurityException("Login/Password Invalid")
            End If
            Dim iData As DataTypes.ShippingEndCustDeliveryInfo = Nothing
            Dim iCollection As DataTypes.ShippingEndCustDeliveryCollection = New DataTypes.ShippingEndCustDeliveryCollection

            Dim iResponse As New ServiceContracts.ShippingEndCustInfoResponse


            Dim sSQL As String = ""
            iResponse.DBResponse = New DataTypes.DBResponse
            ' The collection stays Nothing unless the loop finishes, so a caught exception returns
            ' a response with a null collection and only the error in DBResponse.
            iResponse.ShippingEndCustCollection = Nothing
            Dim ifxSQLConnection As IfxConnection = Nothing

            Dim ifxCommand As IfxCommand
            Dim ifxDataAdapter As IfxDataAdapter

            Dim dsOrderLines As New DataSet
            Dim dsDelivery As New DataSet
            Try
                Dim sVersion As String = "2.00"
                Dim strConnection As String = ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
                Dim row As Integer

                ifxSQLConnection = New IfxConnection(strConnection)

                ' Fill opens and closes the never-opened connection for each query, so the Finally
                ' block only closes it if it is still open.
                sSQL = "select distinct our_ref from polineitems where shipping_ref = ?"

                ifxCommand = New IfxCommand(sSQL, ifxSQLConnection)
                ifxCommand.Parameters.Add(New IfxParameter("shipping_ref", If(lvGetByShippingRefRequest.ShippingRef, "")))
                ifxDataAdapter = New IfxDataAdapter(ifxCommand)
                dsOrderLines = New DataSet
                Debug.Print(sSQL)
                Debug.Print(Date.Now.ToString & " Start")
                ifxDataAdapter.Fill(dsOrderLines, "polineitems")
                ifxDataAdapter.Dispose()


                ' With no matching order lines the loop is skipped, DBResponse is left as freshly
                ' constructed, and an empty collection is returned.
                For row = 0 To dsOrderLines.Tables.Item(0).Rows.Count - 1
                    iData = New DataTypes.ShippingEndCustDeliveryInfo

                    ' Informix OUTER keeps invoices whose debtor postcode has no dpost match, and
                    ' town comes back null for those rows. The invoice must still have an onotes
                    ' row with major 'INVOICE' and minor 'ADDRESS' to be returned.
                    sSQL = "select oinvoices.debtor, oinvoices.reference, account, note1, debtors.postcode, dpost.town " & _
                             "from oinvoices, onotes, debtors, outer dpost " & _
                             "where oinvoices.invoice = onotes.account " & _
                             "And oinvoices.debtor = debtors.debtor " & _
                             "and major = 'INVOICE' and minor = 'ADDRESS' " & _
                             "and oinvoices.invoice = ? " & _
                             "and debtors.postcode = dpost.unique_code"
                    ' These codes are overwritten on every pass, so after a successful loop the
                    ' response shows "000" and "Filled Sales Order Information".
                    iResponse.DBResponse.ResponseCode = "000"
                    iResponse.DBResponse.ResponseDescription = "Get Sales Order Information"
                    ifxCommand = New IfxCommand(sSQL, ifxSQLConnection)
                    ' The order reference is converted with ToString, so it is bound as text
                    ' whatever type the column holds.
                    ifxCommand.Parameters.Add(New IfxParameter("invoice", dsOrderLines.Tables("polineitems").Rows(row).Item("our_ref").ToString))
                    ifxDataAdapter = New IfxDataAdapter(ifxCommand)
                    dsDelivery = New DataSet
                    Debug.Print(sSQL)
                    Debug.Print(Date.Now.ToString & " Start")
                    ifxDataAdapter.Fill(dsDelivery, "Delivery")
                    Debug.Print(Date.Now.ToString & " End")

                    iResponse.DBResponse.ResponseCode = "000"
                    iResponse.DBResponse.ResponseDescription = "Filled Sales Order Information"

                    ' Only the first delivery row is used, even when the join returns several.
                    If dsDelivery.Tables.Item(0).Rows.Count > 0 Then
                        ' The address note is treated as fixed-width text. Characters 0–49 are the
                        ' name, 50–89 are Address1, 100–129 are Address2 and 150–179 are Address3.
                        ' A note shorter than 180 characters, or a null note, throws here and ends
                        ' up in the Catch as a "-1" response.
                        iData.CustName = CStr(dsDelivery.Tables(0).Rows(0).Item("note1")).Substring(0, 50)
                        iData.Address1 = CStr(dsDelivery.Tables(0).Rows(0).Item("note1")).Substring(50, 40)
                        iData.Address2 = CStr(dsDelivery.Tables(0).Rows(0).Item("note1")).Substring(100, 30)
                        iData.Address3 = CStr(dsDelivery.Tables(0).Rows(0).Item("note1")).Substring(150, 30)
                        ' The remaining fields come from separate columns of the same first row,
                        ' not from the note text.
                        iData.CustRef = nz(dsDelivery.Tables(0).Rows(0).Item("reference"), "")
                        iData.InvoiceNo = nz(dsDelivery.Tables(0).Rows(0).Item("account"), "")
                        iData.Area = nz(dsDelivery.Tables(0).Rows(0).Item("town"), "")
                        iData.PostCode = nz(dsDelivery.Tables(0).Rows(0).Item("postcode"), "")

                    Else
                        ' An order reference with no invoice or address match still yields an
                        ' entry, with every field blank.
                        iData.CustName = ""
                        iData.Address1 = ""
                        iData.Address2 = ""
                        iData.Address3 = ""
                        iData.CustRef = ""
                        iData.InvoiceNo = ""
                        iData.Area = ""
                        iData.PostCode = ""

                    End If
                    ifxDataAdapter.Dispose()
                    ifxCommand.Dispose()

                    ' One entry is added per distinct order reference, in the order the first
                    ' query returned them.
                    iCollection.Add(iData)

                Next row

                iResponse.ShippingEndCustCollection = iCollection
                Return iResponse

            Catch ex As Exception
                ' The description carries the full exception text plus the last SQL statement that
                ' was built, which tells which of the two queries was running.
                iResponse.DBResponse.ResponseCode = "-1"
                iResponse.DBResponse.ResponseDescription = ex.ToString & " / " & sSQL
                Return iResponse
            Finally
                ' The connection is closed if still open and then disposed in every case. Commands
                ' and adapters are disposed only on the normal path.
                If Not IsNothing(ifxSQLConnection) Then
                    If Not (ifxSQLConnection.State = ConnectionState.Closed) Then
                        ifxSQLConnection.Close()
                    End If
                    ifxSQLConnection.Dispose()
                End If
            End Try

        End Function
    End Class
End Namespace
