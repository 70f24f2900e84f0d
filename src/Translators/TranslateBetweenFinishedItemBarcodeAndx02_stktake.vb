' Moves barcode scan data between the FinishedItemBarcode entity and the x02_stktake stock take
' record, copying only reference, date, time and location.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenFinishedItemBarcodeAndx02_stktake

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateFinishedItemBarcodeTox02_stktake(ByVal from As FinishedItemBarcode) As x02_stktake

            Dim actualTo As New x02_stktake
            actualTo.reference = from.Reference
            actualTo.sdate = from.Sdate
            actualTo.stime = from.Stime
            actualTo.location = from.Location
            Return actualTo

        End Function

        Public Function Translatex02_stktakeToFinishedItemBarcode(ByVal from As x02_stktake) As FinishedItemBarcode

            ' Sdate is not carried back, so the returned FinishedItemBarcode keeps its constructor
            ' default for it. Only Reference, Stime and Location come from the record.
            Dim actualTo As New FinishedItemBarcode
            actualTo.Reference = from.reference
            actualTo.Stime = from.stime
            actualTo.Location = from.location
            Return actualTo

        End Function

    End Class
End Namespace
