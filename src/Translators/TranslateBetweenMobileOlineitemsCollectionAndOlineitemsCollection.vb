Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    ''' <summary>
    ''' Holds two conversion functions between MobileOlineitemsCollection and OlineitemsCollection;
    ''' the class keeps no fields, so each call stands alone and the two can be called in any order.
    ''' </summary>
    Public Class TranslateBetweenMobileOlineitemsCollectionAndOlineitemsCollection

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateMobileOlineitemsCollectionToOlineitemsCollection(ByVal from As MobileOlineitemsCollection) As OlineitemsCollection

            Dim actualTo As New OlineitemsCollection
           
            Return actualTo

        End Function

        ''' <summary>
        ''' Builds one MobileOlineitems per source item in index order. An empty source gives an
        ''' empty collection.
        ''' </summary>
        Public Function TranslateOlineitemsCollectionToMobileOlineitemsCollection(ByVal from As OlineitemsCollection) As MobileOlineitemsCollection

            Dim actualTo As New MobileOlineitemsCollection

            ' If from is Nothing, reading Count throws a NullReferenceException before anything is
            ' copied.
            If from.Count > 0 Then
                ' With three source items, i runs 0, 1, 2 and each Add appends, so actualTo(2) is
                ' built from the fields of from(2).
                For i As Integer = 0 To from.Count - 1
                    ' Arguments follow the constructor's parameter order.
                    actualTo.Add(New MobileOlineitems(from(i).cost, from(i).debtor, from(i).inv_line, from(i).invoice, from(i).komment, from(i).product, from(i).qty_ordered))
                Next
            End If

            ' The collection returned is created on each call and is a different collection object
            ' from from.
            Return actualTo

        End Function

    End Class
End Namespace
