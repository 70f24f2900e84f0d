' Converts a single line between the MobileObill entity and the obill record. The forward method
' copies six fields, and the reverse method copies only two.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenMobileObillAndobill

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateMobileObillToobill(ByVal from As MobileObill) As obill

            Dim actualTo As New obill
            actualTo.invoice = from.Invoice
            actualTo.inv_line = from.Inv_line
            actualTo.bill_item = from.Bill_item
            actualTo.raw_material = from.Raw_material
            actualTo.qty_required = from.Qty_required
            actualTo.cost_each = from.Cost_each

            Return actualTo

        End Function

        Public Function TranslateobillToMobileObill(ByVal from As obill) As MobileObill

            ' Only Invoice and Raw_material are set, so Inv_line, Bill_item, Qty_required and
            ' Cost_each keep their defaults. The collection translator instead passes all six
            ' values through the MobileObill constructor.
            Dim actualTo As New MobileObill
            actualTo.Invoice = from.invoice
            actualTo.Raw_material = from.raw_material

            Return actualTo

        End Function

      
    End Class
End Namespace
