' Translates manifest lines between the Manifest entity and the x02_manifest record. The two
' methods mirror each other over Pre_ship, Invoice, Product, Vessel and Destination, so converting
' there and back preserves those five values.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenManifestAndx02_manifest

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateManifestTox02_manifest(ByVal from As Manifest) As x02_manifest

            Dim actualTo As New x02_manifest
            actualTo.pre_ship = from.Pre_ship
            actualTo.invoice = from.Invoice
            actualTo.product = from.Product
           
            actualTo.vessel = from.Vessel
            actualTo.destination = from.Destination

            Return actualTo

        End Function

        Public Function Translatex02_manifestToManifest(ByVal from As x02_manifest) As Manifest

            ' Any Manifest member not assigned below keeps its constructor default. Passing
            ' Nothing raises a NullReferenceException at the first read of from.
            Dim actualTo As New Manifest
            actualTo.Pre_ship = from.pre_ship
            actualTo.Invoice = from.invoice
            actualTo.Product = from.product
            
            actualTo.Vessel = from.vessel
            actualTo.Destination = from.destination

            Return actualTo

        End Function

      
    End Class
End Namespace
