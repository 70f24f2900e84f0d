' Maps fabric cover data between the FabricData entity and the x02_fabric record, whose fields
' have generic names. The two methods mirror each other over nine fields, so converting one way
' and back restores those nine values.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenFabricDataAndx02_fabric
        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateFabricDataTox02_fabric(ByVal from As FabricData) As x02_fabric

            Dim actualTo As New x02_fabric
            ' Only the entity side uses the Cover prefix: CoverColour, CoverName and CoverCode map
            ' to colour, name and product.
            actualTo.colour = from.CoverColour
            actualTo.name = from.CoverName
            actualTo.product = from.CoverCode
            actualTo.range = from.Range
            actualTo.material = from.Material
            ' The comp fields are not filled in numeric order. comp1 takes FibreContent, comp3
            ' takes BaseFibreContent, comp5 takes PileFibreContent and comp4 takes CareCode, and
            ' comp2 is left unset. The reverse method must keep the same pairing.
            actualTo.comp1 = from.FibreContent
            actualTo.comp3 = from.BaseFibreContent
            actualTo.comp5 = from.PileFibreContent
            actualTo.comp4 = from.CareCode

            Return actualTo

        End Function

        Public Function Translatex02_fabricToFabricData(ByVal from As x02_fabric) As FabricData

            ' Only the nine fields assigned below are set. Every other FabricData field keeps its
            ' constructor default.
            Dim actualTo As New FabricData
            actualTo.CoverColour = from.colour
            actualTo.CoverName = from.name
            actualTo.CoverCode = from.product
            actualTo.Range = from.range
            actualTo.Material = from.material
            actualTo.FibreContent = from.comp1
            actualTo.BaseFibreContent = from.comp3
            actualTo.PileFibreContent = from.comp5
            actualTo.CareCode = from.comp4

            Return actualTo

        End Function
    End Class
End Namespace
