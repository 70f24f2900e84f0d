' Copies warranty details between the Warranty entity and the web_warranty record, and both sides
' use the same lowercase property names. The forward method also copies date_submit.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenWarrantyAndweb_warranty


        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateWarrantyToweb_warranty(ByVal from As Warranty) As web_warranty

            Dim actualTo As New web_warranty
            actualTo.address = from.address
            actualTo.city = from.city
            actualTo.city_purchase = from.city_purchase
            actualTo.country = from.country
            actualTo.date_submit = from.date_submit
            Return actualTo

        End Function

        Public Function Translateweb_warrantyToWarranty(ByVal from As web_warranty) As Warranty

            ' date_submit is not copied here. Of the five fields written by the forward method,
            ' only address, city, city_purchase and country come back.
            Dim actualTo As New Warranty
            actualTo.address = from.address
            actualTo.city = from.city
            actualTo.city_purchase = from.city_purchase
            actualTo.country = from.country
            Return actualTo

        End Function


    End Class
End Namespace
