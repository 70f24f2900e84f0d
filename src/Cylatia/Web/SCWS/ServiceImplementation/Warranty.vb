' Stores one warranty registration (purchase details, customer details and survey answers) as a
' row in an Informix table through a SOAP operation. Insert first checks the caller's login, then
' opens a connection from configuration, binds each request field as a positional parameter and
' runs the insert. Database errors are folded into the response's code and description, and an
' exception handler decides whether to rethrow. The command and connection are released on every
' path.
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.BusinessEntities
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessLogic
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Imports IBM.Data.Informix
Imports System.Configuration

Namespace Cylatia.Web.SCWS.ServiceImplementation
''' <summary>
''' Publishes the class as an ASP.NET web service that declares conformance to WS-I Basic Profile
''' 1.1.
''' </summary>
<WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/03", _
  Name:="Warranty"), _
  WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
Public Class Warranty
    Implements IWarranty

    Private cLoginCheck As New CheckLogin

    ''' <summary>
    ''' The outcome is reported through response.DBReponse. Failures that the exception handler does
    ''' not rethrow come back as a normal return, so callers must inspect the code rather than rely
    ''' on an exception.
    ''' </summary>
    Public Function Insert(ByVal InsertRequest As WarrantyRequest) As WarrantyResponse Implements IWarranty.Insert
        Dim response As New WarrantyResponse
        response.DBReponse = New DBResponse
        ' Nothing overwrites these values on the success path, so a successful insert returns code
        ' -1 with description Initialisation; only the catch blocks replace them.
        response.DBReponse.ResponseCode = "-1"
        response.DBReponse.ResponseDescription = "Initialisation"

        ' The login check runs before any connection is opened and sits outside the Try, so its
        ' SecurityException skips the error-to-response mapping below.
        If cLoginCheck.WarrantySvcCheck(InsertRequest) <> True Then
            Throw New Security.SecurityException("Login/Password Invalid")
        End If

        Dim sSQL As String = Nothing
        Dim strConnection As String
        Dim objConnection As IfxConnection = Nothing
        Dim objCmd As IfxCommand = Nothing

        Try
            ' If the DefaultIFX entry is missing, this line throws while objConnection is still
            ' Nothing, a case the Finally block tolerates.
            strConnection = ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
            objConnection = New IfxConnection(strConnection)
            objConnection.Open()

            ' The ? placeholders bind by position, not by name, so the values array must follow
            ' this column order exactly. this_id takes a literal 0 rather than a parameter.
            sSQL = "INSERT INTO root.web_warranty " _
                + "(this_id, month_purchase, year_purchase, store_purchase, city_purchase, state_purchase, sales_person, product_name, product_serial, " _
                + " prod_combination, price_purchase, title, first_name, initials, last_name, address, suburb, city, state, postcode, country, email, q1_answer, q1_other, " _
                + " q2_answer, q2_other, q3_answer, q4_1_answer, q4_2_answer, q4_3_answer, q4_4_answer, q4_5_answer, q4_6_answer, q4_7_answer, q4_8_answer, " _
                + " q4_other, q5_1_answer, q5_2_answer, q5_3_answer, q6_you_answer, q6_other, q6_3_you_answer, q6_4_you_answer, q6_5_you_answer, " _
                + " q6_6_you_answer, q6_7_you_answer, q6_8_you_answer, q6_9_you_answer, q6_9_you_other, q6_spouse_answer, q6_2_spouse_answer, " _
                + " q6_3_spouse_answer, q6_4_spouse_answer, q6_5_spouse_answer, q6_6_spouse_answer, q6_7_spouse_answer, q6_8_spouse_answer, " _
                + " q6_9_spouse_answer, q6_9_spouse_other, q7_answer, q8_answer, q9_answer, q10_answer, q10_other, q11_answer, q11_other, q12_answer, date_submit, ip_address) " _
                + "VALUES " _
                + "    (0, ?, ?, ?, ?, ?, ?, ?, ?, " _
                + " ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " _
                + " ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " _
                + " ?, ?, ?, ?, ?, ?, ?, ?, ?, " _
                + " ?, ?, ?, ?, ?, ?, ?, " _
                + " ?, ?, ?, ?, ?, ?, " _
                + " ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " _
                + " ?, ?)"

            ' Each value is text: the price goes through CStr, and the submit date is formatted as
            ' year-month-day with a 24-hour time. A new column needs a placeholder and a value at
            ' the same position.
            Dim values() As String = { _
                InsertRequest.Warranty.month_purchase, InsertRequest.Warranty.year_purchase, InsertRequest.Warranty.store_purchase, InsertRequest.Warranty.city_purchase, InsertRequest.Warranty.state_purchase, InsertRequest.Warranty.sales_person, InsertRequest.Warranty.product_name, InsertRequest.Warranty.product_serial, _
                InsertRequest.Warranty.prod_combination, CStr(InsertRequest.Warranty.price_purchase), InsertRequest.Warranty.title, InsertRequest.Warranty.first_name, InsertRequest.Warranty.initials, InsertRequest.Warranty.last_name, InsertRequest.Warranty.address, InsertRequest.Warranty.suburb, InsertRequest.Warranty.city, InsertRequest.Warranty.state, InsertRequest.Warranty.postcode, InsertRequest.Warranty.country, InsertRequest.Warranty.email, InsertRequest.Warranty.q1_answer, InsertRequest.Warranty.q1_other, _
                InsertRequest.Warranty.q2_answer, InsertRequest.Warranty.q2_other, InsertRequest.Warranty.q3_answer, InsertRequest.Warranty.q4_1_answer, InsertRequest.Warranty.q4_2_answer, InsertRequest.Warranty.q4_3_answer, InsertRequest.Warranty.q4_4_answer, InsertRequest.Warranty.q4_5_answer, InsertRequest.Warranty.q4_6_answer, InsertRequest.Warranty.q4_7_answer, InsertRequest.Warranty.q4_8_answer, _
                InsertRequest.Warranty.q4_other, InsertRequest.Warranty.q5_1_answer, InsertRequest.Warranty.q5_2_answer, InsertRequest.Warranty.q5_3_answer, InsertRequest.Warranty.q6_you_answer, InsertRequest.Warranty.q6_other, InsertRequest.Warranty.q6_3_you_answer, InsertRequest.Warranty.q6_4_you_answer, InsertRequest.Warranty.q6_5_you_answer, _
                InsertRequest.Warranty.q6_6_you_answer, InsertRequest.Warranty.q6_7_you_answer, InsertRequest.Warranty.q6_8_you_answer, InsertRequest.Warranty.q6_9_you_answer, InsertRequest.Warranty.q6_9_you_other, InsertRequest.Warranty.q6_spouse_answer, InsertRequest.Warranty.q6_2_spouse_answer, _
                InsertRequest.Warranty.q6_3_spouse_answer, InsertRequest.Warranty.q6_4_spouse_answer, InsertRequest.Warranty.q6_5_spouse_answer, InsertRequest.Warranty.q6_6_spouse_answer, InsertRequest.Warranty.q6_7_spouse_answer, InsertRequest.Warranty.q6_8_spouse_answer, _
                InsertRequest.Warranty.q6_9_spouse_answer, InsertRequest.Warranty.q6_9_spouse_other, InsertRequest.Warranty.q7_answer, InsertRequest.Warranty.q8_answer, InsertRequest.Warranty.q9_answer, InsertRequest.Warranty.q10_answer, InsertRequest.Warranty.q10_other, InsertRequest.Warranty.q11_answer, InsertRequest.Warranty.q11_other, InsertRequest.Warranty.q12_answer, _
                Format(InsertRequest.Warranty.date_submit, "yyyy-MM-dd HH:mm:ss"), InsertRequest.Warranty.ip_address}

            objCmd = New IfxCommand(sSQL, objConnection)
            For Each sValue As String In values
                Dim objParam As New IfxParameter()
                ' Nothing becomes an empty string, so an unanswered field such as q1_other is
                ' stored as empty text rather than a database null.
                objParam.Value = If(sValue, String.Empty)
                objCmd.Parameters.Add(objParam)
            Next
            objCmd.CommandTimeout = 90
            objCmd.ExecuteNonQuery()
            objCmd.Dispose()

        Catch ex As IfxException

            Debug.WriteLine(sSQL & vbCrLf & ex.ToString)

            Dim ix As Integer
            ' The first error sets the code and description, and later errors are appended to
            ' them. For example, native errors 1 and 2 give the code "1 / 2", and their messages
            ' and SQL states are stacked in the description.
            For ix = 0 To ex.Errors.Count - 1
                If ix > 0 Then
                    response.DBReponse.ResponseCode &= " / " & ex.Errors(ix).NativeError
                    response.DBReponse.ResponseDescription &= vbCrLf & ex.Errors(ix).Message & vbCrLf & vbTab & "State:" & ex.Errors(ix).SQLState & vbCrLf
                Else
                    response.DBReponse.ResponseCode = ex.Errors(ix).NativeError
                    response.DBReponse.ResponseDescription = ex.Errors(ix).Message & vbCrLf & vbTab & "State:" & ex.Errors(ix).SQLState & vbCrLf
                End If
            Next

            ' When the handler returns True, the original exception is rethrown with its stack
            ' intact; otherwise the filled-in response is returned.
            If SystemBase.sysBase.HandleException(ex, "Data Policy") Then
                Throw
            End If

        Catch exception As Exception

            Debug.WriteLine(exception.ToString)

            ' HelpLink may be Nothing, which leaves the response code empty. The description holds
            ' the full exception text, including the stack trace.
            response.DBReponse.ResponseCode = exception.HelpLink
            response.DBReponse.ResponseDescription = exception.ToString

            If SystemBase.sysBase.HandleException(exception, "Global Policy") Then
                Throw
            End If

        Finally
            ' This runs on both success and failure. The connection is closed only if it is still
            ' open and is then disposed, so it is released even when Open was never reached.
            If Not objCmd Is Nothing Then objCmd.Dispose()
            If Not objConnection Is Nothing Then
                If objConnection.State <> System.Data.ConnectionState.Closed Then objConnection.Close()
                objConnection.Dispose()
            End If
        End Try

        Return response
    End Function

End Class
End Namespace
