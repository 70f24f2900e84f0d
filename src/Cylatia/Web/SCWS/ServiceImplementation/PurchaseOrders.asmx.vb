Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.DataSet
Imports System.Data.OleDb
Imports IBM.Data.Informix
Imports System.web.httpcontext
Imports System.web
Imports System.Security
Imports CylatiaSystem.Telesales
Imports CylatiaSystem.Telesales.BusinessObjects
Imports Cylatia.Web.SCWS.BusinessLogic
Imports Cylatia.Web.SCWS.BusinessEntities.OrderManagement
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts


Namespace Cylatia.Web.SCWS.ServiceImplementation

''' <summary>
''' PurchaseOrders is published as an ASMX web service that conforms to WS-I Basic Profile 1.1. Each
''' public method implements a member of IPurchaseOrders. The methods that reach the database use
''' the Informix connection string named "DefaultIFX".
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True), _
 System.Web.Services.WebService(Namespace:="http://Cylatia.Web.SCWS.DataTypes/2007/02",Name:="PurchaseOrders")> _
Public Class PurchaseOrders
    Implements IPurchaseOrders


    ''' <summary>
    ''' Returns every poorders row whose order_no equals the request's OrderNo, with each row mapped
    ''' into a PurchaseOrder. If nothing matches, the response holds an empty collection rather than
    ''' raising an error.
    ''' </summary>
    Public Function GetOnePO(ByVal GetOneRequest As ServiceContracts.PurchaseOrderRequest) As ServiceContracts.PurchaseOrderResponse Implements IPurchaseOrders.GetOnePO

        Dim l_Po As DataTypes.PurchaseOrder = Nothing
        Dim l_POCollection As DataTypes.PurchaseOrderCollection
        Dim l_Resp As New ServiceContracts.PurchaseOrderResponse
        l_POCollection = New DataTypes.PurchaseOrderCollection

        Try

            Dim l_sConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
            Dim myConnection As New IBM.Data.Informix.IfxConnection(l_sConnectionString)


            Dim strSqlCmd As String = "SELECT order_no, order_date, order_status, followup_comments " & _
                    " FROM poorders " & _
                    " WHERE order_no = ?"

            Dim sqlComm As New IBM.Data.Informix.IfxCommand(strSqlCmd, myConnection)
            ' The order number is bound to the positional "?" placeholder, so its text never
            ' becomes part of the SQL. If(...) turns a Nothing OrderNo into "", which then matches
            ' only rows with an empty order number.
            sqlComm.Parameters.Add(New IBM.Data.Informix.IfxParameter("order_no", If(GetOneRequest.OrderNo, "")))
            Debug.Print(strSqlCmd)
            Debug.Print(Now.ToString + " Start")
            ' The connection is never opened explicitly. DataAdapter.Fill opens a closed
            ' connection for the query and closes it again afterwards.
            Dim myAdapter As New IBM.Data.Informix.IfxDataAdapter(sqlComm)
            Dim ds As New System.Data.DataSet()
            ' A timeout of 0 lets the query wait without limit instead of failing after the
            ' provider default.
            sqlComm.CommandTimeout = 0 ' no timeout '

            ' The result set is the only table in the new DataSet. That is why the later code
            ' reads it as Tables(0).
            myAdapter.Fill(ds, "Product")
            Debug.Print(Now.ToString + " end - " + ds.Tables(0).Rows.Count.ToString)

            If ds.Tables(0).Rows.Count > 0 Then Debug.Print(ds.Tables(0).Rows(0).ToString)
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                l_Po = New DataTypes.PurchaseOrder
                l_Po.OrderNo = Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("order_no"), "")
                l_Po.OrderDate = Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("order_date"), "")
                l_Po.OrderStatus = Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("order_status"), "")
                l_Po.FollowUpComments = Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("followup_comments"), "")
                l_POCollection.Add(l_Po)
            Next


            ' These disposals run only after every row has been mapped. An exception skips them
            ' and leaves through the catch blocks below.
            myAdapter.Dispose()
            sqlComm.Dispose()
            myConnection.Close()


            l_Resp.PurchaseOrders = l_POCollection
            Return l_Resp

        Catch ex As IBM.Data.Informix.IfxException
            Debug.Print(ex.ToString)
            Throw

        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw

        End Try


    End Function
    ''' <summary>
    ''' Lists the orders of one creditor whose order_status sorts below '5'. The creditor is chosen
    ''' by translating the request's Credtr name into a stored prefix.
    ''' </summary>
    Public Function GetActivePO(ByVal GetActiveRequest As ServiceContracts.PurchaseOrderRequest) As ServiceContracts.PurchaseOrderResponse Implements IPurchaseOrders.GetActivePO

        Dim l_Po As DataTypes.PurchaseOrder = Nothing
        Dim l_POCollection As DataTypes.PurchaseOrderCollection
        Dim l_Resp As New ServiceContracts.PurchaseOrderResponse
        l_POCollection = New DataTypes.PurchaseOrderCollection

        Try

            Dim l_sConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
            Dim myConnection As New IBM.Data.Informix.IfxConnection(l_sConnectionString)
            Dim l_prefix As String
            ' The match is exact, so for example "PREMIER" yields "1PRE" while "premier" falls to
            ' Case Else and yields "ZZZZ". Two different names map to the same "1LAZY" prefix.
            Select Case GetActiveRequest.Credtr
                Case "LAZBOYTHAILAND"
                    l_prefix = "1LAZY"
                Case "PREMIER"
                    l_prefix = "1PRE"
                Case "SUPERB"
                    l_prefix = "1SUP"
                    '17/3/2008 Added for the Cylatia Test account in the Web
                Case "CYLATIA"
                    l_prefix = "1LAZY"
                Case Else
                    l_prefix = "ZZZZ"
            End Select

            ' l_prefix can only be one of the four literals set above, so the concatenation
            ' inserts only fixed text. order_status is compared as a string: '4' passes, while '5'
            ' and '6' are excluded.
            Dim strSqlCmd As String = "SELECT order_no, order_date, order_status, followup_comments " & _
                    " FROM poorders " & _
                    " WHERE credtr = '" & l_prefix & "' " & _
                    "  AND order_status < '5'"

            Dim sqlComm As New IBM.Data.Informix.IfxCommand(strSqlCmd, myConnection)
            Debug.Print(strSqlCmd)
            Debug.Print(Now.ToString + " Start")
            Dim myAdapter As New IBM.Data.Informix.IfxDataAdapter(sqlComm)
            Dim ds As New System.Data.DataSet()
            sqlComm.CommandTimeout = 0 ' no timeout '

            myAdapter.Fill(ds, "Product")
            Debug.Print(Now.ToString + " end - " + ds.Tables(0).Rows.Count.ToString)

            If ds.Tables(0).Rows.Count > 0 Then Debug.Print(ds.Tables(0).Rows(0).ToString)
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                l_Po = New DataTypes.PurchaseOrder
                l_Po.OrderNo = Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("order_no"), "")

                ' OrderDate is assigned only when the column value parses as a date. Otherwise the
                ' PurchaseOrder keeps whatever default it was constructed with.
                If IsDate(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("order_date"), "")) Then
                    l_Po.OrderDate = Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("order_date"), "")
                End If
                l_Po.OrderStatus = Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("order_status"), "")
                l_Po.FollowUpComments = Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("followup_comments"), "")
                l_POCollection.Add(l_Po)
            Next

            myAdapter.Dispose()
            sqlComm.Dispose()
            myConnection.Close()


            l_Resp.PurchaseOrders = l_POCollection
            Return l_Resp

        Catch ex As IBM.Data.Informix.IfxException
            Debug.Print(ex.ToString)
            Throw

        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw

        End Try


    End Function
    ''' <summary>
    ''' The login token is checked first, and a bad token throws SecurityException before any
    ''' connection exists. After that, database failures are reported in the returned DBResponse
    ''' rather than thrown, unless HandleException asks for a rethrow.
    ''' </summary>
    Public Function AddStatusLogPO(ByVal POStatusRequest As ServiceContracts.POStatusRequest) As ServiceContracts.POStatusResponse Implements IPurchaseOrders.AddStatusLogPO

        Dim l_Resp As New DataTypes.DBResponse
        ' "-1" with "Initialisation" is what the caller receives if no later step overwrites the
        ' response.
        l_Resp.ResponseCode = "-1"
        l_Resp.ResponseDescription = "Initialisation"
        Dim l_POStatusResponse As ServiceContracts.POStatusResponse


        If Not cLoginCheck.RemoteLabelSvcCheck(POStatusRequest.LoginToken) Then
            Throw New System.Security.SecurityException("Login/Password Invalid")
        End If

        Dim sCommand As String
        Dim l_dbConnection As IBM.Data.Informix.IfxConnection = Nothing
        Try
            Dim iNumRows As Integer

            Dim l_sConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString

            l_dbConnection = New IBM.Data.Informix.IfxConnection(l_sConnectionString)
            l_dbConnection.Open()
            Dim l_SQLStatement As New IBM.Data.Informix.IfxCommand(sCommand, l_dbConnection)
            l_SQLStatement.CommandTimeout = 90
            iNumRows = l_SQLStatement.ExecuteNonQuery
            ' A code of "0" with an empty description signals success.
            l_Resp.ResponseCode = "0"
            l_Resp.ResponseDescription = ""


        Catch ex As IBM.Data.Informix.IfxException
            Diagnostics.Debug.WriteLine(sCommand + vbCrLf + ex.ToString)
            Dim er As IBM.Data.Informix.IfxError
            ' The first Informix error sets the code and description, and each later one is
            ' appended to them. For example, native errors -201 then -100 produce the code "-201 /
            ' -100".
            For iErr As Integer = 0 To ex.Errors.Count - 1
                er = ex.Errors(iErr)
                If iErr > 0 Then
                    l_Resp.ResponseCode = l_Resp.ResponseCode + " / " + CStr(er.NativeError)
                    l_Resp.ResponseDescription = l_Resp.ResponseDescription + vbCrLf + er.Message + vbCrLf + vbTab + "State:" + er.SQLState + vbCrLf
                Else
                    l_Resp.ResponseCode = CStr(er.NativeError)
                    l_Resp.ResponseDescription = er.Message + vbCrLf + vbTab + "State:" + er.SQLState + vbCrLf
                End If
            Next


            ' When HandleException returns False, the exception is swallowed and the error details
            ' gathered above are returned to the caller instead.
            If Cylatia.SystemBase.sysBase.HandleException(ex, "Data Policy") Then
                Throw
            End If

        Catch ex As Exception
            Diagnostics.Debug.WriteLine(ex.ToString)
            ' The exception's HelpLink becomes the response code when it is set, and "-1" is used
            ' otherwise.
            l_Resp.ResponseCode = If(ex.HelpLink, "-1")
            l_Resp.ResponseDescription = ex.ToString
            If Cylatia.SystemBase.sysBase.HandleException(ex, "Global Policy") Then
                Throw
            End If

        Finally
            ' The connection starts as Nothing, so a failure before it is constructed skips Close.
            ' Once it is built, it is closed on both the success and the failure paths.
            If l_dbConnection IsNot Nothing Then l_dbConnection.Close()
        End Try
        l_POStatusResponse = New ServiceContracts.POStatusResponse
        l_POStatusResponse.DBResponse = l_Resp

        Return l_POStatusResponse

    End Function
    Public Function ConfirmPO(ByVal ConfirmRequest As ServiceContracts.PurchaseOrderRequest) As DataTypes.DBResponse Implements IPurchaseOrders.ConfirmPO
        Throw New Exception("The method or operation is not implemented.")
    End Function


    ''' <summary>
    ''' This login checker instance is used by AddStatusLogPO to validate the token.
    ''' </summary>
    Private cLoginCheck As New CheckLogin


End Class
End Namespace
