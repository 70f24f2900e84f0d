' Converts a stock take line between the FinishedItemStockTakeRec entity and the x02_stktake
' record, the same record type that the barcode translator fills with only four of its fields. The
' forward method copies fifteen fields, and the reverse method copies ten of them back.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenFinishedItemStockTakeRecAndx02_stktake

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateFinishedItemStockTakeRecTox02_stktake(ByVal from As FinishedItemStockTakeRec) As x02_stktake

            Dim actualTo As New x02_stktake
            actualTo.reference = from.Reference
            actualTo.sdate = from.Sdate
            actualTo.stime = from.Stime
            actualTo.invoice = from.Invoice
            actualTo.location = from.Location
            actualTo.line = from.Line
            actualTo.item = from.Item
            actualTo.bitem = from.Bitem
            actualTo.product = from.Product
            actualTo.user = from.User
            ' Lqty, Lcost, Bqty and Bcost are written to the record here, but the reverse method
            ' does not read them back, so they do not survive a round trip.
            actualTo.lqty = from.Lqty
            actualTo.lcost = from.Lcost
            actualTo.bqty = from.Bqty
            actualTo.bcost = from.Bcost
            actualTo.bline = from.Bline
            Return actualTo

        End Function

        Public Function Translatex02_stktakeToFinishedItemStockTakeRec(ByVal from As x02_stktake) As FinishedItemStockTakeRec

            ' Of the date and time pair, only Stime is copied back. Sdate and the four quantity
            ' and cost fields keep the new entity's constructor defaults.
            Dim actualTo As New FinishedItemStockTakeRec
            actualTo.Reference = from.reference
            actualTo.Stime = from.stime
            actualTo.Invoice = from.invoice
            actualTo.Location = from.location
            actualTo.Line = from.line
            actualTo.Item = from.item
            actualTo.Bitem = from.bitem
            actualTo.Product = from.product
            actualTo.User = from.user
            actualTo.Bline = from.bline
            Return actualTo

        End Function

    End Class
End Namespace
