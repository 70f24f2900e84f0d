Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.ServiceImplementation

Namespace Tests

    <TestFixture()> _
    Public Class RetailerTests

        ''' <summary>
        ''' State and PriceBook start empty; tests set them when they want a filter.
        ''' </summary>
        Private Function Request(ByVal login As String, ByVal password As String, ByVal country As String) As RetailerListRequest
            Return New RetailerListRequest With {.LoginToken = New LoginToken With {.Login = login, .Password = password}, .Country = country, .State = "", .PriceBook = ""}
        End Function

        ''' <summary>
        ''' Renders each retailer as code:region:post:town and sorts the list, so comparisons do not
        ''' depend on result order; missing values leave empty slots, as in "D3:::".
        ''' </summary>
        Private Function Codes(ByVal retailers As RetailerDataCollection) As String
            Dim list As New List(Of String)
            For Each r As RetailerData In retailers
                list.Add(r.DebtorCode & ":" & r.RegionCity & ":" & r.PostNumCode & ":" & r.TownSuburb)
            Next
            list.Sort()
            Return String.Join(" ", list)
        End Function

        <SetUp()> _
        Public Sub Rows()
            TestDatabase.Clear()
            ' The price books PB1X, OTHER, PB1 and PB1 exercise the price book filter; the fifth
            ' column also differs: A for D1 and D3, S for D2 and C for D4.
            TestDatabase.Exec("insert into debtors values ('D1', 'PB1X', '02 1111', '', 'A', 'N1'), ('D2', 'OTHER', '02 2222', '', 'S', 'N2'), ('D3', 'PB1', '02 3333', '', 'A', 'N3'), ('D4', 'PB1', '', '', 'C', '')")
            ' D1's post code 2000 is in both postcode and dpost, D2's N2 is only in dpost, D3's
            ' 9999 is in neither, and D4 has none.
            TestDatabase.Exec("insert into dinfo values ('D1', 'Store One', 'A1', 'A2', 'A3', '2000'), ('D2', 'Store Two', '', '', '', 'N2'), ('D3', 'Store Three', '', '', '', '9999'), ('D4', 'Store Four', '', '', '', null)")
            TestDatabase.Exec("insert into postcode values ('2000', 'NSW', 'SYDNEY'), ('6000', 'WA', 'PERTH'), ('3000', 'VIC', 'MELBOURNE')")
            TestDatabase.Exec("insert into dpost values ('2000', 'AKL', 'PONSONBY', '1011'), ('N2', 'WLG', 'TE ARO', '6011')")
        End Sub

        <Test()> _
        Public Sub GetRetailersByPriceBookInAustraliaJoinsThePostcodeWhenThereIsOne()
            Dim r As RetailerListRequest = Request("PARTNERONE", "<PARTNERONE_PASSWORD>", "AU")
            r.PriceBook = "PB1"
            Dim retailers As RetailerDataCollection = New Retailers().GetRetailersByPriceBook(r).RetailerDataCollection
            ' D1 joins postcode 2000 for NSW and SYDNEY, and D3 has no postcode row but is still
            ' returned with empty fields; D2, with price book OTHER, and D4 are absent.
            Assert.AreEqual("D1:NSW:2000:SYDNEY D3:::", Codes(retailers))
            Assert.AreEqual("Store One", retailers.Find(Function(x) x.DebtorCode = "D1").StoreName)
            ' The returned price book is the debtor's own PB1X, not the requested PB1.
            Assert.AreEqual("PB1X", retailers.Find(Function(x) x.DebtorCode = "D1").PriceBook)
        End Sub

        <Test()> _
        Public Sub GetRetailersByPriceBookElsewhereJoinsTheDeliveryPost()
            Dim r As RetailerListRequest = Request("VENDORADMIN", "<VENDORADMIN_PASSWORD>", "NZ")
            r.PriceBook = "PB1"
            ' Outside Australia the same debtors take region, post number and suburb from dpost,
            ' so D1 becomes AKL, 1011 and PONSONBY.
            Assert.AreEqual("D1:AKL:1011:PONSONBY D3:::", Codes(New Retailers().GetRetailersByPriceBook(r).RetailerDataCollection))
        End Sub

        <Test()> _
        Public Sub AWrongPasswordThrows()
            Assert.Throws(Of System.Security.SecurityException)(Sub() Call New Retailers().GetRetailersByPriceBook(Request("PARTNERONE", "x", "AU")))
            ' Both retailer operations check the login and throw on a bad password.
            Assert.Throws(Of System.Security.SecurityException)(Sub() Call New Retailers().GetRetailersPriceBooks(Request("GARDAREL", "x", "AU")))
        End Sub

        <Test()> _
        Public Sub GetRetailersPriceBooksInAustraliaGivesRegionCodesAndFilters()
            ' Four web debtors; W3 carries C in the fourth column, and the fifth column is what
            ' comes back as PriceBook.
            TestDatabase.Exec("insert into web_debtors values ('W1', '20SY', '1', 'A', 'TD1'), ('W2', '60PE', '2', 'S', 'TD2'), ('W3', '20SY', '3', 'C', 'TD3'), ('W4', '30ME', '4', 'A', 'TD4')")
            TestDatabase.Exec("insert into web_dinfo values ('W1', 'S1', '', '', '', '2000'), ('W2', 'S2', '', '', '', '6000'), ('W3', 'S3', '', '', '', '2000'), ('W4', 'S4', '', '', '', '3000')")
            TestDatabase.Exec("insert into zemail values ('W1', 'w1@test', 'w1.test')")
            Dim r As RetailerListRequest = Request("GARDAREL", "<PASSWORD_1>", "AU")
            ' W3 is expected to be missing. Each region shows as a code, a bar and the state, so
            ' W1 at 2000 gives "E|NSW". The town comes back as a single space, which is why a
            ' double space separates the entries and the string ends in a space.
            Assert.AreEqual("W1:E|NSW:2000:  W2:W|WA:6000:  W4:X|VIC:3000: ", Codes(New Retailers().GetRetailersPriceBooks(r).RetailerDataCollection))
            r.State = "WA"
            ' Setting State to WA leaves only W2.
            Assert.AreEqual("W2:W|WA:6000: ", Codes(New Retailers().GetRetailersPriceBooks(r).RetailerDataCollection))
            ' A second login, now with PriceBook set to the debtor code W1, is expected to return
            ' just W1, with TD1 as its price book.
            r.LoginToken = New LoginToken With {.Login = "CYLATIA", .Password = "<PASSWORD_2>"}
            r.PriceBook = "W1"
            Dim retailers As RetailerDataCollection = New Retailers().GetRetailersPriceBooks(r).RetailerDataCollection
            Assert.AreEqual(1, retailers.Count)
            Assert.AreEqual("TD1", retailers(0).PriceBook)
        End Sub

        <Test()> _
        Public Sub GetRetailersPriceBooksElsewhereFiltersTheCityBeforeTheOuterJoin()
            Dim r As RetailerListRequest = Request("GARDAREL", "<PASSWORD_1>", "NZ")
            r.State = "AKL"
            ' Only D1's delivery post lies in city AKL, yet D2 and D3 still come back with empty
            ' fields, so the city filter limits the joined delivery-post rows, not the debtors; D4
            ' is again absent.
            Assert.AreEqual("D1:AKL:1011:PONSONBY D2::: D3:::", Codes(New Retailers().GetRetailersPriceBooks(r).RetailerDataCollection))
        End Sub

    End Class

End Namespace
