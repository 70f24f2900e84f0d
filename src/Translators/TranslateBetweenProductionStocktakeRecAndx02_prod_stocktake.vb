' Converts a production stock take entry between the ProductionStocktakeRec entity and the
' x02_prod_stocktake record. The forward method writes nineteen fields and the reverse method
' reads thirteen of them back, so the remaining six are lost on a round trip.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenProductionStocktakeRecAndx02_prod_stocktake

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateProductionStocktakeRecTox02_prod_stocktake(ByVal from As ProductionStocktakeRec) As x02_prod_stocktake

            Dim actualTo As New x02_prod_stocktake
            actualTo.reference = from.Reference
            actualTo.sdate = from.Sdate
            actualTo.stime = from.Stime
            actualTo.invoice = from.Invoice
            actualTo.location = from.Location
            actualTo.line = from.Line
            actualTo.item = from.Item
            actualTo.bline = from.Bline
            actualTo.bitem = from.Bitem
            actualTo.pitem = from.Pitem
            actualTo.barcode = from.Barcode
            actualTo.product = from.Product
            actualTo.user = from.User
            actualTo.lqty = from.Lqty
            actualTo.lcost = from.Lcost
            actualTo.bqty = from.Bqty
            actualTo.bcost = from.Bcost
            ' Both Date_entered and Time_entered go to the record, but the reverse method restores
            ' only Time_entered.
            actualTo.date_entered = from.Date_entered
            actualTo.time_entered = from.Time_entered
            Return actualTo

        End Function

        Public Function Translatex02_prod_stocktakeToProductionStocktakeRec(ByVal from As x02_prod_stocktake) As ProductionStocktakeRec

            ' Sdate, Lqty, Lcost, Bqty, Bcost and Date_entered are not assigned here, so the new
            ' entity keeps its constructor defaults for them. Code that reads those fields after a
            ' round trip sees the defaults, not the original values.
            Dim actualTo As New ProductionStocktakeRec
            actualTo.Reference = from.reference
            actualTo.Stime = from.stime
            actualTo.Invoice = from.invoice
            actualTo.Location = from.location
            actualTo.Line = from.line
            actualTo.Item = from.item
            actualTo.Bline = from.bline
            actualTo.Bitem = from.bitem
            actualTo.Pitem = from.pitem
            actualTo.Barcode = from.barcode
            actualTo.Product = from.product
            actualTo.User = from.user
            actualTo.Time_entered = from.time_entered
            Return actualTo

        End Function

    End Class
End Namespace
