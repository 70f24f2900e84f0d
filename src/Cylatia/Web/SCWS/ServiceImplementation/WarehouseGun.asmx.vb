Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.SystemBase

Imports System.Data.SqlClient

Namespace Cylatia.Web.SCWS.ServiceImplementation
''' <summary>
''' Warehouse handheld operations are exposed as SOAP web methods: serial and barcode lookup,
''' location moves, stock take, truck run loading, container loading and list queries. Each
''' operation takes a WarehouseQueryMessage and returns that same object with ResultCode and
''' ResultMessage set, rather than raising a fault, except where an exception escapes. The methods
''' share the whConn, whCmd and whDataAdapter fields, so the order of calls matters. GetLocalTable
''' creates the adapter's SelectCommand the first time it runs, and many helpers expect whCmd to be
''' bound to the open connection already.
''' </summary>
<WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceImplementation/2009/01", _
 Name:="WarehouseGun")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
Public Class WarehouseGun

    ''' <summary>
    ''' Holds the connection string, read once when the instance is built. Every call to
    ''' initDBConnection makes a new connection from it.
    ''' </summary>
    Dim DATA_SOURCE As String

    ''' <summary>
    ''' Reads the named entry from the configured connection strings. If that entry is missing,
    ''' ConnectionStrings returns Nothing and reading ConnectionString throws, so the service object
    ''' cannot be created.
    ''' </summary>
    Public Sub New()
        DATA_SOURCE = System.Configuration.ConfigurationManager.ConnectionStrings("CylatiaSQL").ConnectionString
    End Sub

    ''' <summary>
    ''' Replaced by every initDBConnection call. The helper methods run their statements on it and
    ''' expect it to be open already; the public operations close it in Finally blocks or just
    ''' before an early return.
    ''' </summary>
    Private whConn As SqlConnection
    ''' <summary>
    ''' A shared command reused by X02ZappedAdd, X02ZapLogAdd, UpdateX02ContLoadLocation and the
    ''' ion_hand helpers. Those helpers change only its text and parameters, so something must first
    ''' have bound it to whConn. Several methods also assign it as the adapter's SelectCommand, and
    ''' after that a text change made through either field affects both.
    ''' </summary>
    Private whCmd As SqlCommand
    ''' <summary>
    ''' SelectCommand is Nothing on a new adapter. GetLocalTable creates it the first time it runs,
    ''' so code that sets whDataAdapter.SelectCommand.CommandText directly must come after such a
    ''' call or after a command has been assigned. Any SqlCommandBuilder attached to this adapter
    ''' builds its INSERT and UPDATE statements from whatever SelectCommand holds when Update runs.
    ''' </summary>
    Private whDataAdapter As New SqlDataAdapter
    ''' <summary>
    ''' Scratch SQL text. Most methods overwrite it, and its value is read only right after it has
    ''' been set.
    ''' </summary>
    Private whSQL As String

    ''' <summary>
    ''' The current year and period, filled from the first iuser_info row by GetIUSERYearAndPeriod.
    ''' Both stay 0 until that call, so every ion_hand query keyed on them must run after it.
    ''' MoveStock does not read these fields; it uses max() subqueries in its SQL instead.
    ''' </summary>
    Private iuser_year_no As Long = 0
    Private iuser_period As Long = 0

    ''' <summary>
    ''' Chooses the lookup by whAction. LOCNCHANGE goes to the location-change lookup and every
    ''' other action goes to the general lookup. Both fill in the message they are given and return
    ''' it.
    ''' </summary>
    <WebMethod(MessageName:="QuerySerial")> _
    <SoapDocumentMethod(Action:="http://Cylatia.Web.SCWS.ServiceImplementation/2009/01/QuerySerial", ParameterStyle:=SoapParameterStyle.Bare)> _
    Public Function QuerySerial(ByVal pWarehouseQueryMessage As WarehouseQueryMessage) As WarehouseQueryMessage
        If pWarehouseQueryMessage.whAction = WarehouseQueryMessage.warehouseAction.LOCNCHANGE Then
            Return QuerySerialForLocnChange(pWarehouseQueryMessage)
        Else
            Return QuerySerialForGeneral(pWarehouseQueryMessage)
        End If
    End Function

    ''' <summary>
    ''' Resolves a scanned value to an ion_hand row for the current year and period, then adds the
    ''' latest invoice and debtor from olineitems, run details from oruns and pre_ship from
    ''' x02_manifest. A value longer than 9 characters that matches an x02_cont_load barcode is
    ''' first replaced by that row's invoice. The method finishes either by listing the barcodes for
    ''' the serial (when no barcode was resolved) or by confirming the scanned barcode.
    ''' </summary>
    Private Function QuerySerialForGeneral(ByVal pWarehouseQueryMessage As WarehouseQueryMessage) As WarehouseQueryMessage
        Dim movedSerial As String = pWarehouseQueryMessage.IOHSerial
        Dim LocalDataSet As New DataSet
        Dim retCRows As Integer

        ' These are the defaults for success. They are replaced on a missing ion_hand row and
        ' again at the end, where the barcode test picks the final code.
        pWarehouseQueryMessage.ResultMessage = "OK"
        pWarehouseQueryMessage.ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYOK

        Dim barcode As String
        Dim return_val As Object

        ' The connection is opened before the Try block. If Open throws, there is nothing to close
        ' and the Finally block never runs.
        Me.initDBConnection()
        Try
            barcode = Left$(movedSerial, 11)

            ' This call must come before the direct whDataAdapter.SelectCommand use below. It goes
            ' through GetLocalTable, which creates the SelectCommand on this fresh adapter, and it
            ' also sets the year and period that the ion_hand query appends.
            GetIUSERYearAndPeriod(LocalDataSet)
            ' Only values longer than 9 characters are tried as barcodes. If one matches, Barcode
            ' keeps the scanned text and movedSerial becomes the row's invoice. For 9 or fewer
            ' characters Barcode is left as the caller sent it, and the value is used as a serial
            ' directly.
            If movedSerial.Length > 9 Then
                whSQL = "select * from x02_cont_load where barcode = @p_serial"
                Me.whDataAdapter.SelectCommand.CommandText = whSQL
                Me.whDataAdapter.SelectCommand.Parameters.Clear()
                Me.whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_serial", movedSerial)
                retCRows = whDataAdapter.Fill(LocalDataSet, "w_cont_load")
                pWarehouseQueryMessage.Barcode = ""
                If retCRows > 0 Then
                    pWarehouseQueryMessage.Barcode = movedSerial
                    movedSerial = LocalDataSet.Tables("w_cont_load").Rows(0)("invoice").ToString
                End If
            End If
            pWarehouseQueryMessage.IOHSerial = movedSerial

            retCRows = 0
            ' The adapter keeps a single SelectCommand for all of these queries, so the parameters
            ' from the barcode lookup are cleared and @p_serial is added again before each fill.
            Me.whDataAdapter.SelectCommand.Parameters.Clear()
            Me.whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_serial", movedSerial)
            whSQL = "select * from ion_hand"
            whSQL &= " where (shipment_serial = @p_serial)"
            ' Year and period are appended as literal digits taken from iuser_info rather than as
            ' parameters. For example, year 5 and period 3 produce " and year_no = 5 and period =
            ' 3".
            whSQL &= " and year_no = " & iuser_year_no.ToString
            whSQL &= " and period = " & iuser_period.ToString
            Me.whDataAdapter.SelectCommand.CommandText = whSQL
            retCRows = whDataAdapter.Fill(LocalDataSet, "w_ion_hand")
            ' If the current year and period have no ion_hand row for this serial, the call ends
            ' with QUERYNOMATCH; the Finally block still closes the connection.
            If retCRows <= 0 Then
                pWarehouseQueryMessage.ResultMessage = "Invalid Item Serial"
                pWarehouseQueryMessage.ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYNOMATCH
                Return pWarehouseQueryMessage
            Else

                pWarehouseQueryMessage.IOHSerial = LocalDataSet.Tables("w_ion_hand").Rows(0)("shipment_serial").ToString
                pWarehouseQueryMessage.IOHGeneralProduct = LocalDataSet.Tables("w_ion_hand").Rows(0)("product").ToString
                pWarehouseQueryMessage.IOHDescription = LocalDataSet.Tables("w_ion_hand").Rows(0)("description").ToString
                ' The allowed styles accept a sign and a decimal point: "-2.00" parses to -2 and
                ' "12" to 12. A nonzero fraction such as "1.5" raises OverflowException and
                ' non-numeric text raises FormatException; both pass up through the rethrow in the
                ' Catch block.
                pWarehouseQueryMessage.IOHQtyOnHand = Long.Parse(sysFunction.nz(LocalDataSet.Tables("w_ion_hand").Rows(0)("qty_on_hand").ToString, "NOTFOUND"), Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingSign)
                pWarehouseQueryMessage.IOHQtyCommitted = Long.Parse(sysFunction.nz(LocalDataSet.Tables("w_ion_hand").Rows(0)("qty_committed").ToString, "NOTFOUND"), Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingSign)
                pWarehouseQueryMessage.IOHLocation = LocalDataSet.Tables("w_ion_hand").Rows(0)("location").ToString

                ' Takes the highest invoice and debtor for the serial across olineitems. The
                ' parameter is the shipment_serial from the ion_hand row just read, not
                ' movedSerial.
                Me.whDataAdapter.SelectCommand.CommandText = "select max(invoice) as w_invoice, max(debtor) as w_debtor from olineitems"
                Me.whDataAdapter.SelectCommand.CommandText &= " where (shipment_serial = @p_serial)"
                Me.whDataAdapter.SelectCommand.Parameters.Clear()
                Me.whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_serial", LocalDataSet.Tables("w_ion_hand").Rows(0)("shipment_serial"))
                retCRows = whDataAdapter.Fill(LocalDataSet, "max_inv_dr")
                If retCRows > 0 Then
                    whDataAdapter.SelectCommand.CommandText = "select carrier from oinvoices where invoice = @p_invoice"
                    whDataAdapter.SelectCommand.Parameters.Clear()
                    whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_invoice", LocalDataSet.Tables("max_inv_dr").Rows(0)("w_invoice"))
                    Dim Xreturn_val As String = sysFunction.nz(whDataAdapter.SelectCommand.ExecuteScalar, "")
                    pWarehouseQueryMessage.Invoice = LocalDataSet.Tables("max_inv_dr").Rows(0)("w_invoice").ToString
                    pWarehouseQueryMessage.Debtor = LocalDataSet.Tables("max_inv_dr").Rows(0)("w_debtor").ToString

                    ' Takes the highest run id and check flag among the oruns rows for the chosen
                    ' invoice, and returns them as RunID and CheckFlag.
                    whSQL = "select max(run_id) as run_id, max(check_flag) as check_flag "
                    whSQL &= " from oruns where invoice = @p_invoice"
                    whDataAdapter.SelectCommand.CommandText = whSQL
                    whDataAdapter.SelectCommand.Parameters.Clear()
                    whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_invoice", pWarehouseQueryMessage.Invoice)
                    retCRows = whDataAdapter.Fill(LocalDataSet, "w_oruns")
                    If retCRows > 0 Then
                        pWarehouseQueryMessage.RunID = LocalDataSet.Tables("w_oruns").Rows(0)("run_id").ToString
                        pWarehouseQueryMessage.CheckFlag = LocalDataSet.Tables("w_oruns").Rows(0)("check_flag").ToString
                    End If
                End If
            End If


            ' pre_ship is looked up with movedSerial as the invoice key. That is the x02_cont_load
            ' invoice when a barcode was recognised, and the scanned value otherwise.
            ' ExecuteScalar returns Nothing when no manifest row exists.
            whSQL = "select pre_ship from x02_manifest where invoice = @p_invoice"
            whDataAdapter.SelectCommand.CommandText = whSQL
            whDataAdapter.SelectCommand.Parameters.Clear()
            whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_invoice", movedSerial)

            return_val = whDataAdapter.SelectCommand.ExecuteScalar()
            Dim X_return_val As String = sysFunction.nz(return_val, "")

            If Not (X_return_val Is Nothing) Then
                pWarehouseQueryMessage.PreShip = X_return_val
            End If

            If pWarehouseQueryMessage.whAction = WarehouseQueryMessage.warehouseAction.LOCNCHANGE Then
                whSQL = "select * from oproduct where product = @p_product"
                whDataAdapter.SelectCommand.Parameters.Clear()
                If pWarehouseQueryMessage.Barcode = "" Then
                    whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_product", LocalDataSet.Tables("w_ion_hand").Rows(0)("product").ToString)
                Else
                    whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_product", LocalDataSet.Tables("w_cont_load").Rows(0)("acode").ToString)
                End If

                Me.whDataAdapter.SelectCommand.CommandText = whSQL
                retCRows = whDataAdapter.Fill(LocalDataSet, "w_product")
                pWarehouseQueryMessage.IOHGeneralProduct = LocalDataSet.Tables("w_product").Rows(0)("product").ToString
                pWarehouseQueryMessage.IOHDescription = LocalDataSet.Tables("w_product").Rows(0)("description").ToString
            End If

            ' An empty Barcode means the scanned value was not resolved as an x02_cont_load
            ' barcode. In that case every barcode recorded against movedSerial is listed so the
            ' handheld can pick one: MULTIPLESERIALS when at least one exists, GENERALFAULT with
            ' GetBarcodesForSerial's message when none do. A recognised barcode ends as QUERYOK.
            If pWarehouseQueryMessage.Barcode = "" Then
                If GetBarcodesForSerial(movedSerial, pWarehouseQueryMessage, whDataAdapter) Then
                    ' returned a single serial needs to be scanned
                    pWarehouseQueryMessage.ResultCode = WarehouseQueryMessage.warehouseResultcodes.MULTIPLESERIALS
                    Me.whConn.Close()
                    Return pWarehouseQueryMessage
                Else
                    pWarehouseQueryMessage.ResultCode = WarehouseQueryMessage.warehouseResultcodes.GENERALFAULT
                    Me.whConn.Close()
                    Return pWarehouseQueryMessage
                End If
            Else
                pWarehouseQueryMessage.ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYOK
            End If

        Catch ex As Exception
            Throw ex
        Finally
            Me.whConn.Close()
        End Try
        Return pWarehouseQueryMessage
    End Function

    ''' <summary>
    ''' Looks up an item before a location change. Values of 10 or more characters go through
    ''' x02_cont_load barcodes, with a fallback through olineitems that rewrites the first six
    ''' characters. Shorter values are handled as serials by counting x02_cont_load and ion_hand
    ''' rows. The item is classed as "L" or "M" from its acode and pack_qty. The last fields are
    ''' filled after the Finally block from the disconnected DataSet, which stays readable once the
    ''' connection is closed.
    ''' </summary>
    Private Function QuerySerialForLocnChange(ByVal pWHQM As WarehouseQueryMessage) As WarehouseQueryMessage

        Dim LocalDataSet As New DataSet
        Dim row_count As Long
        Dim cOBarCode As String
        ' invoice starts as the scanned value, may be rewritten by the fallback, is then replaced
        ' by the x02_cont_load invoice, and is returned as IOHSerial. cOBarCode keeps the original
        ' scan for the reply.
        Dim invoice As String = pWHQM.IOHSerial

        Me.initDBConnection()

        Try
            cOBarCode = invoice
            ' Get iuser_info table into LocalDataSet
            Me.GetIUSERYearAndPeriod(LocalDataSet)
            ' Ten or more characters are treated as a barcode. The reply's IOHSerial is cut to 11
            ' characters, but the lookup below uses the untruncated invoice variable.
            If pWHQM.IOHSerial.Length >= 10 Then
                ' we have a serial, though it may be a new serial to be renamed
                pWHQM.IOHSerial = Left$(pWHQM.IOHSerial, 11)

                ' check if we have a barcode ...
                row_count = Me.GetLocalTable("select * from x02_cont_load where barcode = ?", LocalDataSet, "w_cont_load", invoice)
                If row_count = 0 Then
                    Dim month_year As String
                    ' Fallback: the first six characters are looked up as a shipment_serial in
                    ' olineitems. If the first matching invoice differs, its first six characters
                    ' replace the prefix, so "123456ABCD" with invoice "654321" becomes
                    ' "654321ABCD" and the barcode is tried again. An identical invoice leaves the
                    ' value unchanged, so the retry fails in the same way and ends as BARCODE NOT
                    ' FOUND.
                    month_year = Left(invoice, 6)
                    row_count = Me.GetLocalTable("select distinct invoice from olineitems where shipment_serial = ?", LocalDataSet, "x_new_serial", month_year)
                    If row_count <> 0 Then
                        ' see if serial no has changed
                        Dim new_invoice As String
                        new_invoice = LocalDataSet.Tables("x_new_serial").Rows(0)("invoice").ToString
                        If new_invoice <> month_year Then
                            invoice = Left$(new_invoice, 6) & Mid$(invoice, 7)
                        End If
                        ' now get contload info 
                        row_count = Me.GetLocalTable("select * from x02_cont_load where barcode = ?", LocalDataSet, "w_cont_load", invoice)
                        If row_count = 0 Then
                            ' not found
                            pWHQM.ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYNOMATCH
                            pWHQM.ResultMessage = "BARCODE NOT FOUND"
                            ' A Return inside the Try block still passes through the Finally
                            ' block, which closes the connection.
                            Return pWHQM
                        End If
                    Else
                        ' not found
                        pWHQM.ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYNOMATCH
                        pWHQM.ResultMessage = "BARCODE NOT FOUND"
                        Return pWHQM
                    End If
                End If
                ' we got a hit on a barcode though the serial may not be correct
                invoice = LocalDataSet.Tables("w_cont_load").Rows(0)("invoice").ToString
                Dim num_of_items As Integer
                ' count(*) gives one row, which is parsed as the number of ion_hand rows. With
                ' exactly one, that row is taken directly. Otherwise the product is narrowed to
                ' the barcode's acode. With a count of 0 the narrowed query also finds nothing and
                ' the result is "Item Not Found".
                row_count = Me.GetLocalTable("select count(*) from ion_hand where shipment_serial = ? and year_no = ? and period = ?", LocalDataSet, "w_count", invoice, Me.iuser_year_no, Me.iuser_period)
                num_of_items = Integer.Parse(LocalDataSet.Tables("w_count").Rows(0)(0).ToString, Globalization.NumberStyles.AllowDecimalPoint)
                If num_of_items = 1 Then
                    row_count = Me.GetLocalTable("select * from ion_hand where shipment_serial = ? and year_no = ? and period = ?", LocalDataSet, "w_ion_hand", invoice, Me.iuser_year_no, Me.iuser_period)
                Else
                    row_count = Me.GetLocalTable("select * from ion_hand where shipment_serial = ? and product = ? and year_no = ? and period = ?", LocalDataSet, "w_ion_hand", invoice, LocalDataSet.Tables("w_cont_load").Rows(0)("acode"), Me.iuser_year_no, Me.iuser_period)
                End If
                If row_count = 0 Then
                    ' not on hand or not found
                    pWHQM.ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYNOMATCH
                    pWHQM.ResultMessage = "Item Not Found"
                    Return pWHQM
                End If
                'see if product can be subject to location change
                row_count = Me.GetLocalTable("select * from oproduct where product = ?", LocalDataSet, "w_product", LocalDataSet.Tables("w_cont_load").Rows(0)("acode").ToString)
                ' The comparison is between strings, so an acode that sorts below "B" ("A10", or
                ' any value starting with a digit) together with a pack_qty text of exactly "1"
                ' gives "L"; "B" or "C5" gives "M". Rows(0) assumes an oproduct row exists for the
                ' acode; without one the indexer throws.
                If LocalDataSet.Tables("w_cont_load").Rows(0)("acode").ToString < "B" And LocalDataSet.Tables("w_product").Rows(0)("pack_qty").ToString = "1" Then
                    pWHQM.whItem = "L"
                Else
                    pWHQM.whItem = "M"
                End If
                With pWHQM
                    .IOHItemProduct = LocalDataSet.Tables("w_product").Rows(0)("product").ToString
                    .IOHDescription = LocalDataSet.Tables("w_product").Rows(0)("description").ToString
                    ' Only a decimal point is allowed here, so a negative quantity raises
                    ' FormatException, unlike the general lookup, which also accepts a leading
                    ' sign.
                    .IOHQtyOnHand = Long.Parse(LocalDataSet.Tables("w_ion_hand").Rows(0)("qty_on_hand").ToString, Globalization.NumberStyles.AllowDecimalPoint)
                    .ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYOK
                    .ResultMessage = "OK"
                End With
            Else
                Dim number_of_items As Integer
                ' Short values are handled as invoices. The number of x02_cont_load rows carrying
                ' this invoice decides the path: when it reads as "0" the method falls back to
                ' ion_hand, and otherwise the barcodes are offered as choices.
                row_count = Me.GetLocalTable("select count(*) from x02_cont_load where invoice = ?", LocalDataSet, "w_count", invoice)
                number_of_items = Integer.Parse(LocalDataSet.Tables("w_count").Rows(0)(0).ToString, Globalization.NumberStyles.AllowDecimalPoint)
                If sysFunction.nz(number_of_items, "0").ToString = "0" Then
                    ' A single ion_hand row for the current period is loaded together with its
                    ' x02_cont_load and oproduct rows, and the L/M class is taken from the
                    ' ion_hand product rather than an acode.
                    row_count = Me.GetLocalTable("select count(*) from ion_hand where shipment_serial = ? and year_no = ? and period = ?", LocalDataSet, "w_count", invoice, Me.iuser_year_no, Me.iuser_period)
                    number_of_items = Integer.Parse(LocalDataSet.Tables("w_count").Rows(0)(0).ToString, Globalization.NumberStyles.AllowDecimalPoint)
                    If number_of_items = 1 Then
                        row_count = Me.GetLocalTable("select * from x02_cont_load where invoice = ?", LocalDataSet, "w_cont_load", invoice)
                        row_count = Me.GetLocalTable("select * from ion_hand where shipment_serial = ? and year_no = ? and period = ?", LocalDataSet, "w_ion_hand", invoice, Me.iuser_year_no, Me.iuser_period)
                        row_count = Me.GetLocalTable("select * from oproduct where product = ?", LocalDataSet, "w_product", LocalDataSet.Tables("w_ion_hand").Rows(0)("product").ToString)
                        If LocalDataSet.Tables("w_ion_hand").Rows(0)("product").ToString < "B" And LocalDataSet.Tables("w_product").Rows(0)("pack_qty").ToString = "1" Then
                            pWHQM.whItem = "L"
                        Else
                            pWHQM.whItem = "M"
                        End If
                        With pWHQM
                            .IOHItemProduct = LocalDataSet.Tables("w_ion_hand").Rows(0)("product").ToString
                            .IOHDescription = LocalDataSet.Tables("w_ion_hand").Rows(0)("description").ToString
                            .IOHQtyOnHand = Long.Parse(LocalDataSet.Tables("w_ion_hand").Rows(0)("qty_on_hand").ToString, Globalization.NumberStyles.AllowDecimalPoint)
                        End With
                    Else
                        ' No ion_hand row gives QUERYNOMATCH with "Item Not Found". Two or more
                        ' give GENERALFAULT with "Multiple Items", so the handheld must scan a
                        ' barcode instead.
                        If row_count = 0 Or sysFunction.nz(number_of_items, "0") = "0" Then
                            pWHQM.ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYNOMATCH
                            pWHQM.ResultMessage = "Item Not Found"
                            Return pWHQM
                        Else
                            ' must be multiple items
                            pWHQM.ResultCode = WarehouseQueryMessage.warehouseResultcodes.GENERALFAULT
                            pWHQM.ResultMessage = "Multiple Items"
                            Return pWHQM
                        End If
                    End If
                Else
                    ' MULTIPLESERIALS is set before the listing, and it drops to GENERALFAULT only
                    ' when GetBarcodesForSerial finds no rows for the invoice.
                    pWHQM.ResultCode = WarehouseQueryMessage.warehouseResultcodes.MULTIPLESERIALS
                    If Not Me.GetBarcodesForSerial(invoice, pWHQM, Me.whDataAdapter) Then
                        pWHQM.ResultCode = WarehouseQueryMessage.warehouseResultcodes.GENERALFAULT
                    End If
                    Return pWHQM
                End If

            End If
        Finally
            Me.whConn.Close()
        End Try
        ' Only the successful barcode path and the single-item serial path get this far, and both
        ' have filled w_ion_hand. The reply carries the resolved invoice as IOHSerial and the
        ' original scan as Barcode.
        pWHQM.IOHSuiteProduct = LocalDataSet.Tables("w_ion_hand").Rows(0)("product").ToString
        pWHQM.IOHSerial = invoice
        pWHQM.Barcode = cOBarCode
        pWHQM.IOHLocation = LocalDataSet.Tables("w_ion_hand").Rows(0)("location").ToString

        Return pWHQM

    End Function


    ''' <summary>
    ''' Reads every x02_cont_load row for the invoice and passes each row's barcode, acode and
    ''' location, in row order, to QueryResponse.UpdateOptionalBarcode. Returns False when there are
    ''' no rows, with the SQL text and invoice in ResultMessage. It reuses the adapter's existing
    ''' SelectCommand, so the caller must have created one, and it replaces that command's text and
    ''' parameters.
    ''' </summary>
    Private Function GetBarcodesForSerial(ByVal x_shipment As String, _
                                          ByRef QueryResponse As WarehouseQueryMessage, _
                                          ByRef whDataAdapter As SqlDataAdapter) As Boolean
        Dim LocalDataSet As New DataSet
        Dim lstIndex As Integer
        Dim lstUBound As Integer

        lstIndex = 0
        whDataAdapter.SelectCommand.CommandText = "select barcode, acode, location from x02_cont_load where invoice = @p_invoice"
        whDataAdapter.SelectCommand.Parameters.Clear()
        whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_invoice", x_shipment)
        whDataAdapter.Fill(LocalDataSet, "x02_cont_load")
        If LocalDataSet.Tables("x02_cont_load").Rows.Count > 0 Then
            lstUBound = LocalDataSet.Tables("x02_cont_load").Rows.Count - 1
            ' The loop starts at the 0 assigned above, so three rows give indexes 0, 1 and 2.
            For lstIndex = lstIndex To lstUBound
                QueryResponse.UpdateOptionalBarcode(LocalDataSet.Tables("x02_cont_load").Rows(lstIndex)("barcode").ToString, LocalDataSet.Tables("x02_cont_load").Rows(lstIndex)("acode").ToString, LocalDataSet.Tables("x02_cont_load").Rows(lstIndex)("location").ToString)
            Next
            Return True
        Else
            QueryResponse.ResultMessage = "Error processing " & whDataAdapter.SelectCommand.CommandText & " with an invoice of " & x_shipment
            Return False
        End If
    End Function

    ''' <summary>
    ''' Moves an item between locations in three steps: an ion_hand_move log row, the ion_hand
    ''' location, then the x02_cont_load location. If a step fails, the call returns IOHMOVEDBFAULT
    ''' with the exception text. No transaction wraps the steps, so a failure in a later step leaves
    ''' the earlier writes in place.
    ''' </summary>
    <WebMethod(MessageName:="MoveStock")> _
    <SoapDocumentMethod(Action:="http://Cylatia.Web.SCWS.ServiceImplementation/2009/01/MoveStock", ParameterStyle:=SoapParameterStyle.Bare)> _
    Public Function MoveStock(ByVal whMoveRequest As WarehouseQueryMessage) As WarehouseQueryMessage

        Dim retVal As Long
        Dim mvType As String

        ' The result starts as an error, so any path that ends without reaching the last step
        ' reports a failure.
        whMoveRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.IOHMOVEDBFAULT
        whMoveRequest.ResultMessage = "Unspecified error occured during move."

        ' Each of the six fields must be non-blank after Trim, and the check runs before any
        ' connection is opened. The log row records IOHItemProduct while the ion_hand update
        ' matches on IOHSuiteProduct, so the caller has to fill both.
        If sysFunction.nz(Trim(whMoveRequest.IOHSerial), "") = "" Or _
           sysFunction.nz(Trim(whMoveRequest.IOHSuiteProduct), "") = "" Or _
           sysFunction.nz(Trim(whMoveRequest.IOHDescription), "") = "" Or _
           sysFunction.nz(Trim(whMoveRequest.login), "") = "" Or _
           sysFunction.nz(Trim(whMoveRequest.IOHLocation), "") = "" Or _
           sysFunction.nz(Trim(whMoveRequest.IOHOldLocation), "") = "" Then

            whMoveRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.IOHMOVEDBFAULT
            whMoveRequest.ResultMessage = "Missing required parameter(s) for move"
            Return whMoveRequest
        End If

        initDBConnection()

        whSQL = "INSERT INTO ion_hand_move (shipment_serial, product, description, move_type, move_date, move_time, new_location, move_user, old_location, barcode)"
        whSQL &= " VALUES (@p_shipment_serial, @p_product, @p_description, @p_move_type, @p_move_date, @p_move_time, @p_new_location, @p_move_user, @p_old_location, @p_barcode)"

        whCmd = New SqlCommand(whSQL, whConn)

        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_shipment_serial", whMoveRequest.IOHSerial)
        whCmd.Parameters.AddWithValue("@p_product", whMoveRequest.IOHItemProduct)
        whCmd.Parameters.AddWithValue("@p_description", whMoveRequest.IOHDescription)
        whCmd.Parameters.AddWithValue("@p_move_type", "LOCN")
        ' move_date is today at midnight as a DateTime, while move_time is stored as text such as
        ' "14:05".
        whCmd.Parameters.AddWithValue("@p_move_date", System.DateTime.Today)
        whCmd.Parameters.AddWithValue("@p_move_time", Date.Now.ToString("HH:mm"))
        whCmd.Parameters.AddWithValue("@p_new_location", whMoveRequest.IOHLocation)
        whCmd.Parameters.AddWithValue("@p_move_user", whMoveRequest.login)
        whCmd.Parameters.AddWithValue("@p_old_location", whMoveRequest.IOHOldLocation)
        whCmd.Parameters.AddWithValue("@p_barcode", sysFunction.nz(whMoveRequest.Barcode, ""))

        ' These assign again the same text and connection that were passed to the constructor
        ' above.
        whCmd.CommandText = whSQL
        whCmd.Connection = whConn

        Try
            whCmd.ExecuteNonQuery()
        Catch ex As Exception
            whMoveRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.IOHMOVEDBFAULT
            whMoveRequest.ResultMessage = "Database error occured logging move." & vbNewLine & ex.Message
            ' These early returns sit outside any Finally block that closes the connection, so
            ' each one closes it itself.
            whConn.Close()
            Return whMoveRequest
        End Try

        ' The period is taken from max(user_year_no) and max(user_period) in iuser_info rather
        ' than from the fields, because GetIUSERYearAndPeriod is not called here. If no row
        ' matches, the update affects 0 rows and is not reported as an error.
        whSQL = "update ion_hand set location = @p_location"
        whSQL &= " where shipment_serial = @p_shipment_serial"
        whSQL &= " and year_no = (select max(user_year_no) from iuser_info)"
        whSQL &= " and period = (select max(user_period) from iuser_info)"
        whSQL &= " and product = @p_product"

        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_location", whMoveRequest.IOHLocation)
        whCmd.Parameters.AddWithValue("@p_shipment_serial", whMoveRequest.IOHSerial)
        whCmd.Parameters.AddWithValue("@p_product", whMoveRequest.IOHSuiteProduct)
        whCmd.CommandText = whSQL

        Try
            retVal = whCmd.ExecuteNonQuery()
        Catch ex As Exception
            whMoveRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.IOHMOVEDBFAULT
            whMoveRequest.ResultMessage = "Error occured updating inventory move:" & vbNewLine & ex.Message
            whConn.Close()
            Return whMoveRequest
        End Try

        ' Works out the value written to x02_cont_load.location. Old "AAAAABBBBB" to new
        ' "CCCCCBBBBB" changes the first five characters, giving "CCCCC". New "AAAAADDDDD" keeps
        ' them, giving characters 6 to 10, "DDDDD".
        If Left$(whMoveRequest.IOHOldLocation, 5) <> Left$(whMoveRequest.IOHLocation, 5) Then
            mvType = Left$(whMoveRequest.IOHLocation, 5)
        Else
            mvType = Mid$(whMoveRequest.IOHLocation, 6, 5)
        End If

        ' The x02_cont_load rows are matched on both the invoice (sent as IOHSerial) and the
        ' barcode. ResultCode becomes IOHMOVECOMPLETE even when no row matched.
        whSQL = "update x02_cont_load set location = @p_location"
        whSQL &= " where invoice = @p_invoice"
        whSQL &= " and barcode = @p_barcode"

        whCmd.CommandText = whSQL
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_location", mvType)
        whCmd.Parameters.AddWithValue("@p_invoice", whMoveRequest.IOHSerial)
        whCmd.Parameters.AddWithValue("@p_barcode", whMoveRequest.Barcode)
        Try
            retVal = whCmd.ExecuteNonQuery()
            whMoveRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.IOHMOVECOMPLETE
            whMoveRequest.ResultMessage = "Move completed"
            Return whMoveRequest
        Catch ex As Exception
            whMoveRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.IOHMOVEDBFAULT
            whMoveRequest.ResultMessage = "Database error occured updating barcode details." & vbNewLine & ex.Message
            Return whMoveRequest
        Finally
            Me.whConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Appends the key2 values of the mace_param rows keyed 'STORE' to OptionalCodes with
    ''' Description "STORE", then those keyed 'LZBLOCN' with Description "LOCN", all on the request
    ''' message it returns.
    ''' </summary>
    Private Function GetStoresAndLocations(ByVal whStoreListRequest As WarehouseQueryMessage) As WarehouseQueryMessage

        Dim LocalDataSet As New DataSet
        Dim lstIndex As Integer
        Dim lstUBound As Integer

        Dim whLocOptionalCode As WarehouseQueryMessage.OptionalBarcode
        whLocOptionalCode = New WarehouseQueryMessage.OptionalBarcode

        initDBConnection()

        Try
            whSQL = "select key2 from mace_param where key1 = 'STORE'"
            whCmd = New SqlCommand(whSQL, whConn)
            whDataAdapter.SelectCommand = whCmd
            lstUBound = whDataAdapter.Fill(LocalDataSet, "w_stores")
            whLocOptionalCode.Description = "STORE"
            ' Fill returns the number of rows it added, which sets the loop bound. No rows means
            ' the loop does not run and nothing is added.
            For lstIndex = 0 To lstUBound - 1
                whLocOptionalCode.Code = LocalDataSet.Tables("w_stores").Rows(lstIndex)("key2").ToString
                whStoreListRequest.OptionalCodes.Add(whLocOptionalCode)
            Next

            whSQL = "select key2 from mace_param where key1 = 'LZBLOCN'"
            whCmd = New SqlCommand(whSQL, whConn)
            whDataAdapter.SelectCommand = whCmd
            lstUBound = whDataAdapter.Fill(LocalDataSet, "w_locations")
            whLocOptionalCode.Description = "LOCN"
            For lstIndex = 0 To lstUBound - 1
                whLocOptionalCode.Code = LocalDataSet.Tables("w_locations").Rows(lstIndex)("key2").ToString
                whStoreListRequest.OptionalCodes.Add(whLocOptionalCode)
            Next
        Catch ex As Exception
            Throw
        Finally
            Me.whConn.Close()
        End Try

        Return whStoreListRequest

    End Function


    ''' <summary>
    ''' Records a stock-take scan. The value is resolved through x02_cont_load, including a rebuilt
    ''' 11-character barcode for 10-character scans, then through x02_zapped and ion_hand. Outcomes
    ''' that cannot be resolved are logged to x02_zapped and x02_zap_log and returned with their own
    ''' result codes. A resolved item has its scan logged and, when its merged location differs,
    ''' gets an ion_hand_move row and an updated ion_hand location.
    ''' </summary>
    <WebMethod(MessageName:="StockTakeItem")> _
    <SoapDocumentMethod(Action:="http://Cylatia.Web.SCWS.ServiceImplementation/2009/01/StockTakeItem", ParameterStyle:=SoapParameterStyle.Bare)> _
    Public Function StockTakeItem(ByVal stocktakeRequest As WarehouseQueryMessage) As WarehouseQueryMessage

        Dim LocalDataSet As New DataSet
        Dim row_count As Long
        Dim newStockTakeLocation As String
        Dim adjusted_serial As String
        Dim whStore As String
        Dim X_login As String
        Dim rowLocalMove As DataRow
        Dim rowIONHand As DataRow
        Dim rowCLoad As DataRow
        Dim stk_date As Date
        Dim stk_time As System.TimeSpan

        adjusted_serial = stocktakeRequest.IOHSerial
        newStockTakeLocation = stocktakeRequest.IOHLocation
        whStore = stocktakeRequest.IOHStore
        Dim tmpProduct As String
        Dim XXlocn As String
        Dim XX_sql As String

        X_login = stocktakeRequest.login
        ' The date and time are captured once, so every row written in this call shares them. The
        ' time goes into move_time as a TimeSpan.
        stk_date = Date.Now.Date
        stk_time = Now.TimeOfDay

        Dim barcode As String
        ' barcode keeps the first 11 scanned characters. It stays the key for the zapped, log and
        ' x02_cont_load writes even after adjusted_serial has been rewritten.
        barcode = Left$(adjusted_serial, 11)
        Dim check_it As Long = 0

        Me.initDBConnection()
        ' The builder produces the INSERT for the ion_hand_move Update calls below from whatever
        ' SelectCommand the adapter holds at that moment.
        Dim stocktakecmdbuilder As New SqlClient.SqlCommandBuilder(whDataAdapter)

        Try
            ' Get iuser_info table into LocalDataset
            Me.GetIUSERYearAndPeriod(LocalDataSet)

            ' fill product and ion_hand rows to prepare for input into tables
            XX_sql = "select * from x02_cont_load where 1=0"
            ' Empty fills create tables that have the schema but no rows, so rowCLoad and
            ' rowIONHand begin as blank rows. When no real row is found later, their fields read
            ' as DBNull and ToString gives "". A blank acode then fails the letter comparisons
            ' below.
            whCmd = New SqlCommand(XX_sql, whConn)
            whDataAdapter.SelectCommand = whCmd
            whDataAdapter.Fill(LocalDataSet, "x02_cont_load")
            rowCLoad = LocalDataSet.Tables("x02_cont_load").NewRow

            XX_sql = "select * from ion_hand where 1=0"
            whCmd = New SqlCommand(XX_sql, whConn)
            whDataAdapter.SelectCommand = whCmd
            whDataAdapter.Fill(LocalDataSet, "ion_hand")
            rowIONHand = LocalDataSet.Tables("ion_hand").NewRow

            ' Nine or more characters are treated as a barcode. Shorter values skip to the
            ' serial-only branch further down.
            If adjusted_serial.Length >= 9 Then
                ' we have at least a barcode OR WE BELIEVE THIS QUERY IS FOR A BARCODE

                ' GET ADJUSTED SERIAL IN CASE WE HAVE BARCODE rather than SERIAL
                adjusted_serial = Left$(adjusted_serial, 11)

                ' The adapter's SelectCommand is whCmd at this point, so changing its text here
                ' also changes whCmd.
                XX_sql = "select * from x02_cont_load where (barcode = @p_shipment_serial)"
                whDataAdapter.SelectCommand.CommandText = XX_sql
                whDataAdapter.SelectCommand.Parameters.Clear()
                whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_shipment_serial", adjusted_serial)
                ' The old table is dropped first because Fill would otherwise append to it, and
                ' Rows(0) must be this lookup's row.
                LocalDataSet.Tables.Remove("x02_cont_load")
                row_count = whDataAdapter.Fill(LocalDataSet, "x02_cont_load")
                If row_count <> 0 Then
                    rowCLoad = LocalDataSet.Tables("x02_cont_load").Rows(0)
                End If

                If row_count = 0 Then
                    ' either barcode not found
                    If adjusted_serial.Length = 10 Then
                        ' adjust serial just in case it barcode from around end of last year 2008 & early 2009 ..
                        ' use 8 digit code instead of 9 digits to check for barcodes  called 9###NNNNN instead of 9####NNNN
                        adjusted_serial = Left(adjusted_serial, 7) & "0" & Mid$(adjusted_serial, 8, 3)
                        ' The existing comment's rebuilt form: "1234567890" becomes "1234567" &
                        ' "0" & "890" = "12345670890", which is then tried as the barcode.
                        XX_sql = "select * from x02_cont_load where(barcode = @w_shipment_serial)"
                        whDataAdapter.SelectCommand.CommandText = XX_sql
                        whDataAdapter.SelectCommand.Parameters.Clear()
                        whDataAdapter.SelectCommand.Parameters.AddWithValue("@w_shipment_serial", adjusted_serial)
                        LocalDataSet.Tables.Remove("x02_cont_load")
                        row_count = whDataAdapter.Fill(LocalDataSet, "x02_cont_load")
                        If row_count <> 0 Then
                            rowCLoad = LocalDataSet.Tables("x02_cont_load").Rows(0)
                        End If

                        ' The rebuilt barcode is not in x02_cont_load either. The scan is logged
                        ' and zapped with "NOTFOUND" and returned as QUERYINVALID. Both helpers
                        ' reuse whCmd, which the fills above bound to the connection.
                        If row_count = 0 Then
                            ' check that barcode is not zapped
                            XXlocn = "NOTFOUND"
                            row_count = X02ZapLogAdd(adjusted_serial, newStockTakeLocation, XXlocn, X_login)

                            row_count = X02ZappedAdd(adjusted_serial, newStockTakeLocation, XXlocn, whStore, X_login)

                            stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.QUERYINVALID
                            stocktakeRequest.ResultMessage = "NOTFOUND1"
                            Me.whConn.Close()
                            Return stocktakeRequest
                        Else
                            ' Check if it has been zapped
                            XX_sql = "select * from x02_zapped where (barcode = @w_shipment_serial)"
                            ' The barcode exists, so x02_zapped decides the path. A zapped barcode
                            ' is moved to the scanned location and the call returns STKMOVED;
                            ' otherwise the method carries on with the barcode's invoice.
                            whCmd.CommandText = XX_sql
                            whCmd.Parameters.Clear()
                            whCmd.Parameters.AddWithValue("@w_shipment_serial", adjusted_serial)
                            whDataAdapter.SelectCommand = whCmd
                            If LocalDataSet.Tables.Contains("x02_zapped") = True Then
                                ' remove local table if exists
                                LocalDataSet.Tables.Remove("x02_zapped")
                            End If
                            row_count = whDataAdapter.Fill(LocalDataSet, "x02_zapped")
                            If row_count <> 0 Then
                                ' found and x zapped 
                                XX_sql = "update x02_zapped set location = @w_location where (barcode = @w_shipment_serial)"
                                whCmd.CommandText = XX_sql
                                whCmd.Parameters.Clear()
                                whCmd.Parameters.AddWithValue("@w_location", newStockTakeLocation)
                                whCmd.Parameters.AddWithValue("@w_shipment_serial", adjusted_serial)
                                row_count = whCmd.ExecuteNonQuery()
                                ' x-zap the cont_load table
                                row_count = Me.UpdateX02ContLoadLocation(adjusted_serial, newStockTakeLocation)
                                'log the x-zap
                                X02ZapLogAdd(adjusted_serial, newStockTakeLocation, "X ZAP", X_login)

                                ' The reply keeps the rebuilt barcode as IOHSerial before the
                                ' value is cut down to the ion_hand serial.
                                stocktakeRequest.IOHSerial = adjusted_serial

                                ' remove optional barcode
                                If Left$(adjusted_serial, 1) > "9" Then
                                    ' a zero 4 digit barcode
                                    adjusted_serial = Left$(adjusted_serial, 7)
                                Else
                                    ' A first character that sorts after "9" (a letter) keeps 7
                                    ' characters. Otherwise an acode strictly between "O" and "U"
                                    ' (such as "P1" or "T9", but not "O" itself) keeps 7, and any
                                    ' other acode keeps 6. So "12345670890" with acode "C" becomes
                                    ' "123456".
                                    If rowCLoad("acode").ToString > "O" And rowCLoad("acode").ToString < "U" Then
                                        adjusted_serial = Left$(adjusted_serial, 7)
                                    Else
                                        adjusted_serial = Left$(adjusted_serial, 6)
                                    End If
                                End If
                                ' rowIONHand is replaced only when a row is found. Otherwise it
                                ' still refers to the blank row made earlier, and its fields read
                                ' as empty.
                                row_count = GetIONHandForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
                                stocktakeRequest.IOHGeneralProduct = rowIONHand("product").ToString
                                stocktakeRequest.IOHDescription = rowIONHand("description").ToString
                                stocktakeRequest.IOHQtyOnHand = Long.Parse(sysFunction.nz(rowIONHand("qty_on_hand"), "0").ToString, Globalization.NumberStyles.AllowDecimalPoint)
                                ' With a letter acode the location keeps its first five characters
                                ' and takes the scan's first five: current "AAAAABBBBB" with scan
                                ' "CCCCC" gives "AAAAACCCCC". Otherwise the scan replaces the
                                ' front and characters 6 to 10 are kept, giving "CCCCCBBBBB".
                                If Left$(rowCLoad("acode").ToString, 1) >= "A" Then
                                    XXlocn = Left$(rowIONHand("location").ToString, 5) & Left$(newStockTakeLocation, 5)
                                Else
                                    XXlocn = Left$(newStockTakeLocation, 5) & Mid$(rowIONHand("location").ToString, 6, 5)
                                End If
                                ' The move is logged and ion_hand updated only when the merged
                                ' location differs. IOHOldLocation receives the merged location
                                ' either way.
                                If XXlocn <> rowIONHand("location").ToString Then

                                    'add stock move row
                                    whCmd.CommandText = "select * from ion_hand_move where 1=0"
                                    whDataAdapter.SelectCommand = whCmd
                                    whDataAdapter.Fill(LocalDataSet, "ion_hand_move")
                                    rowLocalMove = LocalDataSet.Tables("ion_hand_move").NewRow
                                    rowLocalMove("product") = rowIONHand("product").ToString
                                    rowLocalMove("shipment_serial") = adjusted_serial
                                    rowLocalMove("description") = rowIONHand("description").ToString
                                    rowLocalMove("move_type") = "STKTK"
                                    rowLocalMove("move_date") = stk_date
                                    rowLocalMove("move_time") = stk_time
                                    rowLocalMove("new_location") = XXlocn
                                    rowLocalMove("old_location") = rowIONHand("location").ToString
                                    rowLocalMove("move_user") = X_login
                                    rowLocalMove("barcode") = barcode
                                    LocalDataSet.Tables("ion_hand_move").Rows.Add(rowLocalMove)
                                    whDataAdapter.Update(LocalDataSet, "ion_hand_move")

                                    ' MOVE stock on ion_hand
                                    row_count = UpdateIONHandForSerialAndProduct(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, rowIONHand("product").ToString, XXlocn)
                                End If
                                stocktakeRequest.IOHOldLocation = XXlocn
                                stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.STKMOVED
                                stocktakeRequest.ResultMessage = "STOCK MOVED"
                                Me.whConn.Close()
                                Return stocktakeRequest
                            End If
                        End If
                        ' When the barcode is not zapped, ion_hand is searched by the barcode's
                        ' invoice. One row is taken directly; otherwise the product is narrowed.
                        adjusted_serial = rowCLoad("invoice").ToString
                        ' if this is zapped then go to no on-hand section
                        check_it = GetIONHandCountForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet)
                        If check_it = 1 Then
                            ' only one item on ion hand 
                            row_count = GetIONHandForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
                        Else
                            ' When the x02_cont_load line is 0, mcode is the ion_hand product to
                            ' match; for any other line acode is used.
                            If Long.Parse(rowCLoad("line").ToString, Globalization.NumberStyles.AllowDecimalPoint) = 0 Then
                                tmpProduct = rowCLoad("mcode").ToString
                            Else
                                tmpProduct = rowCLoad("acode").ToString
                            End If
                            row_count = GetIONHandForProductAndSerial(adjusted_serial, tmpProduct, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
                            ' No on-hand row leads to a zapped row and log entry marked
                            ' "NOONHAND", moves the barcode's x02_cont_load location, clears
                            ' IOHSerial and returns NOONHAND1.
                            If row_count = 0 Then
                                X02ZappedAdd(barcode, newStockTakeLocation, "NOONHAND", whStore, X_login)
                                row_count = Me.UpdateX02ContLoadLocation(barcode, newStockTakeLocation)
                                row_count = X02ZapLogAdd(barcode, newStockTakeLocation, "NOONHAND", X_login)
                                stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.NOONHAND1
                                stocktakeRequest.ResultMessage = "NO ON-HAND RECORD1"
                                Me.whConn.Close()
                                stocktakeRequest.IOHSerial = ""
                                Return stocktakeRequest
                            End If
                        End If
                    Else
                        ' must be invalid length   --- zap bar code & return "NOTFOUND" code
                        XXlocn = "NOTFOUND"
                        ' A 9-character or 11-character scan with no x02_cont_load row is zapped
                        ' as "NOTFOUND", its x02_cont_load location is set, and the call returns
                        ' ZAPPEDLOCATION with IOHSerial cleared.
                        Me.X02ZappedAdd(adjusted_serial, newStockTakeLocation, XXlocn, whStore, X_login)
                        row_count = Me.UpdateX02ContLoadLocation(adjusted_serial, newStockTakeLocation)
                        Me.X02ZapLogAdd(adjusted_serial, newStockTakeLocation, XXlocn, X_login)
                        stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.ZAPPEDLOCATION
                        stocktakeRequest.ResultMessage = "NOTFOUND2"
                        Me.whConn.Close()
                        stocktakeRequest.IOHSerial = ""
                        Return stocktakeRequest
                    End If
                Else
                    ' already in x02_cont_load 
                    XX_sql = "select * from x02_zapped where (barcode = @w_shipment_serial)"
                    ' The barcode was found directly. The x02_zapped check follows the same
                    ' pattern as the rebuilt-barcode branch above, but the success code is
                    ' STKMOVED2.
                    whCmd.CommandText = XX_sql
                    whCmd.Parameters.Clear()
                    whCmd.Parameters.AddWithValue("@w_shipment_serial", adjusted_serial)
                    whDataAdapter.SelectCommand = whCmd
                    If LocalDataSet.Tables.Contains("x02_zapped") = True Then
                        LocalDataSet.Tables.Remove("x02_zapped")
                    End If
                    row_count = whDataAdapter.Fill(LocalDataSet, "x02_zapped")
                    If row_count <> 0 Then
                        ' found and x zapped -- need to set Barcode to unzapped so we can update x02 tables
                        XX_sql = "update x02_zapped set location = @w_location where (barcode = @w_shipment_serial)"
                        whCmd.CommandText = XX_sql
                        whCmd.Parameters.Clear()
                        whCmd.Parameters.AddWithValue("@w_location", newStockTakeLocation)
                        whCmd.Parameters.AddWithValue("@w_shipment_serial", adjusted_serial)
                        row_count = whCmd.ExecuteNonQuery()
                        ' x-zap the cont_load table
                        row_count = Me.UpdateX02ContLoadLocation(adjusted_serial, newStockTakeLocation)
                        'log the x-zap
                        X02ZapLogAdd(adjusted_serial, newStockTakeLocation, "X ZAP", X_login)
                        stocktakeRequest.IOHSerial = adjusted_serial

                        ' remove optional barcode
                        If Left$(adjusted_serial, 1) > "9" Then
                            ' a zero 4 digit barcode
                            adjusted_serial = Left$(adjusted_serial, 7)
                        Else
                            If rowCLoad("acode").ToString > "O" And rowCLoad("acode").ToString < "U" Then
                                adjusted_serial = Left$(adjusted_serial, 7)
                            Else
                                adjusted_serial = Left$(adjusted_serial, 6)
                            End If
                        End If

                        ' One ion_hand row for the trimmed serial is used as it is. With several,
                        ' the product is chosen from the barcode's line, mcode or acode, exactly
                        ' as in the branch above.
                        check_it = Me.GetIONHandCountForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet)
                        If check_it = 1 Then
                            'one product on heap
                            row_count = Me.GetIONHandForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
                        Else
                            ' multiple products on heap
                            If Long.Parse(rowCLoad("line").ToString, Globalization.NumberStyles.AllowDecimalPoint) = 0 Then
                                tmpProduct = rowCLoad("mcode").ToString
                            Else
                                tmpProduct = rowCLoad("acode").ToString
                            End If
                            row_count = GetIONHandForProductAndSerial(adjusted_serial, tmpProduct, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
                            ' In this zapped branch a missing on-hand row is only logged: no
                            ' zapped row is added and the x02_cont_load location is not changed.
                            ' IOHSerial keeps the barcode set above.
                            If row_count = 0 Then
                                X02ZapLogAdd(barcode, newStockTakeLocation, "NOONHAND", X_login)
                                stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.NOONHAND2
                                stocktakeRequest.ResultMessage = "NO ON-HAND2"
                                Me.whConn.Close()
                                Return stocktakeRequest
                            End If
                        End If
                        stocktakeRequest.IOHGeneralProduct = rowIONHand("product").ToString
                        stocktakeRequest.IOHDescription = rowIONHand("description").ToString
                        stocktakeRequest.IOHQtyOnHand = Long.Parse(sysFunction.nz(rowIONHand("qty_on_hand"), "0").ToString, Globalization.NumberStyles.AllowDecimalPoint)

                        ' RESET Location so that we can test location
                        ' resolve location if location has changed
                        If Left$(rowCLoad("acode").ToString, 1) >= "A" Then
                            XXlocn = Left$(rowIONHand("location").ToString, 5) & Left$(newStockTakeLocation, 5)
                        Else
                            XXlocn = Left$(newStockTakeLocation, 5) & Mid$(rowIONHand("location").ToString, 6, 5)
                        End If
                        If XXlocn <> rowIONHand("location").ToString Then
                            ' add stoc move row optional barcode
                            whCmd.CommandText = "select * from ion_hand_move where 1=0"
                            whDataAdapter.SelectCommand = whCmd
                            whDataAdapter.Fill(LocalDataSet, "ion_hand_move")
                            rowLocalMove = LocalDataSet.Tables("ion_hand_move").NewRow
                            rowLocalMove("product") = rowIONHand("product")
                            rowLocalMove("shipment_serial") = adjusted_serial
                            rowLocalMove("description") = rowIONHand("description")
                            rowLocalMove("move_type") = "STKTK"
                            rowLocalMove("move_date") = stk_date
                            rowLocalMove("move_time") = stk_time
                            rowLocalMove("new_location") = XXlocn
                            rowLocalMove("old_location") = rowIONHand("location")
                            rowLocalMove("move_user") = X_login
                            rowLocalMove("barcode") = barcode
                            LocalDataSet.Tables("ion_hand_move").Rows.Add(rowLocalMove)
                            whDataAdapter.Update(LocalDataSet, "ion_hand_move")
                            ' MOVE stock on ion_hand
                            row_count = UpdateIONHandForSerialAndProduct(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, rowIONHand("product").ToString, XXlocn)
                        End If
                        stocktakeRequest.IOHOldLocation = XXlocn
                        stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.STKMOVED2
                        stocktakeRequest.ResultMessage = "STOCK MOVED2"
                        Me.whConn.Close()
                        Return stocktakeRequest
                    End If
                    ' An unzapped barcode that was found is resolved through its invoice. A
                    ' missing on-hand row is zapped, relocated and logged, and the call returns
                    ' NOONHAND3.
                    adjusted_serial = rowCLoad("invoice").ToString
                    ' if this is zapped then go to no on-hand section
                    check_it = Me.GetIONHandCountForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet)
                    If check_it = 1 Then
                        ' only one item on ion hand 
                        row_count = Me.GetIONHandForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
                    Else
                        ' need to find item based on product ...
                        If Long.Parse(rowCLoad("line").ToString, Globalization.NumberStyles.AllowDecimalPoint) = 0 Then
                            tmpProduct = rowCLoad("mcode").ToString
                        Else
                            tmpProduct = rowCLoad("acode").ToString
                        End If
                        row_count = GetIONHandForProductAndSerial(adjusted_serial, tmpProduct, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
                        If row_count = 0 Then
                            Me.X02ZappedAdd(barcode, newStockTakeLocation, "NOONHAND", whStore, X_login)
                            row_count = Me.UpdateX02ContLoadLocation(barcode, newStockTakeLocation)
                            Me.X02ZapLogAdd(barcode, newStockTakeLocation, "NOONHAND", X_login)
                            stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.NOONHAND3
                            stocktakeRequest.ResultMessage = "NO ON-HAND3"
                            Me.whConn.Close()
                            stocktakeRequest.IOHSerial = ""
                            Return stocktakeRequest
                        End If
                    End If
                End If    ' not found in x02_cont_load
            Else
                ' not a barcode ...
                ' if this is zapped then go to no on-hand section
                check_it = Me.GetIONHandCountForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet)
                If check_it = 1 Then
                    ' only one item on ion hand 
                    row_count = Me.GetIONHandForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
                Else
                    If check_it = 0 Then
                        ' Here barcode is the whole short scan, because taking the first 11
                        ' characters of a value under 9 long changes nothing.
                        Me.X02ZappedAdd(barcode, newStockTakeLocation, "NOONHAND", whStore, X_login)
                        row_count = Me.UpdateX02ContLoadLocation(barcode, newStockTakeLocation)
                        Me.X02ZapLogAdd(barcode, newStockTakeLocation, "NOONHAND", X_login)
                        stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.NOONHAND4
                        stocktakeRequest.ResultMessage = "NO ON-HAND4"
                        Me.whConn.Close()
                        stocktakeRequest.IOHSerial = ""
                        Return stocktakeRequest
                    Else
                        ' already found, just zap the old barcode & leave without  changing anything
                        Me.X02ZappedAdd(barcode, newStockTakeLocation, "MULTIPLE", whStore, X_login)
                        row_count = Me.UpdateX02ContLoadLocation(barcode, newStockTakeLocation)
                        Me.X02ZapLogAdd(barcode, newStockTakeLocation, "MULTIPLE", X_login)
                        stocktakeRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.WHMULTIPLETAKE
                        stocktakeRequest.ResultMessage = "MULTIPLE"
                        Me.whConn.Close()
                        stocktakeRequest.IOHSerial = ""
                        Return stocktakeRequest
                    End If
                End If
            End If

            ' Reached with a single resolved ion_hand row, either from a barcode's invoice or from
            ' a short serial. The reply takes that row's product, description and quantity.
            stocktakeRequest.IOHGeneralProduct = rowIONHand("product").ToString
            stocktakeRequest.IOHDescription = rowIONHand("description").ToString
            stocktakeRequest.IOHQtyOnHand = Long.Parse(sysFunction.nz(rowIONHand("qty_on_hand"), "0").ToString, Globalization.NumberStyles.AllowDecimalPoint)
            stocktakeRequest.IOHSerial = adjusted_serial

            ' all is OK - now update tables
            ' shipment_serial needs to be stripped of invoice stuff
            X02ZappedAdd(barcode, newStockTakeLocation, rowIONHand("location").ToString, rowIONHand("store").ToString, X_login)
            ' Together with the zapped row added just before, this records the scan against the
            ' ion_hand location and store, moves the barcode's x02_cont_load location, and logs
            ' the old location.
            row_count = UpdateX02ContLoadLocation(barcode, newStockTakeLocation)
            row_count = X02ZapLogAdd(barcode, newStockTakeLocation, rowIONHand("location").ToString, X_login)

            ' The trimming below runs only when rowCLoad has no invoice, as with the blank row on
            ' the short-serial path. Mid$(s, 1) is the whole string, so "A123456" sorts after "9"
            ' and becomes "A123456", while "123456" with a blank acode keeps 6 characters.
            adjusted_serial = sysFunction.nz(rowCLoad("invoice"), adjusted_serial).ToString
            If rowCLoad("invoice") Is DBNull.Value Then
                If Mid$(adjusted_serial, 1) > "9" Then
                    'a zero 4 digit barcode
                    adjusted_serial = Left$(adjusted_serial, 7)
                Else
                    If rowCLoad("acode").ToString > "O" And rowCLoad("acode").ToString < "U" Then
                        adjusted_serial = Left$(adjusted_serial, 7)
                    Else
                        adjusted_serial = Left$(adjusted_serial, 6)
                    End If
                End If
            End If

            ' ion_hand is read again for the final serial. More than one row narrows by product,
            ' and otherwise the single-serial query is used.
            check_it = 0
            'Onhand is easy .....
            check_it = Me.GetIONHandCountForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet)
            If check_it > 1 Then
                If Long.Parse(rowCLoad("line").ToString, Globalization.NumberStyles.AllowDecimalPoint) = 0 Then
                    tmpProduct = rowCLoad("mcode").ToString
                Else
                    tmpProduct = rowCLoad("acode").ToString
                End If
                row_count = GetIONHandForProductAndSerial(adjusted_serial, tmpProduct, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
            Else
                row_count = GetIONHandForSerial(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, LocalDataSet, rowIONHand)
            End If

            ' Same merge as in the branches above, except that the non-letter case keeps up to ten
            ' characters from position 6. Current "AAAAABBBBBCC" with scan "CCCCC" gives
            ' "CCCCCBBBBBCC".
            If Left$(rowCLoad("acode").ToString, 1) >= "A" Then
                XXlocn = Left$(rowIONHand("location").ToString, 5) & Left$(newStockTakeLocation, 5)
            Else
                XXlocn = Left$(newStockTakeLocation, 5) & Mid$(rowIONHand("location").ToString, 6, 10)
            End If
            If XXlocn <> rowIONHand("location").ToString Then
                'add stoc move row optional barcode
                whCmd.CommandText = "select * from ion_hand_move where 1=0"
                whDataAdapter.SelectCommand = whCmd
                whDataAdapter.Fill(LocalDataSet, "ion_hand_move")
                rowLocalMove = LocalDataSet.Tables("ion_hand_move").NewRow
                rowLocalMove("product") = rowIONHand("product").ToString
                rowLocalMove("shipment_serial") = adjusted_serial
                rowLocalMove("description") = rowIONHand("description").ToString
                rowLocalMove("move_type") = "STKTK"
                rowLocalMove("move_date") = stk_date
                rowLocalMove("move_time") = stk_time
                rowLocalMove("new_location") = XXlocn
                rowLocalMove("old_location") = rowIONHand("location").ToString
                rowLocalMove("move_user") = X_login
                rowLocalMove("barcode") = barcode
                LocalDataSet.Tables("ion_hand_move").Rows.Add(rowLocalMove)
                whDataAdapter.Update(LocalDataSet, "ion_hand_move")
                'MOVE stock on ion_hand
                row_count = UpdateIONHandForSerialAndProduct(adjusted_serial, Me.iuser_year_no.ToString(), Me.iuser_period, rowIONHand("product").ToString, XXlocn)
                ' Unlike the zapped branches, this sets IOHOldLocation only when the location
                ' actually changed.
                stocktakeRequest.IOHOldLocation = XXlocn

            End If
            Return stocktakeRequest

        Finally
            Me.whConn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Inserts a positional x02_zapped row whose first column is the literal 0, followed by
    ''' barcode, scanned location, inventory location or marker text, store, today's date, "HH:mm"
    ''' time and user. Returns the number of rows affected. whCmd must already be bound to the open
    ''' connection.
    ''' </summary>
    Private Function X02ZappedAdd(ByVal barcode As String, ByVal location As String, ByVal inv_locn As String, ByVal store As String, ByVal user As String) As Long
        whSQL = "insert into x02_zapped values (0, @w_shipment_serial, @w_location, @w_inv_location, @w_inv_store, @w_date, @w_time, @x_user)"
        whCmd.CommandText = whSQL
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("w_shipment_serial", barcode)
        whCmd.Parameters.AddWithValue("@w_location", location)
        whCmd.Parameters.AddWithValue("@w_inv_location", inv_locn)
        whCmd.Parameters.AddWithValue("@w_inv_store", store)
        whCmd.Parameters.Add("@w_date", Data.SqlDbType.DateTime).Value = System.DateTime.Today
        whCmd.Parameters.AddWithValue("@w_time", Date.Now.ToString("HH:mm"))
        whCmd.Parameters.AddWithValue("@x_user", user)
        Return whCmd.ExecuteNonQuery()
    End Function
    ''' <summary>
    ''' Inserts a positional x02_zap_log row: barcode, scanned location, the ion_hand location or a
    ''' marker such as "NOTFOUND", "X ZAP", "NOONHAND" or "MULTIPLE", date, "HH:mm" time and user.
    ''' Returns the number of rows affected.
    ''' </summary>
    Private Function X02ZapLogAdd(ByVal shipment As String, ByVal location As String, ByVal inv_locn As String, ByVal user As String) As Long
        whSQL = "insert into x02_zap_log values (@w_shipment_serial, @w_location, @w_inv_location, @w_date, @w_time, @x_user)"
        whCmd.CommandText = whSQL
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@w_shipment_serial", shipment)
        whCmd.Parameters.AddWithValue("@w_location", location)
        whCmd.Parameters.AddWithValue("@w_inv_location", inv_locn)
        whCmd.Parameters.Add("@w_date", Data.SqlDbType.DateTime).Value = System.DateTime.Today
        whCmd.Parameters.AddWithValue("@w_time", Date.Now.ToString("HH:mm"))
        whCmd.Parameters.AddWithValue("@x_user", user)
        Return whCmd.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Sets the location of every x02_cont_load row with this barcode. It returns 0, without an
    ''' error, when no row matches.
    ''' </summary>
    Private Function UpdateX02ContLoadLocation(ByVal barcodeToFind As String, ByVal newLocation As String) As Long
        whSQL = "update x02_cont_load set location = @p_location where (barcode = @p_shipment_serial)"
        whCmd.CommandText = whSQL
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_location", newLocation)
        whCmd.Parameters.AddWithValue("@p_shipment_serial", barcodeToFind)
        Return whCmd.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Moves every ion_hand row matching the serial, product and period. The year arrives as text
    ''' while the period arrives as a Long, and both are sent as parameters.
    ''' </summary>
    Private Function UpdateIONHandForSerialAndProduct(ByVal parmShipmentSerial As String, ByVal parmIYearNo As String, ByVal parmIPeriod As Long, ByVal parmProduct As String, ByVal newLocation As String) As Long
        whCmd.CommandText = "update ion_hand set location = @p_location where (shipment_serial = @p_shipment_serial ) and year_no = @p_iuser_yearno and period = @p_iuser_period and product = @p_product"
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_location", newLocation)
        whCmd.Parameters.AddWithValue("@p_shipment_serial", parmShipmentSerial)
        whCmd.Parameters.AddWithValue("@p_iuser_yearno", parmIYearNo)
        whCmd.Parameters.AddWithValue("@p_iuser_period", parmIPeriod)
        whCmd.Parameters.AddWithValue("@p_product", parmProduct)
        Return whCmd.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Reads the period's ion_hand rows for a serial into "w_ion_hand" and hands back the first one
    ''' through workingRow.
    ''' </summary>
    Private Function GetIONHandForSerial(ByVal serialToFind As String, ByVal iYearNo As String, ByVal iPeriod As Long, ByRef destinationDataSet As DataSet, ByRef workingRow As DataRow) As Long
        Return Me.GetIONHandForSerialBase(serialToFind, iYearNo, iPeriod, destinationDataSet, "w_ion_hand", workingRow)
    End Function

    ''' <summary>
    ''' Returns the number of rows the serial has in the period. It fills "w_ion_hand_count" so that
    ''' "w_ion_hand" and the caller's working row are left alone. The Static row only satisfies the
    ''' ByRef parameter.
    ''' </summary>
    Protected Function GetIONHandCountForSerial(ByVal serialToFind As String, ByVal iYearNo As String, ByVal iPeriod As Long, ByRef destinationDataSet As DataSet) As Long
        Static aRow As DataRow
        Return Me.GetIONHandForSerialBase(serialToFind, iYearNo, iPeriod, destinationDataSet, "w_ion_hand_count", aRow)
    End Function

    ''' <summary>
    ''' The table is dropped before each fill, so Rows(0) is this query's first row rather than rows
    ''' appended to an earlier result. workingRow changes only when rows are found; with none, the
    ''' caller's earlier row remains. The adapter's SelectCommand becomes whCmd.
    ''' </summary>
    Private Function GetIONHandForSerialBase(ByVal serialToFind As String, ByVal iYearNo As String, ByVal iPeriod As Long, ByRef destinationDataSet As DataSet, ByVal LocalTableName As String, ByRef workingRow As DataRow) As Long
        Dim rval As Long
        whSQL = "select * from ion_hand where (shipment_serial = @p_shipment_serial) and year_no = @p_iuser_yearno and period = @p_iuser_period"
        whCmd.CommandText = whSQL
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_shipment_serial", serialToFind)
        whCmd.Parameters.AddWithValue("@p_iuser_yearno", iYearNo)
        whCmd.Parameters.AddWithValue("@p_iuser_period", iPeriod)
        whDataAdapter.SelectCommand = whCmd
        If destinationDataSet.Tables.Contains(LocalTableName) Then
            ' remove local table if exists
            destinationDataSet.Tables.Remove(LocalTableName)
        End If
        rval = whDataAdapter.Fill(destinationDataSet, LocalTableName)
        If rval <> 0 Then
            ' should only be one present--- return first item
            workingRow = destinationDataSet.Tables(LocalTableName).Rows(0)
        End If
        Return rval
    End Function

    ''' <summary>
    ''' Same approach as GetIONHandForSerialBase with an extra product filter, always writing to
    ''' "w_ion_hand".
    ''' </summary>
    Private Function GetIONHandForProductAndSerial(ByVal serialToFind As String, ByVal productToFind As String, ByVal iYearNo As String, ByVal iPeriod As Long, ByRef destinationDataSet As DataSet, ByRef workingRow As DataRow) As Long
        Dim returnValue As Long

        whSQL = "select * from ion_hand where (shipment_serial = @p_shipment_serial and product = @p_product) and year_no = @p_iuser_yearno and period = @p_iuser_period"
        whCmd.CommandText = whSQL
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_shipment_serial", serialToFind)
        whCmd.Parameters.AddWithValue("@p_product", productToFind)
        whCmd.Parameters.AddWithValue("@p_iuser_yearno", iYearNo)
        whCmd.Parameters.AddWithValue("@p_iuser_period", iPeriod)
        whDataAdapter.SelectCommand = whCmd
        If destinationDataSet.Tables.Contains("w_ion_hand") Then
            destinationDataSet.Tables.Remove("w_ion_hand")
        End If
        returnValue = whDataAdapter.Fill(destinationDataSet, "w_ion_hand")
        If returnValue <> 0 Then
            workingRow = destinationDataSet.Tables("w_ion_hand").Rows(0)
        End If
        Return returnValue
    End Function


    ''' <summary>
    ''' Routes to one list builder by listType. An unrecognised type returns a new empty message, so
    ''' none of the request's fields are echoed back.
    ''' </summary>
    <WebMethod(MessageName:="GetListOf")> _
    <SoapDocumentMethod(Action:="http://Cylatia.Web.SCWS.ServiceImplementation/2009/01/GetListOf", ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function GetListOf(ByVal listType As WarehouseQueryMessage.warehouseListType, _
                              ByVal whListRequest As WarehouseQueryMessage) As WarehouseQueryMessage
        Select Case listType

            Case WarehouseQueryMessage.warehouseListType.ACTIVERUNSONLY
                Return GetActiveRuns(whListRequest, False)

            Case WarehouseQueryMessage.warehouseListType.ACTIVERUNSWITHMAXLOADSEQUENCE
                Return GetActiveRuns(whListRequest, True)

            Case WarehouseQueryMessage.warehouseListType.YORKBARSTORE
                Return GetStoresAndLocations(whListRequest)

            Case WarehouseQueryMessage.warehouseListType.CONTAINERSTATUS
                Return GetContainerStatus(whListRequest)

            Case Else
                Return New WarehouseQueryMessage
        End Select
    End Function


    ''' <summary>
    ''' Adds a scanned item to a truck run. A Barcode beginning "ZZ" adds a placeholder load row for
    ''' the whole job. Any other non-empty Barcode is resolved to a serial, checked against the job,
    ''' placed on the run, and the order, x02_cont_load, ion_hand and x02_truck_load are updated. An
    ''' empty Barcode is an admin load that echoes values back. Before each Update the adapter's
    ''' text is switched and RefreshSchema is called, so the builder targets the right table.
    ''' </summary>
    <WebMethod(MessageName:="AddItemToRun")> _
    <SoapDocumentMethod(Action:="http://Cylatia.Web.SCWS.ServiceImplementation/2009/01/AddItemToRun", ParameterStyle:=SoapParameterStyle.Bare)> _
    Public Function AddItemToRun(ByVal whRunRequest As WarehouseQueryMessage) As WarehouseQueryMessage

        Dim LocalDataSet As New DataSet
        Dim truckcmdbuilder As New SqlClient.SqlCommandBuilder(whDataAdapter)
        Dim run_created As Boolean = False

        Me.initDBConnection()

        ' Creates the adapter's SelectCommand and sets the year and period that the ion_hand
        ' lookup later relies on. It runs before the Try block.
        Me.GetIUSERYearAndPeriod(LocalDataSet)
        Dim row_run As DataRow
        Dim row_truck_load As DataRow

        Dim invoice As String
        Dim have_serial As Long
        Dim barcode As String
        Dim run_id As String

        Dim status_change_time As Date

        Dim serial As String
        Dim check_it As Long
        Dim X_invoice As String

        Try
            whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.LOADGENERALFAULT
            ' IOHQtyCommitted carries the caller's current highest load sequence, so a caller at 4
            ' gives a new row sequence 5.
            Dim MAX_LOAD_SEQ As Long = whRunRequest.IOHQtyCommitted + 1
            serial = whRunRequest.Barcode
            invoice = Left$(whRunRequest.Invoice, 6)
            ' RunID is changed to upper case, so "r12" becomes "R12", and it is echoed back in the
            ' reply as well as used for the oruns queries.
            whRunRequest.RunID = sysFunction.nz(whRunRequest.RunID, "").ToString.ToUpper

            run_id = whRunRequest.RunID

            If Left$(serial, 2) = "ZZ" Then
                ' display items to be loaded
                barcode = invoice

                ' The job's oinvoices row must exist; otherwise the call ends as INVNOTFOUND
                ' before anything is written.
                have_serial = GetOinvoicesForInvoice(barcode, LocalDataSet)
                If have_serial = 0 Then
                    whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.INVNOTFOUND
                    whRunRequest.ResultMessage = "Invoice not found"
                    Return whRunRequest
                End If

                ' need to set invoice variable as barcode has been replaced by item variable.
                X_invoice = barcode
                ' If the job is not on this run, any other oruns row for the invoice is deleted
                ' and reported in ResultMessage, and run_created switches the success code to the
                ' NEWRUN variant.
                have_serial = GetOruns(X_invoice, run_id, LocalDataSet, "w_oruns")
                If have_serial = 0 Then
                    have_serial = GetOruns(X_invoice, "", LocalDataSet, "x_old_run")
                    If have_serial <> 0 Then
                        run_created = True
                        whRunRequest.ResultMessage = "Job " & X_invoice & " removed from run " & Trim(LocalDataSet.Tables("x_old_run").Rows(0)("run_id").ToString)
                        ' delete it
                        whCmd = New SqlCommand("delete from oruns where invoice = @p_invoice", whConn)
                        whCmd.Parameters.Clear()
                        whCmd.Parameters.AddWithValue("@p_invoice", X_invoice)
                        have_serial = whCmd.ExecuteNonQuery
                    End If

                    ' Another row already on the run supplies run_date and run_carrier1, which
                    ' Rows(0) assumes exists. run_carrier3 takes characters 11 to 20 of the job's
                    ' carrier, so "AAAAAAAAAABBBBBBBBBB" gives "BBBBBBBBBB". The w_oruns table
                    ' exists with its schema even when the earlier GetOruns fill returned no rows.
                    have_serial = GetOruns("", run_id, LocalDataSet, "x_oruns")
                    row_run = LocalDataSet.Tables("w_oruns").NewRow
                    row_run("run_id") = run_id
                    row_run("invoice") = X_invoice
                    row_run("run_date") = LocalDataSet.Tables("x_oruns").Rows(0)("run_date")
                    row_run("run_carrier1") = LocalDataSet.Tables("x_oruns").Rows(0)("run_carrier1")
                    GetOinvoicesForInvoice(X_invoice, LocalDataSet, "x_oinvoices")
                    row_run("run_carrier3") = Mid$(LocalDataSet.Tables("x_oinvoices").Rows(0)("carrier").ToString, 11, 10)
                    row_run("check_flag") = "A"
                    row_run("checked") = "Y"
                    row_run("this_id") = 0
                    row_run("no_packs") = 0
                    LocalDataSet.Tables("w_oruns").Rows.Add(row_run)
                    ' The select text is switched before RefreshSchema so that the builder's
                    ' INSERT targets oruns rather than the table it was built for last.
                    whDataAdapter.SelectCommand.CommandText = "select * from oruns where 1=0"
                    truckcmdbuilder.RefreshSchema()
                    whDataAdapter.Update(LocalDataSet, "w_oruns")
                End If

                GetOinvoicesForInvoice(invoice, LocalDataSet, "w_oinvoices")
                ' The placeholder row stores the "ZZ" value as its shipment_serial. Its reply
                ' fields mcode, material and barcode are unset, so they read as empty text.
                whCmd = New SqlCommand("select * from x02_truck_load where 1=0", whConn)
                whDataAdapter.SelectCommand = whCmd
                whDataAdapter.Fill(LocalDataSet, "w_truck_load")

                row_truck_load = LocalDataSet.Tables("w_truck_load").NewRow
                row_truck_load("invoice") = invoice
                row_truck_load("shipment_serial") = serial
                row_truck_load("debtor") = LocalDataSet.Tables("w_oinvoices").Rows(0)("debtor")
                row_truck_load("carrier") = LocalDataSet.Tables("w_oinvoices").Rows(0)("carrier")
                status_change_time = Now
                row_truck_load("load_seq") = MAX_LOAD_SEQ
                ' pack_date holds the date part, while pack_time holds the full current date and
                ' time.
                row_truck_load("pack_date") = New System.Data.SqlTypes.SqlDateTime(status_change_time.Date)
                row_truck_load("pack_time") = New System.Data.SqlTypes.SqlDateTime(status_change_time.ToLocalTime)
                row_truck_load("run_id") = run_id
                With whRunRequest
                    .IOHQtyCommitted = Long.Parse(row_truck_load("load_seq").ToString)
                    .IOHGeneralProduct = Trim(row_truck_load("mcode").ToString)
                    .IOHDescription = Trim(row_truck_load("material").ToString)
                    .IOHSerial = row_truck_load("barcode").ToString
                End With
                ' Trace: a caller sending 4 gets a row with sequence 5, the counter becomes 6, and
                ' the reply carries 6.
                MAX_LOAD_SEQ = MAX_LOAD_SEQ + 1
                LocalDataSet.Tables("w_truck_load").Rows.Add(row_truck_load)

                whDataAdapter.SelectCommand.CommandText = "select * from x02_truck_load where 1=0"
                truckcmdbuilder.RefreshSchema()

                whDataAdapter.Update(LocalDataSet, "w_truck_load")

                whRunRequest.IOHQtyCommitted = MAX_LOAD_SEQ
                whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.TRUCKLOADOK
                If run_created Then
                    whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.TRUCKLOADOK_NEWRUN
                End If
                Return whRunRequest
            End If

            whDataAdapter.SelectCommand.CommandText = "select * from x02_truck_load where 1=0"
            ' FillSchema gives the table its columns without reading any rows, so a blank load row
            ' can be built before the scan is resolved.
            whDataAdapter.FillSchema(LocalDataSet, SchemaType.Source, "x02_truck_load")
            row_truck_load = LocalDataSet.Tables("x02_truck_load").NewRow
            If serial <> "" Then
                ' does serial corresponds to job in whRunRequest
                row_truck_load("barcode") = serial
                ' barcode keeps the first 11 characters. Only scans longer than 9 are looked up in
                ' x02_cont_load; a found row turns serial into that row's invoice.
                barcode = Mid$(serial, 1, 11)
                ' TEST FOR 2 DIGIT ZERO PACK code
                If serial.Length > 9 Then
                    ' This is a barcode OR SHORT Serial ---- set to barcode for later use
                    Dim final_serial As String
                    Dim final_inv As String

                    whSQL = "select * from x02_cont_load where barcode = @p_shipment_serial"
                    whDataAdapter.SelectCommand.CommandText = whSQL
                    whDataAdapter.SelectCommand.Parameters.Clear()
                    whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_shipment_serial", barcode)
                    have_serial = whDataAdapter.Fill(LocalDataSet, "w_cont_load")
                    If have_serial = 0 Then
                        ' try to see if the search is for an abbreviated 2 digit zero serial ... 
                        final_inv = Mid$(barcode, 6)
                        ' Fallback: characters 6 onward of the barcode are looked up as an
                        ' olineitems shipment_serial. With no hit, serial becomes the first 6
                        ' characters when the barcode starts with a character below "A" and the
                        ' first 7 otherwise, so "1234567890" gives "123456" and "A234567890" gives
                        ' "A234567".
                        whSQL = "select distinct invoice from olineitems where shipment_serial = @p_shipment_serial"
                        whDataAdapter.SelectCommand.CommandText = whSQL
                        whDataAdapter.SelectCommand.Parameters.Clear()
                        whDataAdapter.SelectCommand.Parameters.AddWithValue("@p_shipment_serial", final_inv)
                        have_serial = whDataAdapter.Fill(LocalDataSet, "x_olineitems")
                        If have_serial > 0 Then
                            ' confirmed - it's a 2 cipher zero serial 
                            final_serial = Mid$(serial, 6)
                            ' barcode holds the first 11 characters of serial, so final_serial
                            ' differs from final_inv only when the scan is longer than 11. The
                            ' barcode is then rebuilt from characters 6 onward of the scan
                            ' followed by characters 7 onward of the barcode.
                            If final_serial <> final_inv Then
                                ' serial has been modified
                                barcode = final_serial & Mid$(barcode, 7)
                            End If
                        Else
                            ' no need to check length of serial as it has already biased into length 9 & 10
                            If Left(barcode, 1) < "A" Then
                                serial = Left$(barcode, 6)
                            Else
                                serial = Left$(barcode, 7)
                            End If
                        End If
                    Else
                        ' barcode was found in cont_load
                        serial = Trim(LocalDataSet.Tables("w_cont_load").Rows(0)("invoice").ToString)
                    End If
                End If
                X_invoice = ""
                ' Because of the descending inv_date order, Rows(0) is the most recent invoice for
                ' the serial. An unknown serial gives SERIALNOTIN, and a different latest invoice
                ' gives SERIALNOTINJOB with the details.
                have_serial = GetLocalTable("select distinct invoice, inv_date from olineitems where shipment_serial = ? order by inv_date desc", LocalDataSet, "x_olineitems", serial)
                If have_serial = 0 Then
                    'not found - error
                    whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.SERIALNOTIN
                    whRunRequest.ResultMessage = "Serial number not found in order"
                    Return whRunRequest
                End If
                X_invoice = Trim(LocalDataSet.Tables("x_olineitems").Rows(0)("invoice").ToString)
                If X_invoice <> invoice Then
                    whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.SERIALNOTINJOB
                    whRunRequest.ResultMessage = "Serial not on job (inv: " & X_invoice & vbNewLine & " job:" & invoice & vbNewLine & " barcode:" & whRunRequest.Barcode & vbNewLine & " run:" & whRunRequest.RunID & ")"
                    Return whRunRequest
                End If
                row_truck_load("invoice") = invoice

                row_truck_load("shipment_serial") = serial
                ' This ensures the job is on the run, with the same delete-and-recreate steps as
                ' the "ZZ" branch: the old run is reported, and a template row from the run
                ' supplies the date and carrier.
                have_serial = GetOruns(invoice, run_id, LocalDataSet, "w_oruns")
                If have_serial = 0 Then
                    'create a run if it does not exist
                    have_serial = GetLocalTable("select * from oruns where invoice = ?", LocalDataSet, "x_old_run", invoice)
                    If have_serial <> 0 Then
                        ' indicate removal of job from run 
                        whRunRequest.ResultMessage = "Job " & invoice & " on run " & Trim(LocalDataSet.Tables("x_old_run").Rows(0)("run_id").ToString) & " was removed"
                        run_created = True
                        ' delete it
                        whCmd = New SqlCommand("delete from oruns where invoice = @p_invoice", whConn)
                        whCmd.Parameters.Clear()
                        whCmd.Parameters.AddWithValue("@p_invoice", invoice)
                        have_serial = whCmd.ExecuteNonQuery
                    End If

                    have_serial = GetOruns("", run_id, LocalDataSet, "x_oruns")
                    row_run = LocalDataSet.Tables("w_oruns").NewRow
                    row_run("run_id") = run_id
                    row_run("invoice") = invoice
                    row_run("run_date") = LocalDataSet.Tables("x_oruns").Rows(0)("run_date")
                    row_run("run_carrier1") = LocalDataSet.Tables("x_oruns").Rows(0)("run_carrier1")
                    GetOinvoicesForInvoice(invoice, LocalDataSet, "x_oinvoices")
                    row_run("run_carrier3") = Mid$(LocalDataSet.Tables("x_oinvoices").Rows(0)("carrier").ToString, 11, 10)
                    row_run("check_flag") = "A"
                    row_run("checked") = "Y"
                    row_run("this_id") = 0
                    row_run("no_packs") = 0
                    LocalDataSet.Tables("w_oruns").Rows.Add(row_run)
                    whDataAdapter.SelectCommand.CommandText = "select * from oruns where 1=0"
                    truckcmdbuilder.RefreshSchema()
                    whDataAdapter.Update(LocalDataSet, "w_oruns")
                End If

                ' serial is reset to the first 11 scanned characters for the barcode lookup that
                ' follows.
                serial = sysFunction.nz(barcode, "")

                check_it = 0
                ' A 10-character value missing from x02_cont_load is rebuilt, so "1234567890"
                ' becomes "12345670890". Longer values are cut to 11. If there is still no row,
                ' the call ends as CONTLOADMISSING; otherwise acode, mcode and material are copied
                ' and serial becomes the row's invoice.
                If serial.Length > 9 Then
                    If serial.Length = 10 Then
                        have_serial = GetLocalTable("select * from x02_cont_load where barcode = ?", LocalDataSet, "w_cont_load", serial)
                        If have_serial = 0 Then
                            ' adjust serial just in case it barcode from around end of last year 2008 & early 2009 ..
                            ' use 8 digit code instead of 9 digits to check for barcodes  called 9###NNNNN instead of 9####NNNN
                            serial = Left(serial, 7) & "0" & Mid$(serial, 8, 3)
                        End If
                    Else
                        serial = Left$(serial, 11)
                    End If
                    ' have a barcode - so shorten it to 11 characters - remove pack qualifier
                    have_serial = GetLocalTable("select * from x02_cont_load where barcode = ?", LocalDataSet, "w_cont_load", serial)
                    If have_serial = 0 Then
                        ' barcode not found 
                        whRunRequest.ResultMessage = "BARCODE NOT FOUND"
                        whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONTLOADMISSING
                        Return whRunRequest
                    End If
                    row_truck_load("acode") = Trim(sysFunction.nz(LocalDataSet.Tables("w_cont_load").Rows(0)("acode").ToString, ""))
                    row_truck_load("mcode") = Trim(sysFunction.nz(LocalDataSet.Tables("w_cont_load").Rows(0)("mcode").ToString, ""))
                    row_truck_load("material") = Trim(sysFunction.nz(LocalDataSet.Tables("w_cont_load").Rows(0)("material").ToString, ""))
                    serial = Trim(LocalDataSet.Tables("w_cont_load").Rows(0)("invoice").ToString)
                Else
                    'must be a serial not a barcode & must be invalid length
                    'need to create acode & mcode fields. 
                    'ultimately the item will have to be scanned for loading which will invariably require a query on the item 
                    'by the message type switch - then if acode & mcode fields have a valid value, then they can be loaded into x02_load
                    'return invoice values for possible selection from multiple invoices
                    whRunRequest.IOHSerial = serial
                    ' A scan of 9 or fewer characters loads nothing. The job's barcodes are listed
                    ' so the handheld can scan one of them, with GENERALFAULT when the list is
                    ' empty.
                    whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.LOADMULTIPLESERIALS
                    If Not Me.GetBarcodesForSerial(serial, whRunRequest, whDataAdapter) Then
                        whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.GENERALFAULT
                    End If
                    whRunRequest.ResultMessage = "MULTIPLE SERIALS FOUND"
                    Return whRunRequest
                End If

                have_serial = GetLocalTable("select * from oinvoices where invoice = ?", LocalDataSet, "w_oinvoices", invoice)
                row_truck_load("debtor") = Trim(LocalDataSet.Tables("w_oinvoices").Rows(0)("debtor").ToString)
                row_truck_load("carrier") = Trim(LocalDataSet.Tables("w_oinvoices").Rows(0)("carrier").ToString)

                'order status etc
                status_change_time = Date.Now
                ' At this point X_invoice has already been checked to equal invoice, so this marks
                ' the job's row on this run with check_flag 'L'.
                whCmd = New SqlCommand("update oruns set check_flag = 'L' where invoice = @p_inv and run_id = @p_run", whConn)
                whCmd.Parameters.Clear()
                whCmd.Parameters.AddWithValue("@p_inv", X_invoice)
                whCmd.Parameters.AddWithValue("@p_run", run_id)
                whCmd.ExecuteNonQuery()


                ' The comparison is between strings: a status that sorts below "53LO", such as
                ' "39CO", is raised to "53LO" and its previous value is logged, while "54" sorts
                ' above "53LO" and is left unchanged.
                If Trim(LocalDataSet.Tables("w_oinvoices").Rows(0)("order_status").ToString) < "53LO" Then
                    whCmd.CommandText = "update oinvoices set order_status = '53LO' where invoice = @p_invoice"
                    whCmd.Parameters.Clear()
                    whCmd.Parameters.AddWithValue("@p_invoice", invoice)
                    whCmd.ExecuteNonQuery()

                    ' The insert is positional, so the values must follow the ostatus_log column
                    ' order: job, debtor, old status, '53LO', date, user, time.
                    whCmd.CommandText = "insert into ostatus_log values (@w_jobno, @dr, @stat, '53LO', @a_date, @a_user ,@a_time)"
                    status_change_time = Date.Now
                    With whCmd.Parameters
                        .Clear()
                        .AddWithValue("@w_jobno", invoice)
                        .AddWithValue("@dr", LocalDataSet.Tables("w_oinvoices").Rows(0)("debtor"))
                        .AddWithValue("@stat", LocalDataSet.Tables("w_oinvoices").Rows(0)("order_status"))
                        .Add("@a_date", Data.SqlDbType.DateTime).Value = status_change_time.Date
                        .AddWithValue("@a_user", whRunRequest.login)
                        .Add("@a_time", Data.SqlDbType.VarChar).Value = status_change_time.ToString("HH:mm")
                    End With
                    whCmd.ExecuteNonQuery()
                End If

                ' Every x02_cont_load row whose invoice equals the resolved shipment serial moves
                ' to 'TRUCK'.
                whCmd.CommandText = "update x02_cont_load set location = 'TRUCK' where invoice = @p_cont_load_inv"
                whCmd.Parameters.Clear()
                whCmd.Parameters.AddWithValue("@p_cont_load_inv", row_truck_load("shipment_serial"))
                whCmd.ExecuteNonQuery()

                ' The ion_hand row comes back through row_run. Its first five location characters
                ' become "TRUCK", so "AAAAABBBBB" becomes "TRUCKBBBBB". The builder then writes
                ' this change after the select is switched to ion_hand.
                GetIONHandForSerial(Trim(row_truck_load("shipment_serial").ToString), iuser_year_no.ToString(), iuser_period, LocalDataSet, row_run)
                row_run("location") = "TRUCK" & Mid$(row_run("location").ToString, 6)

                whDataAdapter.SelectCommand.CommandText = "select * from ion_hand where 1=0"
                truckcmdbuilder.RefreshSchema()
                whDataAdapter.Update(LocalDataSet, "w_ion_hand")
                serial = ""

                row_truck_load("load_seq") = MAX_LOAD_SEQ
                row_truck_load("pack_date") = status_change_time.Date.ToShortDateString
                row_truck_load("pack_time") = status_change_time.ToString("HH:mm")
                row_truck_load("pack_time") = whRunRequest.login
                row_truck_load("run_id") = run_id
                'check whether we have item already loaded.
                have_serial = GetLocalTable("select * from x02_truck_load where run_id = ? and barcode = ?", LocalDataSet, "x_truck_load", run_id, row_truck_load("barcode"))
                If have_serial = 0 Then
                    'add new load
                    MAX_LOAD_SEQ = MAX_LOAD_SEQ + 1
                    whRunRequest.IOHQtyCommitted = MAX_LOAD_SEQ
                    LocalDataSet.Tables("x02_truck_load").Rows.Add(row_truck_load)
                    whDataAdapter.SelectCommand.CommandText = "select * from x02_truck_load where 1=0"
                    truckcmdbuilder.RefreshSchema()
                    whDataAdapter.Update(LocalDataSet, "x02_truck_load")
                Else
                    'reload existing record
                    row_truck_load = LocalDataSet.Tables("x_truck_load").Rows(0)
                End If
                With whRunRequest
                    .IOHQtyCommitted = Long.Parse(row_truck_load("load_seq").ToString, Globalization.NumberStyles.AllowDecimalPoint)
                    .IOHGeneralProduct = Trim(row_truck_load("mcode").ToString)
                    .IOHDescription = Trim(row_truck_load("material").ToString)
                    .IOHSerial = Trim(row_truck_load("barcode").ToString)
                End With
                whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.LOADOK
                If run_created Then
                    whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.LOADOK_NEWRUN
                End If
                Return whRunRequest
            Else
                'SERIAL IS EMPTY STRING i.e. ADMIN LOAD - NO ON LOAD !
                ' BUT IT STILL MUST HAVE A JOB NUMBER (invoice value) - 
                '        A) IN CONT_LOAD
                ' REQUIRES ORDER TO BE ON 02_Manifest & olineitems again blocked on 02_manifest PRE_SHIP
                ' Nothing is loaded, so the reply carries the empty load row and the sequence as sent.
                row_run = row_truck_load
                row_run("load_seq") = whRunRequest.IOHQtyCommitted

                With whRunRequest
                    .IOHQtyCommitted = Long.Parse(row_run("load_seq").ToString, Globalization.NumberStyles.AllowDecimalPoint)
                    .IOHGeneralProduct = Trim(row_run("mcode").ToString)
                    .IOHDescription = Trim(row_run("material").ToString)
                    .IOHSerial = Trim(row_run("barcode").ToString)
                End With
                whRunRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.ADMINLOADOK
                Return whRunRequest
            End If

        Finally
            Me.whConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads a scanned item, and with it the rest of its job, onto the container named in RunID. In
    ''' order, it checks that the job exists, that the barcode is in x02_cont_load and belongs to
    ''' the job, the order status, the store against the container's destination, any other
    ''' container already on the manifest, and whether the item is already loaded. Each ctrOverride
    ''' flag lets the matching check pass, and the already-loaded override unloads the item instead.
    ''' Success stamps the load fields, the manifest and the container status.
    ''' </summary>
    <WebMethod(MessageName:="AddItemToContainer")> _
    <SoapDocumentMethod(Action:="http://Cylatia.Web.SCWS.ServiceImplementation/2009/01/AddItemToContainer", ParameterStyle:=SoapParameterStyle.Bare)> _
    Public Function AddItemToContainer(ByVal whCntnrRequest As WarehouseQueryMessage) As WarehouseQueryMessage

        Dim LocalDataSet As New DataSet
        ' GetLocalTable drops and refills tables by name, so a lookup through ldstables always
        ' finds the most recent fill.
        Dim ldstables As DataTableCollection = LocalDataSet.Tables

        Dim lstBoxes As Long
        Dim lstSQLCriteria1 As String
        Dim lstSQLCriteria2 As String

        Dim retCRows As Long
        Dim X_invoice As String
        Dim container As String
        Dim return_value As Long
        Dim row_run As DataRow
        Dim serial As String
        Dim invoice As String
        Dim item_datetime As Date
        Dim item_time As String

        ' The job is the first six characters of Invoice. The full Barcode is the key for the
        ' x02_cont_load updates.
        invoice = Left$(whCntnrRequest.Invoice, 6)
        serial = whCntnrRequest.Barcode

        Me.initDBConnection()

        Dim truckcmdbuilder As New SqlClient.SqlCommandBuilder(whDataAdapter)
        whCntnrRequest.ResultMessage = "Default Message"

        container = whCntnrRequest.RunID
        Try
            whSQL = "select * " & _
                  "from x02_container " & _
                  "where container = ? "
            ' The container row is kept in w_cont for its destination, store, vessel and eta_date,
            ' which are read from Rows(0) later.
            retCRows = Me.GetLocalTable(whSQL, LocalDataSet, "w_cont", container)
            retCRows = Me.GetLocalTable("select * from oinvoices where invoice = ?", LocalDataSet, "w_oinvoices_count", invoice)
            If retCRows = 0 Then
                whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONTAINERJOBNOTFOUND
                whCntnrRequest.ResultMessage = "Invoice not found"
                Return whCntnrRequest
            End If
            whCmd = Nothing

            ' and serial needs to be on 02_SHIPLINES :::: or if exists on olineitems - in which case still must be transported to
            ' circus for recording in case of claim......
            retCRows = Me.GetLocalTable("select * from x02_cont_load where barcode = ?", LocalDataSet, "w_cont_load", whCntnrRequest.Barcode)
            If retCRows <> 0 Then
                ' x02_load exists .. check which job it's on ...
                retCRows = Me.GetLocalTable("select * from olineitems where shipment_serial = ?", LocalDataSet, "w_olineitems", ldstables("w_cont_load").Rows(0)("invoice"))
                If retCRows = 0 Then
                    X_invoice = "-1"
                Else
                    X_invoice = Trim(ldstables("w_olineitems").Rows(0)("invoice").ToString)
                End If
                If X_invoice <> invoice Then
                    whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.ITEMONOTHERJOB
                    whCntnrRequest.ResultMessage = "Serial not on job (inv: " & X_invoice & vbNewLine & " job:" & invoice & ")"
                    Return whCntnrRequest
                End If
            Else
                whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.BARCODENOTFOUND
                whCntnrRequest.ResultMessage = "Barcode not found"
                Return whCntnrRequest
            End If
            whCmd = Nothing

            ' we know that barcode exists - need to check order-status & whether it's been loaded on cont before...
            retCRows = Me.GetLocalTable("select * from oinvoices where invoice = ?", LocalDataSet, "w_oinvoices", invoice)
            If retCRows = 0 Then
                whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONTAINERJOBNOTFOUND
                whCntnrRequest.ResultMessage = "No invoice record!"
                Return whCntnrRequest
            Else
                ' The limits are compared as strings: "2A" sorts below "3" and "54X" above "54",
                ' so both are rejected, while "53LO" passes. ctrOverrideInvStatus skips the check.
                If (Trim(ldstables("w_oinvoices").Rows(0)("order_status").ToString) < "3" Or Trim(ldstables("w_oinvoices").Rows(0)("order_status").ToString) > "54") And whCntnrRequest.ctrOverrideInvStatus = False Then
                    whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.INVSTATUSINVALID
                    whCntnrRequest.ResultMessage = "Status invalid - " & Trim(ldstables("w_oinvoices").Rows(0)("order_status").ToString) & " - Override?"
                    Return whCntnrRequest
                End If
            End If
            ' change order_status if required
            ' first, check whether it's a PERTH order 
            If (Trim(ldstables("w_cont").Rows(0)("destination").ToString)) = "PER" Then
                ' check that it's a Perth AUSPER store
                If (Trim(ldstables("w_oinvoices").Rows(0)("store").ToString)) <> "AUSPER" And whCntnrRequest.ctrOverridePerthDebtor = False Then
                    ' A container whose destination is "PER" accepts only jobs whose store is
                    ' "AUSPER", unless ctrOverridePerthDebtor is set.
                    whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.INVSTOREINVALID
                    whCntnrRequest.ResultMessage = "Invalid store - " & Trim(ldstables("w_oinvoices").Rows(0)("store").ToString) & " - Override?"
                    Return whCntnrRequest
                End If
            End If

            ' For "SYD" the store must be "F". An overridden mismatch is recorded as a status-log
            ' row showing the old store and the container's store, and the row is skipped when one
            ' already exists for this invoice in the same minute and day, so two overrides at
            ' 14:05 leave one row.
            If Trim(ldstables("w_cont").Rows(0)("destination").ToString) = "SYD" Then
                ' check that it's a Sydney debtor
                If (Trim(ldstables("w_oinvoices").Rows(0)("store").ToString)) <> "F" Then
                    ' MIGHT BE ORDER SPLIT REQUIRED AND MINOR ADJUSTMENTS TO STORE
                    If Not whCntnrRequest.ctrOverrideSydneyStore Then
                        whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.INVSYDNEYSTOREINVALID
                        whCntnrRequest.ResultMessage = "Invalid store - " & Trim(ldstables("w_oinvoices").Rows(0)("store").ToString) & " Override?"
                        Return whCntnrRequest
                    End If

                    item_datetime = Date.Today
                    item_time = TimeOfDay.ToString("HH:mm")
                    retCRows = Me.GetLocalTable("select * from ostatus_log where invoice = ? and chg_time = ? and chg_date = ?", LocalDataSet, "w_ostatus_log", invoice, item_time, item_datetime.ToString("dd/MM/yy"))
                    If retCRows = 0 Then
                        row_run = ldstables("w_ostatus_log").NewRow
                        row_run("invoice") = invoice
                        row_run("debtor") = ldstables("w_oinvoices").Rows(0)("debtor")
                        row_run("old_status") = "Store - " & Trim(ldstables("w_oinvoices").Rows(0)("store").ToString)
                        row_run("new_status") = "Store - " & Trim(ldstables("w_cont").Rows(0)("store").ToString) & " BAR02"
                        row_run("chg_date") = Date.Today.ToString("dd/MM/yy")
                        row_run("chg_time") = TimeOfDay.ToString("HH:mm")
                        row_run("chg_user") = whCntnrRequest.login
                        ldstables("w_ostatus_log").Rows.Add(row_run)
                        whDataAdapter.SelectCommand.CommandText = "select * from ostatus_log where 1=0"
                        truckcmdbuilder.RefreshSchema()
                        whDataAdapter.Update(LocalDataSet, "w_ostatus_log")
                    End If
                End If
            End If

            ' "NZ" reverses the Sydney rule: store "F" is rejected unless overridden, and an
            ' override is logged in the same once-per-minute way.
            If Trim(ldstables("w_cont").Rows(0)("destination").ToString) = "NZ" Then
                If (Trim(ldstables("w_oinvoices").Rows(0)("store").ToString)) = "F" Then
                    ' NOT ON SHIP LINES - THEREFORE DOES REQUIRE ORDER SPLITS & SHIP LINE CREATION
                    If Not whCntnrRequest.ctrOverrideNZStore Then
                        whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.INVNZSTOREINVALID
                        whCntnrRequest.ResultMessage = "Invalid store - " & Trim(ldstables("w_oinvoices").Rows(0)("store").ToString) & " - Override?"
                        Return whCntnrRequest
                    Else
                        item_datetime = Date.Today
                        item_time = TimeOfDay.ToString("HH:mm")
                        retCRows = Me.GetLocalTable("select * from ostatus_log where invoice = ? and chg_time = ? and chg_date = ?", LocalDataSet, "w_ostatus_log", invoice, item_time, item_datetime.ToString("dd/MM/yy"))
                        If retCRows = 0 Then
                            row_run = ldstables("w_ostatus_log").NewRow
                            row_run("invoice") = invoice
                            row_run("debtor") = Trim(ldstables("w_oinvoices").Rows(0)("debtor").ToString)
                            row_run("old_status") = "Store - " & Trim(ldstables("w_oinvoices").Rows(0)("store").ToString)
                            row_run("new_status") = "Store - " & Trim(ldstables("w_cont").Rows(0)("store").ToString) & " BAR02"
                            row_run("chg_date") = item_datetime.ToString("dd/MM/yy")
                            row_run("chg_time") = item_time
                            row_run("chg_user") = whCntnrRequest.login
                            ldstables("w_ostatus_log").Rows.Add(row_run)
                            whDataAdapter.SelectCommand.CommandText = "select * from ostatus_log where 1=0"
                            truckcmdbuilder.RefreshSchema()
                            whDataAdapter.Update(LocalDataSet, "w_ostatus_log")
                        End If
                    End If
                End If
            End If

            ' A job with no manifest row gets one, and a job already pre-shipped to another
            ' container is refused as a partial load. The pre_ship values "" and "NEW" count as
            ' free.
            retCRows = Me.GetLocalTable("select * from x02_manifest where invoice = ?", LocalDataSet, "w_manifest", invoice)
            If retCRows = 0 Then
                ' The sixteen positional values must follow the x02_manifest column order returned
                ' by select *. The fourth value is the container and the last three filled are
                ' vessel, eta_date and destination.
                ldstables("w_manifest").Rows.Add(0, invoice, "", container, DBNull.Value, "", "", "", "", "", "", "", Trim(ldstables("w_cont").Rows(0)("vessel").ToString), Trim(ldstables("w_cont").Rows(0)("eta_date").ToString), "", Trim(ldstables("w_cont").Rows(0)("destination").ToString))
                whDataAdapter.SelectCommand.CommandText = "select * from x02_manifest where 1=0"
                truckcmdbuilder.RefreshSchema()
                whDataAdapter.Update(LocalDataSet, "w_manifest")
            Else
                If (Trim(ldstables("w_manifest").Rows(0)("pre_ship").ToString) <> container) Then
                    ' make exception for return of item from TRUCK to be loaded to cont - 
                    ' WILL POS DIRECTLY FROM cont_load to TRUCK in that case - 
                    If Not (Trim(ldstables("w_manifest").Rows(0)("pre_ship").ToString) = "") And Not (Trim(ldstables("w_manifest").Rows(0)("pre_ship").ToString) = "NEW") Then
                        whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONTLOADPARTJOBLOADED
                        whCntnrRequest.ResultMessage = "Part job loaded on cont - " & Trim(ldstables("w_manifest").Rows(0)("pre_ship").ToString)
                        Return whCntnrRequest
                    End If
                End If
            End If
            ' An item that already has load_cont is not loaded again. With the override, its load
            ' fields are cleared, B00_CHECK_ALL may roll the job's status back, and ITEMUNLOADED
            ' is returned; without it, the call asks the handheld to confirm.
            If Trim(ldstables("w_cont_load").Rows(0)("load_cont").ToString) <> "" Then
                If whCntnrRequest.ctrOverrideAlreadyLoaded Then
                    whCmd = New SqlCommand("update x02_cont_load set load_date = null, load_cont = null, load_time = null, load_who = null, load_seq = null where barcode = @p_barcode", whConn)
                    whCmd.Parameters.Clear()
                    whCmd.Parameters.AddWithValue("@p_barcode", serial)
                    return_value = whCmd.ExecuteNonQuery
                    Me.B00_CHECK_ALL(Trim(ldstables("w_cont_load").Rows(0)("invoice").ToString), LocalDataSet)
                    whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.ITEMUNLOADED
                    whCntnrRequest.ResultMessage = "Item unloaded"

                    Return whCntnrRequest
                Else
                    whCntnrRequest.ResultMessage = "Item Already Loaded - Unload?"
                    whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.ITEMALREADYLOADED
                    Return whCntnrRequest
                End If
            End If
            ' The reply uses existing fields to carry the item: acode in IOHDescription, mcode in
            ' IOHLocation and no_of_packs in IOHQtyOnHand.
            whCntnrRequest.Debtor = Trim(ldstables("w_oinvoices").Rows(0)("debtor").ToString)
            whCntnrRequest.IOHDescription = Trim(ldstables("w_cont_load").Rows(0)("acode").ToString)
            whCntnrRequest.IOHLocation = Trim(ldstables("w_cont_load").Rows(0)("mcode").ToString)
            whCntnrRequest.IOHQtyOnHand = Long.Parse(Trim(ldstables("w_cont_load").Rows(0)("no_of_packs").ToString), Globalization.NumberStyles.AllowDecimalPoint)

            ' row does not exist - increment commitment number and create new record
            whCmd = New SqlCommand("select max(load_seq) as max_load_seq from x02_cont_load where load_cont = @p_cont", whConn)
            whCmd.Parameters.Clear()
            whCmd.Parameters.AddWithValue("@p_cont", container)
            whDataAdapter.SelectCommand = whCmd

            lstBoxes = Long.Parse(sysFunction.nz(whCmd.ExecuteScalar, "0"))
            If lstBoxes = 0 Then
                whCntnrRequest.IOHQtyCommitted = 1
            Else
                whCntnrRequest.IOHQtyCommitted = lstBoxes + 1
            End If

            ' The same SET clause runs twice: first for the scanned barcode, then for every
            ' x02_cont_load row of the job, by changing only @p_key. All of the job's items
            ' therefore share the container, the sequence and the time.
            lstSQLCriteria1 = "update x02_cont_load  set load_date = @p_load_date, " & _
                      "load_time = @p_load_time, " & _
                      "load_who = @p_load_who, " & _
                      "load_seq = @p_load_seq, " & _
                      "load_cont = @p_load_cont"
            lstSQLCriteria2 = " where barcode = @p_key"

            whCmd = New SqlCommand(lstSQLCriteria1 & " " & lstSQLCriteria2, whConn)
            whCmd.Parameters.Clear()
            whCmd.Parameters.Add("@p_load_date", Data.SqlDbType.DateTime).Value = Date.Today
            whCmd.Parameters.AddWithValue("@p_load_time", TimeOfDay.ToString("HH:mm"))
            whCmd.Parameters.AddWithValue("@p_load_who", whCntnrRequest.login)
            whCmd.Parameters.AddWithValue("@p_load_seq", whCntnrRequest.IOHQtyCommitted)
            whCmd.Parameters.AddWithValue("@p_load_cont", container)
            whCmd.Parameters.AddWithValue("@p_key", serial)
            return_value = whCmd.ExecuteNonQuery

            lstSQLCriteria2 = " where invoice = @p_key"
            whCmd.CommandText = lstSQLCriteria1 & " " & lstSQLCriteria2
            whCmd.Parameters("@p_key").Value = invoice
            return_value = whCmd.ExecuteNonQuery

            ' The manifest's pre_ship is set to the container, which the partial-load check above
            ' compares against, and the container is marked 'LOADING'.
            whCmd = New SqlCommand("update x02_manifest set pre_ship = @p_preship where invoice = @p_invoice", whConn)
            whCmd.Parameters.Clear()
            whCmd.Parameters.AddWithValue("@p_preship", container)
            whCmd.Parameters.AddWithValue("@p_invoice", invoice)
            whCmd.ExecuteNonQuery()

            whCmd = New SqlCommand("update x02_container set status = 'LOADING' where container = @p_container", whConn)
            whCmd.Parameters.Clear()
            whCmd.Parameters.AddWithValue("@p_container", container)
            whCmd.ExecuteNonQuery()

            whCntnrRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONLOADOK
            whCntnrRequest.ResultMessage = "Loaded OK"

            Return whCntnrRequest

        Catch ex As Exception
            Throw ex
        Finally
            Me.whConn.Close()
            whCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs after an item is unloaded. While any of the job's items is still on a container other
    ''' than 'NEW', nothing changes. Otherwise the manifest's pre_ship goes back to 'NEW', a '52CN'
    ''' log row is written, and the order status is restored. It reads invoice and debtor from the
    ''' caller's w_cont_load table, which must already be filled.
    ''' </summary>
    Private Sub B00_CHECK_ALL(ByVal x_invoice As String, ByVal whMyData As DataSet)
        Dim stat_changed As Boolean = False
        Dim check_it As Long
        check_it = Me.GetLocalTable("select * from x02_cont_load where invoice = ? and load_cont is not null and load_cont <> 'NEW'", whMyData, "x_cont_load", x_invoice)
        stat_changed = Not (check_it = 0)
        ' other items of the job are still loaded: the job keeps its container status
        If stat_changed Then Exit Sub
        ' check whether job is already going through test process by reviewing change in order status - then allocate status accordingly ... 
        Dim row_ostatus As DataRow
        Dim new_status As String
        ' The status to restore is the highest old_status logged for the invoice and debtor with
        ' new_status '52CN'. When the fill returns no rows, '39CO' is used instead.
        check_it = Me.GetLocalTable("select max(old_status) as max_old_status from ostatus_log where new_status = '52CN' and invoice = ? and debtor = ?", whMyData, "old_ostatus", whMyData.Tables("w_cont_load").Rows(0)("invoice").ToString, whMyData.Tables("w_cont_load").Rows(0)("debtor").ToString)
        If check_it = 0 Then
            new_status = "39CO"
        Else
            new_status = whMyData.Tables("old_ostatus").Rows(0)("max_old_status").ToString
        End If
        whCmd = New SqlCommand("update x02_manifest set pre_ship = 'NEW' where invoice = @p_inv", whConn)
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_inv", x_invoice)
        whCmd.ExecuteNonQuery()
        ' create a log record
        check_it = Me.GetLocalTable("select * from ostatus_log where 1=0", whMyData, "B00_ostatus_log")
        row_ostatus = whMyData.Tables("B00_ostatus_log").NewRow
        row_ostatus("invoice") = whMyData.Tables("w_cont_load").Rows(0)("invoice")
        row_ostatus("debtor") = whMyData.Tables("w_cont_load").Rows(0)("debtor")
        row_ostatus("old_status") = "52CN"
        row_ostatus("new_status") = new_status
        row_ostatus("chg_date") = New System.Data.SqlTypes.SqlDateTime(Today)
        row_ostatus("chg_time") = TimeOfDay.ToString("HH:mm")
        row_ostatus("chg_user") = "ppc"
        whMyData.Tables("B00_ostatus_log").Rows.Add(row_ostatus)
        whDataAdapter.Update(whMyData, "B00_ostatus_log")
        ' update order status in oinvoices table
        whCmd = New SqlCommand("update oinvoices set order_status = @p_status where invoice = @p_invoice", whConn)
        whCmd.Parameters.Clear()
        whCmd.Parameters.AddWithValue("@p_status", new_status)
        whCmd.Parameters.AddWithValue("@p_invoice", whMyData.Tables("w_cont_load").Rows(0)("invoice").ToString)
        whCmd.ExecuteNonQuery()
    End Sub


    ''' <summary>
    ''' Drops any earlier table with the same name, rewrites each "?" in the SQL into a numbered
    ''' parameter, and returns the number of rows filled. When a SelectCommand already exists it is
    ''' reused with new text and parameters, which also changes whCmd whenever the two fields refer
    ''' to the same command.
    ''' </summary>
    Public Function GetLocalTable(ByVal sql As String, ByRef myDataset As DataSet, ByVal destinationTablename As String, ByVal ParamArray sqlArguments() As Object) As Long
        Dim rval As Long
        Try
            If myDataset.Tables.Contains(destinationTablename) Then
                myDataset.Tables.Remove(destinationTablename)
            End If
            If (whDataAdapter.SelectCommand Is Nothing) Then
                whDataAdapter.SelectCommand = New SqlClient.SqlCommand(sql, whConn)
            End If
            ReformatSQLandFillParameterCollection(whDataAdapter.SelectCommand, sql, sqlArguments)
            rval = whDataAdapter.Fill(myDataset, destinationTablename)
        Catch ex As Exception
            Throw
        End Try
        Return rval
    End Function

    ''' <summary>
    ''' Fills "w_oinvoices" unless another table name is given, so a second lookup can use a
    ''' different name and keep the first result.
    ''' </summary>
    Private Function GetOinvoicesForInvoice(ByVal invoice As String, ByRef destinationDataSet As DataSet, Optional ByVal tableName As String = "w_oinvoices") As Long
        whSQL = "select * from oinvoices where invoice = ?"
        Return Me.GetLocalTable(whSQL, destinationDataSet, tableName, invoice)
    End Function
    ''' <summary>
    ''' Builds a filter from the non-empty criteria only. Invoice "123456" alone gives "select *
    ''' from oruns  where  invoice = ? ", and invoice with run id gives "... invoice = ?  and
    ''' run_id = ? ", with the parameter values in the same order.
    ''' </summary>
    Private Function GetOruns(ByVal invoice As String, ByVal runID As String, ByRef destinationDataSet As DataSet, ByVal destinationTablename As String) As Long

        ' MUST ENSURE THAT SEMANTICS DO NOT INTERFERE WITH parameters

        Dim criteria_counter As Integer = 0
        Dim selection_criteria As String() = {"", ""}
        Dim sc_parameters As String()
        Dim sc_clause As String
        Dim sc_and As String

        sc_clause = ""
        sc_and = ""

        whSQL = "select * from oruns "
        If Not invoice = "" Then
            selection_criteria(criteria_counter) = " invoice = ? "
            criteria_counter = criteria_counter + 1
            ' ReDim Preserve to criteria_counter leaves one spare element: with one criterion the
            ' array has length 2 and its second entry is Nothing.
            ' ReformatSQLandFillParameterCollection reads only as many values as there are "?"
            ' marks.
            ReDim Preserve sc_parameters(criteria_counter)
            sc_parameters(criteria_counter - 1) = invoice
        End If
        If Not runID = "" Then
            selection_criteria(criteria_counter) = " run_id = ? "
            criteria_counter = criteria_counter + 1
            ReDim Preserve sc_parameters(criteria_counter)
            sc_parameters(criteria_counter - 1) = runID
        End If
        If criteria_counter > 0 Then
            sc_clause = " where "
        End If
        If criteria_counter > 1 Then
            sc_and = " and "
        End If
        whSQL = whSQL & sc_clause & selection_criteria(0) & sc_and & selection_criteria(1)

        Return Me.GetLocalTable(whSQL, destinationDataSet, destinationTablename, sc_parameters)
    End Function

    ''' <summary>
    ''' Copies user_year_no and user_period from the first iuser_info row into the fields that the
    ''' ion_hand queries use. An empty table or non-numeric text throws. The table remains in the
    ''' caller's DataSet afterwards.
    ''' </summary>
    Public Sub GetIUSERYearAndPeriod(ByVal dsIUSER As DataSet)
        Me.GetLocalTable("select * from iuser_info", dsIUSER, "iuser_info")
        iuser_year_no = Long.Parse(dsIUSER.Tables("iuser_info").Rows(0)("user_year_no").ToString)
        iuser_period = Long.Parse(dsIUSER.Tables("iuser_info").Rows(0)("user_period").ToString)
    End Sub

    ''' <summary>
    ''' Every call replaces whConn with a newly opened connection, so each operation calls this once
    ''' and then works on that connection through the shared fields.
    ''' </summary>
    Public Sub initDBConnection()
        whConn = New SqlClient.SqlConnection(DATA_SOURCE)
        whConn.Open()
    End Sub

    Public Sub ReformatSQLandFillParameterCollection(ByRef cmdToBuild As SqlCommand, ByVal strSQL As String, ByVal ParamArray params() As Object)
        ' Designed to extract the 'future' parameters out of the strSQL parameter and move them into a SqlParameterCollection
        ' based on the number of question marks and set in the prepared SqlCommand object being constructed.
        Dim prepSQL As String = strSQL
        Dim numParams As Integer = params.Length
        Dim paramIndex As Integer
        Dim paramCount As Integer

        ' With no arguments only the text is changed, and the command's earlier parameters are
        ' left as they were.
        If numParams = 0 Then
            ' No parameters so can simply assign the strSQL parameter to the cmdToBuild.CommandText property
            cmdToBuild.CommandText = strSQL
            Exit Sub
        Else
            cmdToBuild.Parameters.Clear()
        End If

        paramCount = 0

        paramIndex = prepSQL.IndexOf("?")
        Do Until paramIndex < 0
            paramCount = paramCount + 1
            cmdToBuild.Parameters.AddWithValue("@param" & paramCount.ToString, params(paramCount - 1))
            ' AddWithValue makes string values NVarChar, and they are switched to VarChar here so
            ' that string arguments are sent as varchar.
            If cmdToBuild.Parameters("@param" & paramCount.ToString).SqlDbType = Data.SqlDbType.NVarChar Then
                cmdToBuild.Parameters("@param" & paramCount.ToString).SqlDbType = Data.SqlDbType.VarChar
            End If
            ' IndexOf is 0-based and Mid$ is 1-based, so Mid$(prepSQL, paramIndex + 2) starts just
            ' after the "?". For "a = ?" the "?" is at index 4, and the text becomes "a = " &
            ' "@param1" & "".
            prepSQL = Left$(prepSQL, paramIndex) & "@param" & paramCount.ToString & Mid$(prepSQL, paramIndex + 2)
            paramIndex = prepSQL.IndexOf("?")
        Loop

        cmdToBuild.CommandText = prepSQL
        cmdToBuild.CommandType = CommandType.Text
    End Sub

    ''' <summary>
    ''' Looks up the container given in RunID. "COMPLETED" and "CLOSED" return their own codes, any
    ''' other status returns CONTAINEREXISTS, and a missing container returns CONTAINERNOTFOUND.
    ''' RunID is cleared except when the status is neither COMPLETED nor CLOSED, so the id is echoed
    ''' back only for a container that can still be loaded.
    ''' </summary>
    Private Function GetContainerStatus(ByVal whContainerStatusRequest As WarehouseQueryMessage) As WarehouseQueryMessage

        Dim retCRows As Integer
        Dim LocalDataSet As New DataSet
        Dim container_status As String

        Me.initDBConnection()
        Try

        whSQL = "select * " & _
              "from x02_container " & _
              "where container = @p_container "
        whCmd = New SqlCommand(whSQL, whConn)
        whCmd.Parameters.AddWithValue("@p_container", whContainerStatusRequest.RunID)
        whDataAdapter.SelectCommand = whCmd

        retCRows = whDataAdapter.Fill(LocalDataSet, "x02_container")
        If retCRows > 0 Then
            container_status = Trim(LocalDataSet.Tables("x02_container").Rows(0)("status").ToString)
            If container_status = "COMPLETED" Then
                whContainerStatusRequest.RunID = ""
                whContainerStatusRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONTAINERCOMPLETED
                whContainerStatusRequest.ResultMessage = "Container has been completed!"
            Else
                If container_status = "CLOSED" Then
                    whContainerStatusRequest.RunID = ""
                    whContainerStatusRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONTAINERCLOSED
                    whContainerStatusRequest.ResultMessage = "Container CLOSED - RE-OPEN to load!"
                Else
                    whContainerStatusRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONTAINEREXISTS
                    whContainerStatusRequest.ResultMessage = ""
                End If
            End If
        Else
            whContainerStatusRequest.RunID = ""
            whContainerStatusRequest.ResultCode = WarehouseQueryMessage.warehouseResultcodes.CONTAINERNOTFOUND
            whContainerStatusRequest.ResultMessage = "Container not found - please set it up!"
        End If
        Finally
            whConn.Close()
        End Try

        Return whContainerStatusRequest
    End Function

    Private Function GetActiveRuns(ByVal whRunListRequest As WarehouseQueryMessage, ByVal withMaxLoadSeq As Boolean) As WarehouseQueryMessage
        Dim whRunSpec As String
        Dim retDataReset As Integer
        Dim DS As New DataSet

        Me.initDBConnection()
        Try

        ' IIf returns an Object, hence ToString. A non-empty RunID limits the list to that run
        ' through a parameter.
        whRunSpec = IIf(whRunListRequest.RunID <> "", "and oruns.run_id = @p_run_id", "").ToString

        If withMaxLoadSeq Then
            ' The left join keeps runs that have no truck loads. For those max(load_seq) is NULL,
            ' which reads as empty text below, while a run with loads 1 to 3 reports "3".
            whSQL = "select oruns.run_id, max(load_seq) as max_seq "
            whSQL &= "from oruns left join x02_truck_load "
            whSQL &= "on oruns.run_id = x02_truck_load.run_id "
            whSQL &= "where oruns.check_flag <> 'U' "
            whSQL &= whRunSpec
            whSQL &= " group by oruns.run_id"
        Else
            whSQL = "select distinct run_id from oruns"
            whSQL &= " where check_flag <> 'U' "
            whSQL &= whRunSpec
        End If

        whCmd = New SqlCommand(whSQL, whConn)
        If whRunSpec <> "" Then
            whCmd.Parameters.AddWithValue("@p_run_id", whRunListRequest.RunID)
        End If
        whDataAdapter.SelectCommand = whCmd
        retDataReset = whDataAdapter.Fill(DS, "oruns")

        If retDataReset > 0 Then
            Dim retCounter As Integer
            Dim retMaxSeq As String
            ' found backload run details with truck load record
            retMaxSeq = ""

            ' The counter runs from 1 to the number of rows, so each row is read at retCounter -
            ' 1.
            For retCounter = 1 To retDataReset
                If withMaxLoadSeq Then
                    ' max_seq stands for the maximum sequence no for the load so far.
                    retMaxSeq = sysFunction.nz(DS.Tables("oruns").Rows(retCounter - 1)("max_seq").ToString, "0")
                End If
                ' Each run is passed to UpdateOptionalBarcode with its run_id, the highest
                ' sequence (empty when withMaxLoadSeq is False) and an empty third value.
                whRunListRequest.UpdateOptionalBarcode(DS.Tables("oruns").Rows(retCounter - 1)("run_id").ToString, retMaxSeq, "")
            Next
        Else
            ' When no run matches, RunID is cleared in the reply.
            whRunListRequest.RunID = ""
        End If

        Finally
            Me.whConn.Close()
        End Try
        Return whRunListRequest
    End Function

End Class
End Namespace
