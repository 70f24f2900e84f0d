' Copies container shipment fields between the Container business entity and the x02_container
' data record, with one method for each direction. Each call builds a new target object and
' assigns its properties one by one, and the source object is only read.
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Translators
    Public Class TranslateBetweenContainerAndx02_container

        '   ============================================================
        '   Init
        '   ============================================================

        Public Function TranslateContainerTox02_container(ByVal from As Container) As x02_container

            Dim actualTo As New x02_container
            actualTo.container = from.Container
            actualTo.vessel = from.Vessel
            actualTo.store = from.Store
            actualTo.eta_date = from.Eta_date
            actualTo.status = from.Status
            actualTo.destination = from.Destination

            Return actualTo

        End Function

        ''' <summary>
        ''' Unlike the forward method, this one does not assign Eta_date. A round trip Container to
        ''' x02_container to Container therefore leaves Eta_date at the new Container's default.
        ''' </summary>
        Public Function Translatex02_containerToContainer(ByVal from As x02_container) As Container

            Dim actualTo As New Container
            actualTo.Container = from.container
            actualTo.Vessel = from.vessel
            actualTo.Store = from.store
            actualTo.Status = from.status
            actualTo.Destination = from.destination

            Return actualTo

        End Function

      
    End Class
End Namespace
