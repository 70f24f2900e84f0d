' Converts a database response between the DBResponse entity and the web_DBresponse_log record.
' Both directions copy the same four fields, so a round trip reproduces ResponseCode,
' ResponseDescription, FailedRecommendation and FailedKey_ID, and any other members of either type
' keep their constructor defaults.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenDBResponseAndweb_DBresponse_log

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateDBResponseToweb_DBresponse_log(ByVal from As DBResponse) As web_DBresponse_log

            ' Passing Nothing as the argument raises a NullReferenceException at the first read of
            ' from, before any object is returned.
            Dim actualTo As New web_DBresponse_log
            actualTo.ResponseCode = from.ResponseCode
            actualTo.ResponseDescription = from.ResponseDescription
            actualTo.FailedRecommendation = from.FailedRecommendation
            actualTo.FailedKey_ID = from.FailedKey_ID

            Return actualTo

        End Function

        Public Function Translateweb_DBresponse_logToDBResponse(ByVal from As web_DBresponse_log) As DBResponse

            Dim actualTo As New DBResponse
            actualTo.ResponseCode = from.ResponseCode
            actualTo.ResponseDescription = from.ResponseDescription
            actualTo.FailedRecommendation = from.FailedRecommendation
            actualTo.FailedKey_ID = from.FailedKey_ID

            Return actualTo

        End Function

      
    End Class
End Namespace
