' Runs the Retailers service on a locally created instance through NUnit, calling
' GetRetailersPriceBooks, GetRetailersByState, GetRetailersByPostCode and GetRetailersByPriceBook.
' Each test builds a RetailerListRequest with the same TESTRETAILER login and sets Country to NZ
' or AU. It fills at most one search value from the fields the constructor sets, leaves the other
' string filters empty, and then checks only that a response object came back. The NZ and AU
' regions mirror each other test for test and differ only in country code and filter values.
Imports System
Imports NUnit.Framework
Imports Cylatia.Web.SCWS.ServiceImplementation
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.ServiceContracts
Imports System.Diagnostics


Namespace Cylatia.Web.SCWS.NUnit
<TestFixture()> _
Public Class TestGetRetailers

    ''' <summary>
    ''' New Zealand filter values that the NZ tests pass one at a time. State and postcode go into
    ''' the matching request fields, and the price book value goes into PriceBook.
    ''' </summary>
    Dim cNZState, cNZPostcode, cNZPriceBook As String
    Dim cNZLongitude, cNZLatitude As Double

    ''' <summary>
    ''' Australian counterparts of the NZ fields. The price book here is a letter, while the NZ one
    ''' is a digit, and both are sent as strings.
    ''' </summary>
    Dim cAUState, cAUPostcode, cAUPriceBook As String
    Dim cAULongitude, cAULatitude As Double

    ''' <summary>
    ''' NUnit builds the fixture through this parameterless constructor, so these values are in
    ''' place before any test reads them. Both countries get the same longitude of 143 and latitude
    ''' of -36, so the two coordinate tests send identical numbers.
    ''' </summary>
    Sub New()
        ' intialise variables
        cNZState = "AKL"
        cNZPostcode = "AUC90"
        cNZPriceBook = "1"
        cNZLongitude = 143
        cNZLatitude = -36

        cAUState = "NSW"
        cAUPostcode = "2170"
        cAUPriceBook = "G"
        cAULongitude = 143
        cAULatitude = -36


    End Sub


    ''' <summary>
    ''' Every test shares this field, but each one assigns a new Retailers before its call, so no
    ''' Retailers instance carries over from one test to the next whatever order NUnit runs them in.
    ''' </summary>
    Dim cRetailersWS As Retailers

#Region "New Zealand Retailers Tests"

    ''' <summary>
    ''' State, Postcode and PriceBook are all empty strings, so Country is the only value that sets
    ''' this request apart from the other price-book tests.
    ''' </summary>
    <Test()> Public Sub Test_NZGetRetailersPriceBooksAll()

        cRetailersWS = New Retailers

        Dim p_RetailersPriceBooksRequest As New RetailerListRequest
        Dim p_RetailersPriceBooksResponse As New RetailerListResponse

        p_RetailersPriceBooksRequest.LoginToken = New LoginToken
        p_RetailersPriceBooksRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersPriceBooksRequest.LoginToken.Password = "<password>"
        p_RetailersPriceBooksRequest.Country = "NZ"
        p_RetailersPriceBooksRequest.State = ""
        p_RetailersPriceBooksRequest.Postcode = ""
        p_RetailersPriceBooksRequest.PriceBook = ""

        p_RetailersPriceBooksResponse = cRetailersWS.GetRetailersPriceBooks(p_RetailersPriceBooksRequest)

        ' IsNotNull passes for any non-null response, including one with zero records. The message
        ' holds the record count plus the collection's ToString text, and it is built before the
        ' assertion runs, so RetailerDataCollection must be non-null for the test to get this far.
        Assert.IsNotNull(p_RetailersPriceBooksResponse, p_RetailersPriceBooksResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersPriceBooksResponse.RetailerDataCollection.ToString)
        ' Writes the collection's ToString text to the debug listeners, for example a debugger's
        ' output window, for manual inspection. It has no effect on whether the test passes.
        Debug.WriteLine(p_RetailersPriceBooksResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' Same request as the all-records price-book test, except that State is set to cNZState.
    ''' </summary>
    <Test()> Public Sub Test_NZGetRetailersPriceBooksState()

        cRetailersWS = New Retailers

        Dim p_RetailersPriceBooksRequest As New RetailerListRequest
        Dim p_RetailersPriceBooksResponse As New RetailerListResponse

        p_RetailersPriceBooksRequest.LoginToken = New LoginToken
        p_RetailersPriceBooksRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersPriceBooksRequest.LoginToken.Password = "<password>"
        p_RetailersPriceBooksRequest.Country = "NZ"
        p_RetailersPriceBooksRequest.State = cNZState
        p_RetailersPriceBooksRequest.Postcode = ""
        p_RetailersPriceBooksRequest.PriceBook = ""

        p_RetailersPriceBooksResponse = cRetailersWS.GetRetailersPriceBooks(p_RetailersPriceBooksRequest)

        Assert.IsNotNull(p_RetailersPriceBooksResponse, p_RetailersPriceBooksResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersPriceBooksResponse.RetailerDataCollection.ToString)
        ' Reading element 0 needs at least one record. If the state has no retailers, this line
        ' throws even though the assertion above passed, and the test fails.
        Debug.WriteLine(p_RetailersPriceBooksResponse.RetailerDataCollection(0).TownSuburb)
    End Sub

    ''' <summary>
    ''' Postcode-only version of the NZ price-book query. Unlike its two siblings, it writes nothing
    ''' to debug output.
    ''' </summary>
    <Test()> Public Sub Test_NZGetRetailersPriceBooksPostcode()

        cRetailersWS = New Retailers

        Dim p_RetailersPriceBooksRequest As New RetailerListRequest
        Dim p_RetailersPriceBooksResponse As New RetailerListResponse

        p_RetailersPriceBooksRequest.LoginToken = New LoginToken
        p_RetailersPriceBooksRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersPriceBooksRequest.LoginToken.Password = "<password>"
        p_RetailersPriceBooksRequest.Country = "NZ"
        p_RetailersPriceBooksRequest.State = ""
        p_RetailersPriceBooksRequest.Postcode = cNZPostcode
        p_RetailersPriceBooksRequest.PriceBook = ""

        p_RetailersPriceBooksResponse = cRetailersWS.GetRetailersPriceBooks(p_RetailersPriceBooksRequest)

        Assert.IsNotNull(p_RetailersPriceBooksResponse, p_RetailersPriceBooksResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersPriceBooksResponse.RetailerDataCollection.ToString)

    End Sub

    ''' <summary>
    ''' Uses the same state-only request as the NZ price-book state test but sends it to
    ''' GetRetailersByState, so the two methods can be compared on one input.
    ''' </summary>
    <Test()> Public Sub Test_NZGetRetailersByState()

        cRetailersWS = New Retailers

        Dim p_RetailersRequest As New RetailerListRequest
        Dim p_RetailersResponse As New RetailerListResponse

        p_RetailersRequest.LoginToken = New LoginToken
        p_RetailersRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersRequest.LoginToken.Password = "<password>"
        p_RetailersRequest.Country = "NZ"
        p_RetailersRequest.State = cNZState
        p_RetailersRequest.Postcode = ""
        p_RetailersRequest.PriceBook = ""

        p_RetailersResponse = cRetailersWS.GetRetailersByState(p_RetailersRequest)

        ' The message here carries only the record count, not the collection text that the other
        ' assertions include.
        Assert.IsNotNull(p_RetailersResponse, p_RetailersResponse.RetailerDataCollection.Count & " - Records Returned")
    End Sub

    ''' <summary>
    ''' Postcode cNZPostcode is the only filter, and it goes to GetRetailersByPostCode.
    ''' </summary>
    <Test()> Public Sub Test_NZGetRetailersByPostCode()

        cRetailersWS = New Retailers

        Dim p_RetailersRequest As New RetailerListRequest
        Dim p_RetailersResponse As New RetailerListResponse

        p_RetailersRequest.LoginToken = New LoginToken
        p_RetailersRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersRequest.LoginToken.Password = "<password>"
        p_RetailersRequest.Country = "NZ"
        p_RetailersRequest.State = ""
        p_RetailersRequest.Postcode = cNZPostcode
        p_RetailersRequest.PriceBook = ""

        p_RetailersResponse = cRetailersWS.GetRetailersByPostCode(p_RetailersRequest)

        Assert.IsNotNull(p_RetailersResponse, p_RetailersResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' PriceBook cNZPriceBook is the only filter, and it goes to GetRetailersByPriceBook.
    ''' </summary>
    <Test()> Public Sub Test_NZGetRetailersByPriceBook()

        cRetailersWS = New Retailers

        Dim p_RetailersRequest As New RetailerListRequest
        Dim p_RetailersResponse As New RetailerListResponse

        p_RetailersRequest.LoginToken = New LoginToken
        p_RetailersRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersRequest.LoginToken.Password = "<password>"
        p_RetailersRequest.Country = "NZ"
        p_RetailersRequest.State = ""
        p_RetailersRequest.Postcode = ""
        p_RetailersRequest.PriceBook = cNZPriceBook

        p_RetailersResponse = cRetailersWS.GetRetailersByPriceBook(p_RetailersRequest)

        Assert.IsNotNull(p_RetailersResponse, p_RetailersResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' Only the two coordinate tests set Longitude and Latitude. All string filters stay empty, and
    ''' the request goes to GetRetailersByPostCode, the same method the postcode test calls.
    ''' </summary>
    <Test()> Public Sub Test_NZGetRetailersByLongLat()

        cRetailersWS = New Retailers

        Dim p_RetailersRequest As New RetailerListRequest
        Dim p_RetailersResponse As New RetailerListResponse

        p_RetailersRequest.LoginToken = New LoginToken
        p_RetailersRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersRequest.LoginToken.Password = "<password>"
        p_RetailersRequest.Country = "NZ"
        p_RetailersRequest.State = ""
        p_RetailersRequest.Postcode = ""
        p_RetailersRequest.PriceBook = ""
        p_RetailersRequest.Longitude = cNZLongitude
        p_RetailersRequest.Latitude = cNZLatitude

        p_RetailersResponse = cRetailersWS.GetRetailersByPostCode(p_RetailersRequest)

        Assert.IsNotNull(p_RetailersResponse, p_RetailersResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersResponse.RetailerDataCollection.ToString)
    End Sub

#End Region

#Region "Australia Retailers Tests"

    ''' <summary>
    ''' Mirrors the NZ all-records price-book test with Country AU. None of the AU tests writes
    ''' debug output, and each of their assertions uses the full message with count and collection
    ''' text.
    ''' </summary>
    <Test()> Public Sub Test_AUGetRetailersPriceBooksAll()

        cRetailersWS = New Retailers

        Dim p_RetailersPriceBooksRequest As New RetailerListRequest
        Dim p_RetailersPriceBooksResponse As New RetailerListResponse

        p_RetailersPriceBooksRequest.LoginToken = New LoginToken
        p_RetailersPriceBooksRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersPriceBooksRequest.LoginToken.Password = "<password>"
        p_RetailersPriceBooksRequest.Country = "AU"
        p_RetailersPriceBooksRequest.State = ""
        p_RetailersPriceBooksRequest.Postcode = ""
        p_RetailersPriceBooksRequest.PriceBook = ""

        p_RetailersPriceBooksResponse = cRetailersWS.GetRetailersPriceBooks(p_RetailersPriceBooksRequest)

        Assert.IsNotNull(p_RetailersPriceBooksResponse, p_RetailersPriceBooksResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersPriceBooksResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' State filter cAUState, sent to GetRetailersPriceBooks. It matches the NZ state test in every
    ''' field except Country and State.
    ''' </summary>
    <Test()> Public Sub Test_AUGetRetailersPriceBooksState()

        cRetailersWS = New Retailers

        Dim p_RetailersPriceBooksRequest As New RetailerListRequest
        Dim p_RetailersPriceBooksResponse As New RetailerListResponse

        p_RetailersPriceBooksRequest.LoginToken = New LoginToken
        p_RetailersPriceBooksRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersPriceBooksRequest.LoginToken.Password = "<password>"
        p_RetailersPriceBooksRequest.Country = "AU"
        p_RetailersPriceBooksRequest.State = cAUState
        p_RetailersPriceBooksRequest.Postcode = ""
        p_RetailersPriceBooksRequest.PriceBook = ""

        p_RetailersPriceBooksResponse = cRetailersWS.GetRetailersPriceBooks(p_RetailersPriceBooksRequest)

        Assert.IsNotNull(p_RetailersPriceBooksResponse, p_RetailersPriceBooksResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersPriceBooksResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' Postcode filter cAUPostcode, with State and PriceBook empty, sent to GetRetailersPriceBooks.
    ''' </summary>
    <Test()> Public Sub Test_AUGetRetailersPriceBooksPostcode()

        cRetailersWS = New Retailers

        Dim p_RetailersPriceBooksRequest As New RetailerListRequest
        Dim p_RetailersPriceBooksResponse As New RetailerListResponse

        p_RetailersPriceBooksRequest.LoginToken = New LoginToken
        p_RetailersPriceBooksRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersPriceBooksRequest.LoginToken.Password = "<password>"
        p_RetailersPriceBooksRequest.Country = "AU"
        p_RetailersPriceBooksRequest.State = ""
        p_RetailersPriceBooksRequest.Postcode = cAUPostcode
        p_RetailersPriceBooksRequest.PriceBook = ""

        p_RetailersPriceBooksResponse = cRetailersWS.GetRetailersPriceBooks(p_RetailersPriceBooksRequest)

        Assert.IsNotNull(p_RetailersPriceBooksResponse, p_RetailersPriceBooksResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersPriceBooksResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' Same state-only request as the AU price-book state test, sent to GetRetailersByState.
    ''' </summary>
    <Test()> Public Sub Test_AUGetRetailersByState()

        cRetailersWS = New Retailers

        Dim p_RetailersRequest As New RetailerListRequest
        Dim p_RetailersResponse As New RetailerListResponse

        p_RetailersRequest.LoginToken = New LoginToken
        p_RetailersRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersRequest.LoginToken.Password = "<password>"
        p_RetailersRequest.Country = "AU"
        p_RetailersRequest.State = cAUState
        p_RetailersRequest.Postcode = ""
        p_RetailersRequest.PriceBook = ""

        p_RetailersResponse = cRetailersWS.GetRetailersByState(p_RetailersRequest)

        Assert.IsNotNull(p_RetailersResponse, p_RetailersResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' Postcode-only request sent to GetRetailersByPostCode, mirroring the NZ postcode test.
    ''' </summary>
    <Test()> Public Sub Test_AUGetRetailersByPostCode()

        cRetailersWS = New Retailers

        Dim p_RetailersRequest As New RetailerListRequest
        Dim p_RetailersResponse As New RetailerListResponse

        p_RetailersRequest.LoginToken = New LoginToken
        p_RetailersRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersRequest.LoginToken.Password = "<password>"
        p_RetailersRequest.Country = "AU"
        p_RetailersRequest.State = ""
        p_RetailersRequest.Postcode = cAUPostcode
        p_RetailersRequest.PriceBook = ""

        p_RetailersResponse = cRetailersWS.GetRetailersByPostCode(p_RetailersRequest)

        Assert.IsNotNull(p_RetailersResponse, p_RetailersResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' PriceBook cAUPriceBook is the only filter, and it goes to GetRetailersByPriceBook.
    ''' </summary>
    <Test()> Public Sub Test_AUGetRetailersByPriceBook()

        cRetailersWS = New Retailers

        Dim p_RetailersRequest As New RetailerListRequest
        Dim p_RetailersResponse As New RetailerListResponse

        p_RetailersRequest.LoginToken = New LoginToken
        p_RetailersRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersRequest.LoginToken.Password = "<password>"
        p_RetailersRequest.Country = "AU"
        p_RetailersRequest.State = ""
        p_RetailersRequest.Postcode = ""
        p_RetailersRequest.PriceBook = cAUPriceBook

        p_RetailersResponse = cRetailersWS.GetRetailersByPriceBook(p_RetailersRequest)

        Assert.IsNotNull(p_RetailersResponse, p_RetailersResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersResponse.RetailerDataCollection.ToString)
    End Sub

    ''' <summary>
    ''' The constructor gives both countries the same coordinates, so this request differs from the
    ''' NZ coordinate test only in Country. It also goes to GetRetailersByPostCode.
    ''' </summary>
    <Test()> Public Sub Test_AUGetRetailersByLongLat()

        cRetailersWS = New Retailers

        Dim p_RetailersRequest As New RetailerListRequest
        Dim p_RetailersResponse As New RetailerListResponse

        p_RetailersRequest.LoginToken = New LoginToken
        p_RetailersRequest.LoginToken.Login = "TESTRETAILER"
        p_RetailersRequest.LoginToken.Password = "<password>"
        p_RetailersRequest.Country = "AU"
        p_RetailersRequest.State = ""
        p_RetailersRequest.Postcode = ""
        p_RetailersRequest.PriceBook = ""
        p_RetailersRequest.Longitude = cAULongitude
        p_RetailersRequest.Latitude = cAULatitude

        p_RetailersResponse = cRetailersWS.GetRetailersByPostCode(p_RetailersRequest)

        Assert.IsNotNull(p_RetailersResponse, p_RetailersResponse.RetailerDataCollection.Count & " - Records Returned" & vbCrLf & p_RetailersResponse.RetailerDataCollection.ToString)
    End Sub

#End Region


End Class
End Namespace
