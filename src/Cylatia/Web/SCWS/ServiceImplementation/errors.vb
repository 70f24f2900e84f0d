Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports IBM.Data.Informix
Imports System.Windows.Forms
Namespace Cylatia.Web.SCWS.ServiceImplementation
'This module contains error handling routines based on the type of the exception thrown by the database.
Friend Class errors

#Region "IISQLException"

    ''' <summary>
    ''' An instance method, unlike the two Shared ones below, so callers need an errors object. The
    ''' value returned is ex.Number.
    ''' </summary>
    Public Function IISQLException( _
            ByVal ex As SqlException, _
            ByVal showerror As Boolean, _
            ByVal logerror As Boolean, _
            ByVal emailError As Boolean, _
            ByVal IISystem As String, _
            ByVal SendingEmail As String, _
            ByVal smtpserver As String _
    ) As Integer
        Dim i As Integer
        Dim errstr As String

        ' errstr gains one block per entry in ex.Errors, numbered from 0. An empty collection
        ' leaves it empty.
        errstr = ""
        IISQLException = ex.Number

        ' compile error string:
        For i = 0 To ex.Errors.Count - 1

            ' For two errors the text holds blocks headed "SQL Error # 0" and "SQL Error # 1".
            ' Each lists message, server, class, number, state, source, procedure and line, then a
            ' blank line.
            errstr = errstr & "SQL Error # " & i & vbCrLf
            errstr = errstr & "-------------" & vbCrLf
            errstr = errstr & "   Message = " & ex.Errors(i).Message & vbCrLf
            errstr = errstr & "    Server = " & ex.Errors(i).Server & vbCrLf
            errstr = errstr & "     Class = " & ex.Errors(i).Class & vbCrLf
            errstr = errstr & "    Number = " & ex.Errors(i).Number & vbCrLf
            errstr = errstr & "     State = " & ex.Errors(i).State & vbCrLf
            errstr = errstr & "    Source = " & ex.Errors(i).Source & vbCrLf
            errstr = errstr & " Procedure = " & ex.Errors(i).Procedure & vbCrLf
            errstr = errstr & "   Line No = " & ex.Errors(i).LineNumber & vbCrLf
            errstr = errstr & vbCrLf

        Next i

        If showerror = True Then

        End If

        If logerror = True Then
        End If

        If emailError = True Then

        End If

    End Function

#End Region

#Region "IIOleDBException"

    ''' <summary>
    ''' Shared, so it is called on the class. It returns the exception's ErrorCode, the HRESULT
    ''' carried by the OleDbException.
    ''' </summary>
    Public Shared Function IIOleDBException( _
                ByVal ex As OleDbException, _
                ByVal showerror As Boolean, _
                ByVal logerror As Boolean, _
                ByVal emailError As Boolean, _
                ByVal IISystem As String, _
                ByVal SendingEmail As String, _
                ByVal smtpserver As String _
    ) As Integer
        Dim i As Integer
        ' errstr starts as Nothing, but VB concatenation treats a Nothing string as empty, so the
        ' first block simply starts the text.
        Dim errstr As String

        ' The result is set before the loop, so it is the return value whatever the flags are.
        IIOleDBException = ex.ErrorCode
        ' compile error string:
        For i = 0 To ex.Errors.Count - 1

            errstr = errstr & "OLEDB Error # " & i & vbCrLf
            errstr = errstr & "-------------" & vbCrLf
            errstr = errstr & "   Message = " & ex.Errors(i).Message & vbCrLf
            errstr = errstr & "    Native = " & ex.Errors(i).NativeError.ToString & vbCrLf
            errstr = errstr & " SQL State = " & ex.Errors(i).SQLState.ToString & vbCrLf
            errstr = errstr & "    Source = " & ex.Errors(i).Source & vbCrLf
            errstr = errstr & vbCrLf
        Next i

        If showerror = True Then

        End If

        If logerror = True Then
        End If

        If emailError = True Then

        End If
    End Function
#End Region

#Region "IIifxException"
    ''' <summary>
    ''' Shared. The text begins with a "System:" line naming IISystem, followed by one block per
    ''' entry in ex.Errors with its message, native error and SQL state.
    ''' </summary>
    Public Shared Function IIifxException( _
                ByVal ex As IfxException, _
                ByVal showerror As Boolean, _
                ByVal logerror As Boolean, _
                ByVal emailError As Boolean, _
                ByVal IISystem As String, _
                ByVal SendingEmail As String, _
                ByVal SMTPServer As String _
    ) As Integer
        Dim i As Integer
        Dim errstr As String
        errstr = "System:" & IISystem & vbCrLf
        For i = 0 To ex.Errors.Count - 1

            errstr = errstr & "OLEDB Error # " & i & vbCrLf
            errstr = errstr & "-------------" & vbCrLf
            errstr = errstr & "   Message = " & ex.Errors(i).Message & vbCrLf
            errstr = errstr & "    Native = " & ex.Errors(i).NativeError.ToString & vbCrLf
            errstr = errstr & " SQL State = " & ex.Errors(i).SQLState.ToString & vbCrLf
            errstr = errstr & vbCrLf
        Next i

        ' show error message
        If showerror = True Then
            ' A Windows Forms message box is modal, so this call blocks until the user dismisses
            ' it. ErrorCode is returned only after that.
            MessageBox.Show(errstr, "SQL Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        If logerror = True Then
        End If

        If emailError = True Then

        End If

        IIifxException = ex.ErrorCode
    End Function
#End Region

End Class

End Namespace
