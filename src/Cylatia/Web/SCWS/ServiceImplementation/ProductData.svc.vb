' Serves product records through a web service with two lookups: one by shipping reference and one
' by supplier code. Both read from the SQL Server connection string "DefaultSQL". Each lookup
' first runs a parameterised query for the matching products and maps each row into a ProductData
' record in a ProductDataCollection. It then builds a second query from the collected product
' codes to fetch the components those products use from ibill, and appends those rows to the same
' collection. The collection and the elapsed milliseconds are returned in a ProductDataResponse,
' and any exception is printed to debug output and rethrown.
Imports System
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO.StringReader
Imports System.Web.Services


Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.SystemBase.sysFunction


Namespace Cylatia.Web.SCWS.ServiceImplementation

''' <summary>
''' Summary description for ProductData
''' </summary>
<System.Web.Services.WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/02", Name:="ProductData")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
Public Class ProductData
    Implements Cylatia.Web.SCWS.ServiceContracts.IProductData

    ''' <summary>
    ''' Returns the products under one shipping reference plus their components. The order of steps
    ''' matters: the component query is built from the ProductCode values collected by the first
    ''' query, so the collection must be filled before the second SQL string is assembled.
    ''' </summary>
    Public Function GetProductDataByShippingRef(ByVal GetProductDataByShippingRefRequest As ProductDataRequest) As ProductDataResponse Implements IProductData.GetProductDataByShippingRef
        ' Captured before any database work so the reported duration covers both queries and all
        ' row mapping.
        Dim TimeStart As DateTime = Microsoft.VisualBasic.Now
        
        Dim rProductData As Cylatia.Web.SCWS.DataTypes.ProductData = Nothing
        Dim sProductDataResponse As ProductDataResponse = New ProductDataResponse

        ' Created up front so its ResponseDescription can have the timing appended once both
        ' queries finish.
        sProductDataResponse.DBResponse = New DBResponse

        Dim ProductDataCollection As ProductDataCollection = New ProductDataCollection

        Try
            ' Throws if configuration has no "DefaultSQL" entry; that exception reaches the
            ' general Catch below and is rethrown.
            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString

            ' Tamworth
            Dim Con As New SqlConnection(ConnectionString)

            Dim strSQL As String

            ' The left joins keep a product row even when it has no isupplier or istock row, in
            ' which case the supplier columns come back null. The product < 'Z' filter drops codes
            ' that sort at or after 'Z' under the database collation, so 'ABC1' is kept and 'ZED'
            ' is not. The subquery limits products to those on purchase order lines with the given
            ' shipping reference.
            strSQL = "SELECT distinct 0 as RowVersion, supp_code as SuppProdCode, supp_description as SuppProduct, oproduct.alpha_lookup as SuppStyle, " & _
                        " isupplier.product as ProductCode, oproduct.description as Product, oproduct.alpha_lookup as Style, oproduct.pack_qty as NoOfPacks, istock.Weight, isupplier.cubic as Cubic, istock.serial_option as SerialOption " & _
                        " FROM oproduct LEFT OUTER JOIN isupplier ON oproduct.product = isupplier.product" & _
                        " LEFT OUTER JOIN istock " & _
                        " ON oproduct.product = istock.product " & _
                        "   WHERE oproduct.product < '" & "Z" & "' " & _
                        "   AND oproduct.product in (select distinct product from polineitems " & _
                        " WHERE shipping_ref = @ShippingRef " & _
                         " ) "

            ' TAMWORTH
            Dim Com As New SqlCommand(strSQL, Con)
            ' A null ShippingReference is sent as an empty string, so the query then matches only
            ' lines whose shipping_ref is empty. Passing it as a parameter keeps the reference out
            ' of the SQL text.
            Com.Parameters.AddWithValue("@ShippingRef", If(GetProductDataByShippingRefRequest.ShippingReference, ""))

            Debug.Print(strSQL)

            Dim ResultDataAdapter As SqlDataAdapter
            Dim ResultFromService As DataSet

            Debug.Print(DateTime.Now.ToString() & " Start")

            ' Fill opens the still-closed connection itself and closes it again afterwards, which
            ' is why no explicit Open call appears before it.
            ResultDataAdapter = New SqlDataAdapter(Com)
            ResultFromService = New DataSet

            ' Zero removes the command time limit, so a slow query holds the request until the
            ' server answers.
            Com.CommandTimeout = 0
            ResultDataAdapter.Fill(ResultFromService, "Product")

            Debug.Print(DateTime.Now.ToString() & " end - " & ResultFromService.Tables(0).Rows.Count.ToString)

            Dim i As Integer

            ' With zero rows the loop body never runs and the collection stays empty, which later
            ' skips the component query.
            For i = 0 To (ResultFromService.Tables(0).Rows.Count - 1)
                rProductData = New Cylatia.Web.SCWS.DataTypes.ProductData

                ' Text columns are trimmed so a padded value such as 'ABC   ' comes out as 'ABC'.
                ' NoOfPacks below is assigned without trimming.
                rProductData.Product = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("Product"), ""))
                rProductData.ProductCode = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("ProductCode"), ""))
                rProductData.Style = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("Style"), ""))
                rProductData.SuppProdCode = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("SuppProdCode"), ""))
                rProductData.SuppProdDescription = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("SuppProduct"), ""))
                rProductData.SuppStyle = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("SuppStyle"), ""))
                rProductData.NoOfPacks = nz(ResultFromService.Tables(0).Rows(i)("NoOfPacks"), "")

                ProductDataCollection.Add(rProductData)

            Next

            ' Disposed before the variables are reused for the second query; the connection itself
            ' stays usable.
            ResultDataAdapter.Dispose()
            Com.Dispose()

            ' Second SQL Statement to get components used for these products
            strSQL = "SELECT distinct 0 as RowVersion, supp_code as SuppProdCode, supp_description as SuppProduct, oproduct.alpha_lookup as SuppStyle, " & _
                  " oproduct.product as ProductCode, oproduct.description as Product, oproduct.alpha_lookup as Style, oproduct.pack_qty as NoOfPacks, istock.Weight, isupplier.cubic as Cubic, istock.serial_option as SerialOption " & _
                  " FROM oproduct LEFT OUTER JOIN isupplier ON oproduct.product = isupplier.product" & _
                  " LEFT OUTER JOIN istock " & _
                  " ON oproduct.product = istock.product " & _
                  " WHERE oproduct.product in (select raw_material from ibill where raw_material < '" & "Z" & "' " & _
                  " and product in ("

            ' Guards against an empty list, since "product in ()" would be invalid SQL. With no
            ' products, the response is returned with an empty collection.
            If ProductDataCollection.Count > 0 Then

                'Add the first product
                strSQL = strSQL & "'" & Replace(ProductDataCollection(0).ProductCode, "'", "''") & "'"

                'Loop through but add a comma first
                For i = 0 To (ProductDataCollection.Count - 1)
                    ' Product codes are concatenated into the statement rather than passed as
                    ' parameters, so each embedded quote is doubled; for example, O'BRIEN becomes
                    ' 'O''BRIEN'.
                    strSQL = strSQL & ", " & "'" & Replace(ProductDataCollection(i).ProductCode, "'", "''") & "'"

                Next

                ' Closes both the IN list and the subquery parenthesis opened in the base
                ' statement.
                strSQL = strSQL & "))"

                'TAMWORTH SQL Statement
                Com = New SqlCommand(strSQL, Con)

                Debug.Print(strSQL)

                Debug.Print(DateTime.Now.ToString() & " Start")

                ResultDataAdapter = New SqlDataAdapter(Com)
                ResultFromService = New DataSet
                Com.CommandTimeout = 0

                ResultDataAdapter.Fill(ResultFromService, "Product")

                Debug.Print(DateTime.Now.ToString() & " end - " & ResultFromService.Tables(0).Rows.Count.ToString)


                ' Debug output only; the loop below handles zero rows on its own.
                If ResultFromService.Tables(0).Rows.Count > 0 Then
                    Debug.Print(ResultFromService.Tables(0).Rows(0).ToString)
                End If

                For i = 0 To (ResultFromService.Tables(0).Rows.Count - 1)

                    Debug.Print(DateTime.Today.ToLongTimeString & "  - " & CStr(nz(ResultFromService.Tables(0).Rows(i)("Product"), "")))


                    rProductData = New Cylatia.Web.SCWS.DataTypes.ProductData

                    rProductData.Product = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("Product"), ""))
                    rProductData.ProductCode = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("ProductCode"), ""))
                    rProductData.Style = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("Style"), ""))
                    rProductData.SuppProdCode = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("SuppProdCode"), ""))
                    rProductData.SuppProdDescription = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("SuppProduct"), ""))
                    rProductData.SuppStyle = Microsoft.VisualBasic.Trim(nz(ResultFromService.Tables(0).Rows(i)("SuppStyle"), ""))
                    rProductData.NoOfPacks = nz(ResultFromService.Tables(0).Rows(i)("NoOfPacks"), "")

                    ' Components are appended after the products in the same collection, so
                    ' callers receive both kinds of row with nothing marking which is which.
                    ProductDataCollection.Add(rProductData)


                Next

                ResultDataAdapter.Dispose()
                Com.Dispose()
            End If


            ' Fill has already returned the connection to its closed state, so this call only
            ' confirms it.
            Con.Close()

            sProductDataResponse.ProductUpdate = ProductDataCollection

            ' Appends the elapsed milliseconds to whatever text the DBResponse already holds; for
            ' example, a run of 412.5 ms adds "412.5 Milliseconds".
            sProductDataResponse.DBResponse.ResponseDescription = sProductDataResponse.DBResponse.ResponseDescription & (Microsoft.VisualBasic.Now.Subtract(TimeStart).TotalMilliseconds) & " Milliseconds"

            Return sProductDataResponse

        Catch SQLError As SqlClient.SqlException
            ' The exception is only printed to debug output; the bare Throw rethrows it with its
            ' original stack trace.
            Debug.Print(SQLError.ToString)
            Throw
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw
        End Try


    End Function


    ''' <summary>
    ''' Uses the same two-stage lookup as GetProductDataByShippingRef, but the first query selects
    ''' non-obsolete products for one supplier code. A Finally block closes the connection even when
    ''' a query fails.
    ''' </summary>
    Public Function GetProductDataByCredtr(ByVal GetProductDataByCredtrRequest As ProductDataRequest) As ProductDataResponse Implements IProductData.GetProductDataByCredtr
        Dim TimeStart As DateTime = Microsoft.VisualBasic.Now


        Dim rProductData As Cylatia.Web.SCWS.DataTypes.ProductData = Nothing
        Dim sProductDataResponse As ProductDataResponse = New ProductDataResponse

        sProductDataResponse.DBResponse = New Cylatia.Web.SCWS.DataTypes.DBResponse

        Dim ProductDataCollection As ProductDataCollection = New ProductDataCollection

        ' Declared outside the Try so the Finally block can still reach it after an exception.
        Dim TamworthCon As SqlClient.SqlConnection = Nothing

        Try
            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString

            TamworthCon = New SqlClient.SqlConnection(ConnectionString)

            Dim strSQL As String
            Dim strCredtr As String

            ' Maps some incoming supplier names to the codes stored in isupplier.credtr; two of
            ' the names share "1LAZY". Any other value, such as "1ABC", passes through unchanged.
            ' A null Credtr matches no case and falls to Case Else.
            Select Case GetProductDataByCredtrRequest.Credtr
                Case "LAZBOYTHAILAND"
                    strCredtr = "1LAZY"
                Case "PREMIER"
                    strCredtr = "1PRE"
                Case "SUPERB"
                    strCredtr = "1SUP"
                Case "CYLATIA"
                    strCredtr = "1LAZY"
                Case Else
                    strCredtr = GetProductDataByCredtrRequest.Credtr
            End Select

            ' Unlike the shipping query, this uses inner joins through the WHERE clause. A product
            ' is returned only when it has both an isupplier row for this supplier and an istock
            ' row, and that supplier row is not marked obsolete with 'Y'.
            strSQL = "SELECT distinct 0 as RowVersion, supp_code as SuppProdCode, supp_description as SuppProduct, oproduct.alpha_lookup as SuppStyle, " & _
                        " isupplier.product as ProductCode, oproduct.description as Product, oproduct.alpha_lookup as Style, oproduct.pack_qty as NoOfPacks, istock.Weight, isupplier.cubic as Cubic, istock.serial_option as SerialOption " & _
                        " FROM oproduct, isupplier, istock " & _
                        " WHERE oproduct.product = isupplier.product " & _
                        "   AND oproduct.product = istock.product " & _
                        "   AND oproduct.product < '" & "Z" & "' " & _
                        "   AND isupplier.obsolete <> 'Y'" & _
                        "   AND isupplier.credtr = @Credtr"

            ' TAMWORTH
            Dim SQLComTamworth As New SqlClient.SqlCommand(strSQL, TamworthCon)
            ' A null code becomes an empty string, which matches only suppliers stored with an
            ' empty credtr.
            SQLComTamworth.Parameters.AddWithValue("@Credtr", If(strCredtr, ""))

            Debug.Print(strSQL)

            Dim sqlDataAdapterTamworth As SqlClient.SqlDataAdapter
            Dim dsTamworthResult As DataSet

            Debug.Print(DateTime.Now.ToString() & " Start")

            sqlDataAdapterTamworth = New SqlClient.SqlDataAdapter(SQLComTamworth)
            dsTamworthResult = New DataSet

            SQLComTamworth.CommandTimeout = 0
            sqlDataAdapterTamworth.Fill(dsTamworthResult, "Product")

            Debug.Print(DateTime.Now.ToString() & " end - " & dsTamworthResult.Tables(0).Rows.Count.ToString)

            Dim i As Integer

            ' When no products match, the collection stays empty and the component query further
            ' down is skipped.
            If dsTamworthResult.Tables(0).Rows.Count > 0 Then

                Debug.Print(dsTamworthResult.Tables(0).Rows(0).ToString)

                For i = 0 To (dsTamworthResult.Tables(0).Rows.Count - 1)
                    rProductData = New Cylatia.Web.SCWS.DataTypes.ProductData

                    rProductData.Product = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("Product"), ""))
                    rProductData.ProductCode = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("ProductCode"), ""))
                    rProductData.Style = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("Style"), ""))
                    rProductData.SuppProdCode = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("SuppProdCode"), ""))
                    rProductData.SuppProdDescription = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("SuppProduct"), ""))
                    rProductData.SuppStyle = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("SuppStyle"), ""))
                    rProductData.NoOfPacks = nz(dsTamworthResult.Tables(0).Rows(i)("NoOfPacks"), "")

                    ProductDataCollection.Add(rProductData)


                Next
            End If
           
            ' Disposed before the variables are reassigned for the component query.
            sqlDataAdapterTamworth.Dispose()
            SQLComTamworth.Dispose()

            ' Second SQL Statement to get components used for these products
            strSQL = "SELECT distinct 0 as RowVersion, supp_code as SuppProdCode, supp_description as SuppProduct, oproduct.alpha_lookup as SuppStyle, " & _
                  " oproduct.product as ProductCode, oproduct.description as Product, oproduct.alpha_lookup as Style, oproduct.pack_qty as NoOfPacks, istock.Weight, isupplier.cubic as Cubic, istock.serial_option as SerialOption " & _
                  " FROM oproduct LEFT OUTER JOIN isupplier ON oproduct.product = isupplier.product" & _
                  " LEFT OUTER JOIN istock " & _
                  " ON oproduct.product = istock.product " & _
                  " WHERE oproduct.product in (select raw_material from ibill where raw_material < '" & "Z" & "' " & _
                  " and product in ("

            ' Same guard as in the shipping lookup, because an empty IN list would not be valid
            ' SQL.
            If ProductDataCollection.Count > 0 Then

                'Add the first product
                strSQL = strSQL & "'" & Replace(ProductDataCollection(0).ProductCode, "'", "''") & "'"

                'Loop through but add a comma first
                For i = 0 To (ProductDataCollection.Count - 1)
                    ' Quotes are doubled the same way, since the codes are spliced directly into
                    ' the SQL text.
                    strSQL = strSQL & ", " & "'" & Replace(ProductDataCollection(i).ProductCode, "'", "''") & "'"

                Next

                strSQL = strSQL & "))"

                'TAMWORTH SQL Statement
                SQLComTamworth = New SqlClient.SqlCommand(strSQL, TamworthCon)

                Debug.Print(strSQL)

                Debug.Print(DateTime.Now.ToString() & " Start")

                sqlDataAdapterTamworth = New SqlClient.SqlDataAdapter(SQLComTamworth)
                dsTamworthResult = New DataSet
                SQLComTamworth.CommandTimeout = 0

                sqlDataAdapterTamworth.Fill(dsTamworthResult, "Product")

                Debug.Print(DateTime.Now.ToString() & " end - " & dsTamworthResult.Tables(0).Rows.Count.ToString)


                If dsTamworthResult.Tables(0).Rows.Count > 0 Then
                    Debug.Print(dsTamworthResult.Tables(0).Rows(0).ToString)
                End If

                For i = 0 To (dsTamworthResult.Tables(0).Rows.Count - 1)

                    Debug.Print(DateTime.Today.ToLongTimeString & "  - " & CStr(nz(dsTamworthResult.Tables(0).Rows(i)("Product"), "")))


                    rProductData = New Cylatia.Web.SCWS.DataTypes.ProductData

                    rProductData.Product = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("Product"), ""))
                    rProductData.ProductCode = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("ProductCode"), ""))
                    rProductData.Style = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("Style"), ""))
                    rProductData.SuppProdCode = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("SuppProdCode"), ""))
                    rProductData.SuppProdDescription = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("SuppProduct"), ""))
                    rProductData.SuppStyle = Microsoft.VisualBasic.Trim(nz(dsTamworthResult.Tables(0).Rows(i)("SuppStyle"), ""))
                    rProductData.NoOfPacks = nz(dsTamworthResult.Tables(0).Rows(i)("NoOfPacks"), "")

                    ' Components are appended after the supplier's products in the single
                    ' collection that is returned.
                    ProductDataCollection.Add(rProductData)


                Next

                sqlDataAdapterTamworth.Dispose()
                SQLComTamworth.Dispose()
            End If


            ' Fill has already closed the connection, so on success the Finally check finds it
            ' closed and does nothing.
            TamworthCon.Close()

            sProductDataResponse.ProductUpdate = ProductDataCollection

            Dim Timefinish As DateTime = Microsoft.VisualBasic.Now

            ' Measures from the start of the method to this point. For example, a start at
            ' 10:00:00.000 and a finish at 10:00:01.250 append "1250 Milliseconds".
            sProductDataResponse.DBResponse.ResponseDescription = sProductDataResponse.DBResponse.ResponseDescription & Timefinish.Subtract(TimeStart).TotalMilliseconds & " Milliseconds"

            Return sProductDataResponse

        Catch SQLError As SqlClient.SqlException
            Debug.Print(SQLError.ToString)
            Throw
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw
        Finally
            ' Runs whether the method returns or throws, and closes the connection only when its
            ' state is not Closed.
            If Not TamworthCon Is Nothing Then
                If Not TamworthCon.State = ConnectionState.Closed Then
                    TamworthCon.Close()
                    TamworthCon = Nothing
                End If
            End If
        End Try

    End Function
End Class

Partial Public Class ProductDataAdapter
    Implements IProductData

End Class

End Namespace
