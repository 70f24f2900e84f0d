' Translates line items between the MobileOlineitems entity and the olineitems record. The forward
' method copies seven fields, and the reverse method copies four.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenMobileOlineitemsAndolineitems

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateMobileOlineitemsToolineitems(ByVal from As MobileOlineitems) As olineitems

            Dim actualTo As New olineitems
            actualTo.debtor = from.Debtor
            actualTo.invoice = from.Invoice
            actualTo.inv_line = from.Inv_line
            actualTo.product = from.Product
            actualTo.qty_ordered = from.Qty_ordered
            actualTo.cost = from.Cost
            actualTo.komment = from.Komment

            Return actualTo

        End Function

        Public Function TranslateolineitemsToMobileOlineitems(ByVal from As olineitems) As MobileOlineitems

            ' Inv_line, Qty_ordered and Cost are not copied back, so the returned entity keeps its
            ' defaults for them. A round trip keeps only Debtor, Invoice, Product and Komment.
            Dim actualTo As New MobileOlineitems
            actualTo.Debtor = from.debtor
            actualTo.Invoice = from.invoice
            actualTo.Product = from.product
            actualTo.Komment = from.komment

            Return actualTo

        End Function


    End Class
End Namespace
