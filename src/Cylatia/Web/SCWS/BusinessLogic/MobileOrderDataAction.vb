Imports System.Configuration
Imports Cylatia.SystemBase
Imports Cylatia.Web.SCWS.BusinessEntities
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Cylatia.Web.SCWS.BusinessLogic

    ''' <summary>Reads the bill-of-material lines of orders for the mobile order service.</summary>
    Public Class MobileOrderDataAction

        ''' <summary>The obill lines of the invoices whose order_status lies between the two, in invoice and line order.</summary>
        Public Function GetObillDataByStatus(ByVal lowStatus As String, ByVal highStatus As String) As ObillCollection
            ' This reads from the Informix connection "DefaultIFX", while the inserts in the other
            ' actions write through "CylatiaSQL".
            Dim config As New ConfigSettings(DataProviderType.Informix, ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString)
            ' The two ? placeholders are positional, so the low pair must come before the high
            ' pair. The bounds are inclusive: low "2" and high "4" match order_status 2, 3 and 4.
            ' Appending "" turns a Nothing bound into an empty string.
            Dim ds As DataSet = CType(New DAL().ExecuteQuery(config, ReturnType.DataSetType, _
                "Select * from obill where invoice in (select invoice from oinvoices where order_status >= ? and order_status <= ?) order by invoice, inv_line, bill_item", _
                CommandType.Text, New Pair("LowStatus", lowStatus & ""), New Pair("HighStatus", highStatus & "")), DataSet)
            Dim bills As New ObillCollection
            For Each row As DataRow In ds.Tables(0).Rows
                ' nz swaps DBNull for "0", "" or Date.MinValue. Visual Basic then converts the "0"
                ' strings to the Integer and Double parameters, so a null number arrives as 0.
                bills.Add(New obill(nz(row("bill_item"), "0"), nz(row("cost_each"), "0"), nz(row("description"), ""), nz(row("due_date"), Date.MinValue), _
                                    nz(row("inv_line"), "0"), nz(row("inv_unique"), "0"), nz(row("invoice"), ""), nz(row("komment"), ""), _
                                    nz(row("last_cost"), "0"), nz(row("location"), ""), nz(row("qty_required"), "0"), nz(row("raw_material"), ""), nz(row("this_id"), "0")))
            Next
            ' A query that returns no rows yields an empty collection, not Nothing.
            Return bills
        End Function

    End Class

End Namespace
