Namespace Cylatia.SystemBase

    ''' <summary>General helpers shared by the services.</summary>
    Public Module sysFunction

        ''' <summary>Returns valueIfNull when value is Nothing or DBNull, otherwise value.</summary>
        Public Function nz(ByVal value As Object, ByVal valueIfNull As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then
                Return valueIfNull
            End If
            Return value
        End Function

    End Module

    ''' <summary>Exception handling by policy name.</summary>
    Public Class sysBase

        ''' <summary>
        ''' Writes the exception to the trace under its policy name. The project holds no policy that
        ''' asks for a rethrow, so it returns False and the caller returns the error in its response.
        ''' </summary>
        Public Shared Function HandleException(ByVal ex As System.Exception, ByVal policyName As String) As Boolean
            Trace.WriteLine(policyName & ": " & ex.ToString)
            Return False
        End Function

    End Class

End Namespace
