Imports System.Configuration
Imports Cylatia.Web.SCWS.BusinessEntities
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Cylatia.Web.SCWS.BusinessLogic

    ''' <summary>Inserts a manifest row into the warehouse database.</summary>
    Public Class InsertManifestRecAction

        ''' <summary>True when the row was inserted; a database error gives False.</summary>
        Public Function Execute(ByVal manifest As x02_manifest) As Boolean
            ' The settings are built on each call from the "CylatiaSQL" connection string. If that
            ' entry is absent, reading .ConnectionString throws outside the Try.
            Dim config As New ConfigSettings(DataProviderType.Sql, ConfigurationManager.ConnectionStrings("CylatiaSQL").ConnectionString)
            Try
                ' The @ parameters are named. If(x, "") sends a field that is Nothing as an empty
                ' string rather than a null.
                Call New DAL().ExecuteNonQuery(config, "insert into x02_manifest (pre_ship, invoice, product, vessel, destination) values (@pre_ship, @invoice, @product, @vessel, @destination)", CommandType.Text, _
                    New Pair("@pre_ship", If(manifest.pre_ship, "")), New Pair("@invoice", If(manifest.invoice, "")), New Pair("@product", If(manifest.product, "")), _
                    New Pair("@vessel", If(manifest.vessel, "")), New Pair("@destination", If(manifest.destination, "")))
                Return True
            Catch ex As SqlClient.SqlException
                Trace.WriteLine(ex.ToString)
                Return False
            End Try
        End Function

    End Class

End Namespace
