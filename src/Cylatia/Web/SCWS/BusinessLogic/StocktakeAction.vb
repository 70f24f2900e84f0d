Imports System.Configuration
Imports Cylatia.Web.SCWS.BusinessEntities
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Cylatia.Web.SCWS.BusinessLogic

    ''' <summary>
    ''' Inserts stocktake rows into the warehouse database. Each insert returns "0" when the row
    ''' was written, or the database's error message when it was not.
    ''' </summary>
    Public Class StocktakeAction

        ''' <summary>
        ''' Only the four header columns are written. Any other column of the row gets whatever the
        ''' table supplies for omitted columns.
        ''' </summary>
        Public Function InsertFinishedGoodsBarcode(ByVal stktake As x02_stktake) As String
            ' The String fields fall back to "", but sdate is a Date and is passed as it is; if
            ' unset, that value is Date.MinValue.
            Return Insert("insert into x02_stktake (reference, sdate, stime, location) values (@reference, @sdate, @stime, @location)", _
                New Pair("@reference", If(stktake.reference, "")), New Pair("@sdate", stktake.sdate), New Pair("@stime", If(stktake.stime, "")), New Pair("@location", If(stktake.location, "")))
        End Function

        ''' <summary>
        ''' All fifteen fields of x02_stktake are written, in the same order as the column list.
        ''' </summary>
        Public Function InsertFinishedGoodsRec(ByVal stktake As x02_stktake) As String
            ' The column list and the values list must stay aligned by name. The user column is
            ' bracketed because USER is a reserved word in SQL Server.
            Return Insert("insert into x02_stktake (reference, sdate, stime, invoice, location, line, item, bitem, product, [user], lqty, lcost, bqty, bcost, bline) " & _
                          "values (@reference, @sdate, @stime, @invoice, @location, @line, @item, @bitem, @product, @user, @lqty, @lcost, @bqty, @bcost, @bline)", _
                New Pair("@reference", If(stktake.reference, "")), New Pair("@sdate", stktake.sdate), New Pair("@stime", If(stktake.stime, "")), _
                New Pair("@invoice", If(stktake.invoice, "")), New Pair("@location", If(stktake.location, "")), New Pair("@line", stktake.line), _
                New Pair("@item", stktake.item), New Pair("@bitem", stktake.bitem), New Pair("@product", If(stktake.product, "")), _
                New Pair("@user", If(stktake.user, "")), New Pair("@lqty", stktake.lqty), New Pair("@lcost", stktake.lcost), _
                New Pair("@bqty", stktake.bqty), New Pair("@bcost", stktake.bcost), New Pair("@bline", stktake.bline))
        End Function

        ''' <summary>
        ''' All nineteen fields of x02_prod_stocktake are written. The two Date fields are passed
        ''' unchanged and the String fields fall back to "".
        ''' </summary>
        Public Function InsertProductionStocktakeItem(ByVal stocktake As x02_prod_stocktake) As String
            Return Insert("insert into x02_prod_stocktake (reference, sdate, stime, invoice, location, line, item, bline, bitem, pitem, barcode, product, [user], lqty, lcost, bqty, bcost, date_entered, time_entered) " & _
                          "values (@reference, @sdate, @stime, @invoice, @location, @line, @item, @bline, @bitem, @pitem, @barcode, @product, @user, @lqty, @lcost, @bqty, @bcost, @date_entered, @time_entered)", _
                New Pair("@reference", If(stocktake.reference, "")), New Pair("@sdate", stocktake.sdate), New Pair("@stime", If(stocktake.stime, "")), _
                New Pair("@invoice", If(stocktake.invoice, "")), New Pair("@location", If(stocktake.location, "")), New Pair("@line", stocktake.line), _
                New Pair("@item", stocktake.item), New Pair("@bline", stocktake.bline), New Pair("@bitem", stocktake.bitem), New Pair("@pitem", stocktake.pitem), _
                New Pair("@barcode", If(stocktake.barcode, "")), New Pair("@product", If(stocktake.product, "")), New Pair("@user", If(stocktake.user, "")), _
                New Pair("@lqty", stocktake.lqty), New Pair("@lcost", stocktake.lcost), New Pair("@bqty", stocktake.bqty), New Pair("@bcost", stocktake.bcost), _
                New Pair("@date_entered", stocktake.date_entered), New Pair("@time_entered", If(stocktake.time_entered, "")))
        End Function

        ''' <summary>
        ''' All three inserts share this routine. ParamArray lets each caller list its pairs inline,
        ''' and the connection settings are rebuilt on every call.
        ''' </summary>
        Private Function Insert(ByVal sql As String, ByVal ParamArray values() As Pair) As String
            Dim config As New ConfigSettings(DataProviderType.Sql, ConfigurationManager.ConnectionStrings("CylatiaSQL").ConnectionString)
            Try
                ' Visual Basic needs Call to use a method of a New expression as a statement.
                Call New DAL().ExecuteNonQuery(config, sql, CommandType.Text, values)
                ' Callers treat "0" as success. Any other string is an error text, so "0" can't be
                ' confused with a message.
                Return "0"
            Catch ex As SqlClient.SqlException
                Trace.WriteLine(ex.ToString)
                Return ex.Message
            End Try
        End Function

    End Class

End Namespace
