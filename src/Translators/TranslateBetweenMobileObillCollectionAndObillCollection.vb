' Converts whole lists between MobileObillCollection and ObillCollection. Each method walks the
' source by index and adds one new element per item, which preserves the source order.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenMobileObillCollectionAndObillCollection


        Public Function TranslateMobileObillCollectionToObillCollection(ByVal lvFrom As MobileObillCollection) As ObillCollection

            Dim lvTo As New ObillCollection
            Dim ix As Integer

            ' The Count test only skips a loop that would run zero times anyway. An empty source
            ' still yields a new, empty collection and never Nothing.
            If lvFrom.Count > 0 Then

                For ix = 0 To lvFrom.Count - 1
                    ' The obill constructor takes thirteen positional arguments, so the six source
                    ' fields must stay at the positions shown among the literal empty strings, the
                    ' Nothing values and the final 0. For example, with a Count of 3 the loop runs
                    ' for ix 0, 1 and 2.
                    lvTo.Add(New obill(lvFrom.Item(ix).Bill_item, lvFrom.Item(ix).Cost_each, "", Nothing, lvFrom.Item(ix).Inv_line, Nothing, lvFrom.Item(ix).Invoice, "", Nothing, "", lvFrom.Item(ix).Qty_required, lvFrom.Item(ix).Raw_material, 0))
                Next

            End If

            Return lvTo
        End Function

        Public Function TranslateObillCollectionToMobileObillCollection(ByVal lvFrom As ObillCollection) As MobileObillCollection

            Dim lvTo As New MobileObillCollection
            Dim ix As Integer

            If lvFrom.Count > 0 Then

                For ix = 0 To lvFrom.Count - 1
                    ' The six MobileObill arguments come in the order bill_item, cost_each,
                    ' inv_line, invoice, qty_required, raw_material. Reordering them would swap
                    ' values between fields.
                    lvTo.Add(New MobileObill(lvFrom.Item(ix).bill_item, lvFrom.Item(ix).cost_each, lvFrom.Item(ix).inv_line, lvFrom.Item(ix).invoice, lvFrom.Item(ix).qty_required, lvFrom.Item(ix).raw_material))
                Next

            End If

            Return lvTo

        End Function


    End Class
End Namespace
