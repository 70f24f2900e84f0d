' Copies login details between the LoginToken entity and the web_login_token_log record. Both
' methods assign the same five properties (Login, Password, Ip_address, Host_name and Public_key)
' as they are, so a round trip returns equal values for those five.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenLoginTokenAndweb_login_token_log

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateLoginTokenToweb_login_token_log(ByVal from As LoginToken) As web_login_token_log

            Dim actualTo As New web_login_token_log
            actualTo.Login = from.Login
            ' The password value is copied unchanged in both directions, and this class applies no
            ' transformation to any field.
            actualTo.Password = from.Password
            actualTo.Ip_address = from.Ip_address
            actualTo.Host_name = from.Host_name
            actualTo.Public_key = from.Public_key

            Return actualTo

        End Function

        Public Function Translateweb_login_token_logToLoginToken(ByVal from As web_login_token_log) As LoginToken

            Dim actualTo As New LoginToken
            actualTo.Login = from.Login
            actualTo.Password = from.Password
            actualTo.Ip_address = from.Ip_address
            actualTo.Host_name = from.Host_name
            actualTo.Public_key = from.Public_key

            Return actualTo

        End Function

     
    End Class
End Namespace
