Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.DataSet
Imports System.Data.OleDb
Imports IBM.Data.Informix
Imports System.web.httpcontext
Imports System.web
Imports System.Security
Imports Cylatia.Web.SCWS.BusinessLogic
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts


Namespace Cylatia.Web.SCWS.ServiceImplementation
''' <summary>
''' Retailers is published as an ASMX web service implementing IRetailers. Its XML namespace is the
''' ServiceContracts one, which differs from the DataTypes namespace used by PurchaseOrders.
''' </summary>
<WebServiceBindingAttribute(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True), _
 WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/02", Name:="Retailers")> _
Public Class Retailers
    Implements IRetailers
    ''' <summary>
    ''' This login checker is used by GetRetailersByPriceBook to validate the whole request.
    ''' </summary>
    Private cLoginCheck As New CheckLogin
    Public Function GetRetailersByLongLat(ByVal RetailerListRequest As ServiceContracts.RetailerListRequest) As ServiceContracts.RetailerListResponse Implements IRetailers.GetRetailersByLongLat
        Throw New Exception("The method or operation is not implemented.")
    End Function
    Public Function GetRetailersByPostCode(ByVal RetailerListRequest As ServiceContracts.RetailerListRequest) As ServiceContracts.RetailerListResponse Implements IRetailers.GetRetailersByPostCode
        Throw New Exception("The method or operation is not implemented.")
    End Function

    ''' <summary>
    ''' Lists retailers whose price_code contains the requested PriceBook text. The address columns
    ''' are joined from postcode when Country is exactly "AU" and from dpost otherwise.
    ''' </summary>
    Public Function GetRetailersByPriceBook(ByVal RetailerListRequest As ServiceContracts.RetailerListRequest) As ServiceContracts.RetailerListResponse Implements IRetailers.GetRetailersByPriceBook
        If Not cLoginCheck.RetailersSvcCheck(RetailerListRequest) Then
            Throw New System.Security.SecurityException("Login/Password Invalid")
        End If
        Dim l_Retailer As DataTypes.RetailerData = Nothing
        Dim l_RetailerCollection As DataTypes.RetailerDataCollection
        Dim l_Resp As New ServiceContracts.RetailerListResponse
        l_RetailerCollection = New DataTypes.RetailerDataCollection

        Try

            Dim l_sConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
            Dim myConnection As New IBM.Data.Informix.IfxConnection(l_sConnectionString)

            Dim strSqlCmd As String
            ' The comparison is exact, so "au", Nothing and every other value take the dpost
            ' branch.
            If RetailerListRequest.Country = "AU" Then
                ' "outer postcode" is an Informix outer join. Retailers without a matching
                ' postcode row are still returned, with null postcode columns, but only when
                ' store_postcode itself is not null.
                strSqlCmd = "SELECT debtors.debtor, dinfo.store_name, dinfo.store_addr1, dinfo.store_addr2, dinfo.store_addr3, dinfo.store_postcode, price_code, postcode.state, postcode.town, postcode.postcode, debtors.phone" & _
                     " FROM debtors, dinfo, outer postcode" & _
                     " WHERE debtors.debtor = dinfo.debtor" & _
                     "    AND dinfo.store_postcode = postcode.postcode" & _
                     "    AND dinfo.store_postcode is not null" & _
                     "    AND debtors.price_code like ?"
            Else
                strSqlCmd = "SELECT debtors.debtor, dinfo.store_name, dinfo.store_addr1, dinfo.store_addr2, dinfo.store_addr3, dinfo.store_postcode, price_code, dpost.city, dpost.town, dpost.num_code, debtors.phone" & _
                         " FROM debtors, dinfo, outer dpost" & _
                         " WHERE debtors.debtor = dinfo.debtor" & _
                         "    AND dinfo.store_postcode = dpost.unique_code" & _
                         "    AND dinfo.store_postcode is not null" & _
                         "    AND debtors.price_code like ?"
            End If

            Dim sqlComm As New IBM.Data.Informix.IfxCommand(strSqlCmd, myConnection)
            ' The PriceBook text is wrapped in % wildcards, so "AB" matches "XABY". VB's & treats
            ' Nothing as "", which makes an empty or missing PriceBook become "%%" and match every
            ' non-null price_code.
            sqlComm.Parameters.Add(New IBM.Data.Informix.IfxParameter("price_code", "%" & RetailerListRequest.PriceBook & "%"))
            Debug.Print(strSqlCmd)
            Debug.Print(Now.ToString + " Start")
            Dim myAdapter As New IBM.Data.Informix.IfxDataAdapter(sqlComm)
            Dim ds As New System.Data.DataSet()
            sqlComm.CommandTimeout = 0 ' no timeout '

            myAdapter.Fill(ds, "Retailer")
            Debug.Print(Now.ToString + " end - " + ds.Tables(0).Rows.Count.ToString)

            ' Each value is trimmed of leading and trailing spaces before it is stored, so padded
            ' CHAR columns arrive without their padding.
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                l_Retailer = New DataTypes.RetailerData
                l_Retailer.DebtorCode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("debtor"), ""))
                l_Retailer.StoreName = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_name"), ""))
                l_Retailer.StoreAddr1 = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_addr1"), ""))
                l_Retailer.StoreAddr2 = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_addr2"), ""))
                l_Retailer.StoreAddr3 = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_addr3"), ""))
                l_Retailer.StorePostCode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_postcode"), ""))
                l_Retailer.PriceBook = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("price_code"), ""))
                ' This repeats the same Country test used to build the query. That guarantees the
                ' column names read here ("state"/"postcode" or "city"/"num_code") exist in the
                ' result.
                If RetailerListRequest.Country = "AU" Then
                    l_Retailer.RegionCity = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("state"), ""))
                    l_Retailer.PostNumCode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("postcode"), ""))
                Else
                    l_Retailer.RegionCity = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("city"), ""))
                    l_Retailer.PostNumCode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("num_code"), ""))
                End If
                l_Retailer.TownSuburb = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("town"), ""))
                l_Retailer.PhoneNumber = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("phone"), ""))
                ' WebSite and Email are the same literal values for every retailer and are not
                ' read from the row.
                l_Retailer.WebSite = "http://www.test.test"
                l_Retailer.Email = "enquires@test.test"
                l_RetailerCollection.Add(l_Retailer)
            Next


            myAdapter.Dispose()
            sqlComm.Dispose()
            myConnection.Close()


            l_Resp.RetailerDataCollection = l_RetailerCollection
            Return l_Resp

        Catch ex As IBM.Data.Informix.IfxException
            Debug.Print(ex.ToString)
            Throw

        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw

        End Try

    End Function
    Public Function GetRetailersByState(ByVal RetailerListRequest As ServiceContracts.RetailerListRequest) As ServiceContracts.RetailerListResponse Implements IRetailers.GetRetailersByState
        Throw New Exception("The method or operation is not implemented.")
    End Function
    ''' <summary>
    ''' Checks the login name and password inline, builds at most one filter condition, and then
    ''' lists retailers whose acct_status is 'A' or 'S'. AU requests read the web_ tables joined to
    ''' postcode, while all other requests read debtors and dinfo joined to dpost.
    ''' </summary>
    Public Function GetRetailersPriceBooks(ByVal RetailerListRequest As ServiceContracts.RetailerListRequest) As ServiceContracts.RetailerListResponse Implements IRetailers.GetRetailersPriceBooks
        Dim l_Retailer As DataTypes.RetailerData = Nothing
        Dim l_RetailerCollection As DataTypes.RetailerDataCollection
        Dim l_Resp As New ServiceContracts.RetailerListResponse
        l_RetailerCollection = New DataTypes.RetailerDataCollection
        Dim regioncode As String

        ' A missing token or a missing login name raises ArgumentNullException before any password
        ' is compared.
        If RetailerListRequest.LoginToken Is Nothing Then
            Throw New ArgumentNullException("LoginToken")
        End If

        If RetailerListRequest.LoginToken.Login Is Nothing Then
            Throw New ArgumentNullException("LoginToken")
        End If


        ' UCase makes the login name case-insensitive, while the password must match exactly. Any
        ' login name not listed is rejected with the same message as a wrong password.
        Select Case UCase(RetailerListRequest.LoginToken.Login)
            Case "GARDAREL"
                If RetailerListRequest.LoginToken.Password <> "<PASSWORD_1>" Then
                    Throw New System.Security.SecurityException("Login/Password Invalid")
                End If
            Case "CYLATIA"
                If RetailerListRequest.LoginToken.Password <> "<PASSWORD_2>" Then
                    Throw New System.Security.SecurityException("Login/Password Invalid")
                End If
            Case Else
                Throw New System.Security.SecurityException("Login/Password Invalid")
        End Select

        Dim l_SqlWhere As String
        Dim l_SqlParam As String = Nothing
        ' " 1=1 " is the default filter, so the query's trailing "AND " always has a condition.
        ' With neither State nor PriceBook given, every row with acct_status 'A' or 'S' is
        ' returned.
        l_SqlWhere = " 1=1 "
        ' Trim of Nothing returns "", so a missing State counts as absent and the default filter
        ' stays.
        If Not Trim(RetailerListRequest.State) = "" Then
            'RetailerListRequest.State has come to carry equal values from either the state_class or a city where applicable for AU and NZ respectively
            If RetailerListRequest.Country = "AU" Then
                l_SqlWhere = " postcode.state = ?"
            Else
                l_SqlWhere = " dpost.city = ?"
            End If
            l_SqlParam = RetailerListRequest.State
        End If
        ' A non-empty PriceBook overwrites both the filter and the parameter, so at most one value
        ' is ever bound. Despite its name, PriceBook is matched against the debtor code. For
        ' example, Country "AU" with State "VIC" and PriceBook "D100" filters only on
        ' web_debtors.debtor = "D100".
        If Not Trim(RetailerListRequest.PriceBook) = "" Then
            l_SqlWhere = "debtors.debtor = ?"
            l_SqlParam = RetailerListRequest.PriceBook
            If RetailerListRequest.Country = "AU" Then
                ' The prefix is needed because the AU query reads web_debtors rather than debtors.
                l_SqlWhere = "web_" & l_SqlWhere
            End If
        End If

        Try

            Dim l_sConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
            Dim myConnection As New IBM.Data.Informix.IfxConnection(l_sConnectionString)

            Dim strSqlCmd As String
            If RetailerListRequest.Country = "AU" Then
                ' Here postcode is an inner join, so AU retailers without a matching postcode are
                ' dropped, while zemail stays an outer join. The town column is only a blank
                ' literal aliased postcode__town, and AU row mapping never reads "town".
                strSqlCmd = "SELECT web_debtors.debtor, web_debtors.region, web_dinfo.store_name, web_dinfo.store_addr1, web_dinfo.store_addr2, web_dinfo.store_addr3, web_dinfo.store_postcode, their_debtor price_books, postcode.state, ' ' postcode__town, postcode.postcode, web_debtors.phone, zemail.web_email, zemail.web_url" & _
                     " FROM web_debtors, web_dinfo, postcode, outer zemail " & _
                     " WHERE web_debtors.debtor = web_dinfo.debtor" & _
                     "    AND web_dinfo.store_postcode = postcode.postcode" & _
                     "    AND web_debtors.debtor = zemail.account" & _
                     "    AND (web_debtors.acct_status = 'A' or web_debtors.acct_status = 'S') AND " & l_SqlWhere
            Else
                ' Both dpost and zemail are outer joins here, so retailers missing either still
                ' appear, as long as store_postcode is not null.
                strSqlCmd = "SELECT debtors.debtor, debtors.region, dinfo.store_name, dinfo.store_addr1, dinfo.store_addr2, dinfo.store_addr3, dinfo.store_postcode, price_code price_books, dpost.city, dpost.town, dpost.num_code, debtors.phone, zemail.web_email, zemail.web_url" & _
                         " FROM debtors, dinfo, outer dpost, outer zemail " & _
                         " WHERE debtors.debtor = dinfo.debtor" & _
                         "    AND dinfo.store_postcode = dpost.unique_code" & _
                         "    AND dinfo.store_postcode is not null" & _
                         "   AND debtors.debtor = zemail.account" & _
                         "    AND (debtors.acct_status = 'A' or debtors.acct_status = 'S') AND " & l_SqlWhere
            End If
            Dim sqlComm As New IBM.Data.Informix.IfxCommand(strSqlCmd, myConnection)
            ' The parameter is added only when a filter value was chosen. The default " 1=1 "
            ' filter has no "?" placeholder, so it needs no bound value.
            If l_SqlParam IsNot Nothing Then
                sqlComm.Parameters.Add(New IBM.Data.Informix.IfxParameter("where_value", l_SqlParam))
            End If
            Debug.Print(strSqlCmd)
            Debug.Print(Now.ToString + " Start")
            Dim myAdapter As New IBM.Data.Informix.IfxDataAdapter(sqlComm)
            Dim ds As New System.Data.DataSet()
            sqlComm.CommandTimeout = 0 ' no timeout '

            myAdapter.Fill(ds, "Retailer")
            Debug.Print(Now.ToString + " end - " + ds.Tables(0).Rows.Count.ToString)

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                l_Retailer = New DataTypes.RetailerData
                l_Retailer.DebtorCode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("debtor"), ""))
                l_Retailer.StoreName = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_name"), ""))
                l_Retailer.StoreAddr1 = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_addr1"), ""))
                l_Retailer.StoreAddr2 = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_addr2"), ""))
                l_Retailer.StoreAddr3 = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_addr3"), ""))
                l_Retailer.StorePostCode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("store_postcode"), ""))
                l_Retailer.PriceBook = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("price_books"), ""))
                If RetailerListRequest.Country = "AU" Then
                    ' Region codes are folded into one letter: "20SY" becomes "E", "60PE" becomes
                    ' "W", and anything else becomes "X". For example, region "20SY" with state
                    ' "VIC" gives a RegionCity of "E|VIC".
                    regioncode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("region"), ""))
                    If regioncode = "20SY" Then
                        regioncode = "E"
                    ElseIf regioncode = "60PE" Then
                        regioncode = "W"
                    Else
                        regioncode = "X"
                    End If
                    l_Retailer.RegionCity = regioncode & "|" & Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("state"), ""))
                    ' PostNumCode is then overwritten with the postcode on the next lines, while
                    ' TownSuburb stays a single space for AU rows.
                    l_Retailer.PostNumCode = " "
                    l_Retailer.TownSuburb = " "
                    l_Retailer.PostNumCode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("postcode"), ""))
                Else
                    l_Retailer.RegionCity = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("city"), ""))
                    l_Retailer.PostNumCode = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("num_code"), ""))
                    l_Retailer.TownSuburb = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("town"), ""))
                End If
                l_Retailer.PhoneNumber = Trim(Cylatia.SystemBase.sysFunction.nz(ds.Tables(0).Rows(i).Item("phone"), ""))
                ' As in GetRetailersByPriceBook, every retailer receives the same fixed WebSite
                ' and Email literals.
                l_Retailer.WebSite = "http://www.test.test"
                l_Retailer.Email = "enquires@test.test"
                l_RetailerCollection.Add(l_Retailer)
            Next


            myAdapter.Dispose()
            sqlComm.Dispose()
            myConnection.Close()


            l_Resp.RetailerDataCollection = l_RetailerCollection
            ' A full garbage collection is forced on every successful call, just before the
            ' response is returned.
            GC.Collect()
            Return l_Resp

        Catch ex As IBM.Data.Informix.IfxException
            Debug.Print(ex.ToString)
            Throw

        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw

        End Try

    End Function
End Class
End Namespace
