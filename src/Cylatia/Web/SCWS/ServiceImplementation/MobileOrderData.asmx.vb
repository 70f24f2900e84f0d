Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.ServiceModel
Imports CylatiaSystem
Imports IBM.Data.Informix

Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessEntities
Imports Cylatia.Web.SCWS.BusinessLogic
Imports System.Diagnostics

Namespace Cylatia.Web.SCWS.ServiceImplementation

  ''' <summary>
  ''' SOAP endpoint for mobile order data. GetObillByStatus hands off to MobileOrderDataAdapter,
  ''' while GetOlineitemsByStatus queries the Informix database directly here, builds entities row
  ''' by row and translates them into the mobile collection type.
  ''' </summary>
  <WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/03", _
    Name:="MobileOrderData")> _
    <System.Web.Services.WebServiceBinding(conformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
  Public Class MobileOrderData
    Implements IMobileOrderData

    ''' <summary>
    ''' Passes the request to a new MobileOrderDataAdapter on each call and returns its response
    ''' unchanged.
    ''' </summary>
    Public Function GetObillByStatus(ByVal GetObillByStatusRequest As Cylatia.Web.SCWS.ServiceContracts.MobileObillDataRequest) As Cylatia.Web.SCWS.ServiceContracts.MobileObillDataResponse Implements ServiceContracts.IMobileOrderData.GetObillByStatus
      Dim lcAdapter As MobileOrderDataAdapter
      lcAdapter = New MobileOrderDataAdapter
      Return lcAdapter.GetObillByStatus(GetObillByStatusRequest)
    End Function

    ''' <summary>
    ''' Reads the line items of every invoice whose order status lies in the requested range and
    ''' turns each row into an olineitems entity. It then translates the collection into a
    ''' MobileOlineitemsCollection and returns it with a DBResponse whose ResponseCode is "0".
    ''' </summary>
    Public Function GetOlineitemsByStatus(ByVal GetOlineitemsByStatusRequest As Cylatia.Web.SCWS.ServiceContracts.MobileOlineitemsDataRequest) As Cylatia.Web.SCWS.ServiceContracts.MobileOlineitemsDataResponse Implements Cylatia.Web.SCWS.ServiceContracts.IMobileOrderData.GetOlineitemsByStatus

      Dim lcResponse As New Cylatia.Web.SCWS.ServiceContracts.MobileOlineitemsDataResponse

      Dim lcOlineitemsCollection As New Cylatia.Web.SCWS.BusinessEntities.OlineitemsCollection
      ' Connection details come from the DefaultIFX entry in the application's connection strings
      ' configuration. If that entry is missing, the indexer returns Nothing and reading
      ' ConnectionString throws.
      Dim lsConnstring As String = System.Configuration.ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString
      Dim conn As IfxConnection = New IfxConnection
      conn.ConnectionString = lsConnstring
      conn.Open()
      ' The Finally block closes the connection whether the read finishes or throws, so the
      ' translation after End Try works only on the collection already in memory.
      Try

      Dim lsSQLQuery1 As String
      ' Both bounds are inclusive: with LowStatus 2 and HighStatus 4, invoices at status 2, 3 and
      ' 4 qualify. Ordering by invoice and then inv_line returns each invoice's lines together and
      ' in line order.
      lsSQLQuery1 = "Select * from olineitems where invoice in (select invoice from oinvoices where order_status >= ? and order_status <= ?) order by invoice, inv_line"
      Dim lcCmd As IfxCommand = New IfxCommand(lsSQLQuery1, conn)
      ' The ? placeholders are positional, so LowStatus must be added before HighStatus, and the
      ' names given to IfxParameter do not bind them. Appending an empty string turns a bound that
      ' is Nothing into an empty string rather than a null parameter.
      lcCmd.Parameters.Add(New IfxParameter("LowStatus", GetOlineitemsByStatusRequest.LowStatus & ""))
      lcCmd.Parameters.Add(New IfxParameter("HighStatus", GetOlineitemsByStatusRequest.HighStatus & ""))
      ' Gives the command up to 90 seconds, instead of the provider default, before it times out.
      lcCmd.CommandTimeout = 90
      Dim dr1 As IfxDataReader = lcCmd.ExecuteReader()

      Dim lsFields As String
      Dim liCount As Integer

      lsFields = ""
      liCount = 0

      ' Debug.WriteLine calls are compiled only into builds with DEBUG defined. This pair brackets
      ' the read loop with timestamps, and the second one reports how many rows were loaded.
      Debug.WriteLine(Now.ToString & " - " & liCount)

      Do While dr1.Read()

        If lsFields = "" Then
          For i As Integer = 0 To dr1.FieldCount - 1
            lsFields = lsFields & dr1.GetName(i) & ":" & dr1(i).ToString & " - " & dr1.GetDataTypeName(i) & vbCrLf
          Next
        End If


        Dim ldclaim_rate As Double
        Dim lsclaim_type As String
        Dim ldclaim_value As Double
        Dim ldcost As Double
        Dim lsDebtor As String
        Dim lsDiscGroup As String
        Dim ldDiscRate As Double
        Dim lsDiscType As String
        Dim ldDiscValue As Double
        Dim lsFECode As String
        Dim ldFEPrice As Double
        Dim ldFERate As Double
        Dim ldFEValue As Double
        Dim ldtInvDate As Date
        Dim liInvLine As Integer
        Dim liInvUnique As Integer
        Dim lsInvoice As String
        Dim lsKomment As String
        Dim lsLocation As String
        Dim ldNormalPrice As Double
        Dim lsPack As String
        Dim ldPrice As Double
        Dim lsProduct As String
        Dim ldQtyOrdered As Double
        Dim ldQtySold As Double
        Dim lsShipmentSerial As String
        Dim lsStockCode As String
        Dim ldStockQuantity As Double
        Dim lsStore As String
        Dim ldTax As Double
        Dim ldTaxRate As Double
        Dim ldValue As Double
        Dim ldVolume As Double
        Dim ldWeight As Double

        ' Each column is read by name and passed to nz with a fallback: "0" for numeric columns,
        ' "" for text and Date.MinValue for inv_date. The result is assigned to a typed local, so
        ' Visual Basic converts it, and a value that cannot be converted throws and ends the
        ' request.
        ldclaim_rate = Cylatia.SystemBase.sysFunction.nz(dr1("claim_rate"), "0")       'double
        lsclaim_type = Cylatia.SystemBase.sysFunction.nz(dr1("claim_type"), "")        'char
        ldclaim_value = Cylatia.SystemBase.sysFunction.nz(dr1("claim_value"), "0")     'double
        ldcost = Cylatia.SystemBase.sysFunction.nz(dr1("cost"), "0")                   'double
        lsDebtor = Cylatia.SystemBase.sysFunction.nz(dr1("debtor"), "")                'char
        lsDiscGroup = Cylatia.SystemBase.sysFunction.nz(dr1("disc_group"), "")         'char
        ldDiscRate = Cylatia.SystemBase.sysFunction.nz(dr1("disc_rate"), "0")         'double
        lsDiscType = Cylatia.SystemBase.sysFunction.nz(dr1("disc_type"), "")           'char
        ldDiscValue = Cylatia.SystemBase.sysFunction.nz(dr1("disc_value"), "0")        'double
        lsFECode = Cylatia.SystemBase.sysFunction.nz(dr1("fe_code"), "")               'char
        ldFEPrice = Cylatia.SystemBase.sysFunction.nz(dr1("fe_price"), "0")            'double
        ldFERate = Cylatia.SystemBase.sysFunction.nz(dr1("fe_rate"), "0")              'double
        ldFEValue = Cylatia.SystemBase.sysFunction.nz(dr1("fe_value"), "0")            'double
        ldtInvDate = Cylatia.SystemBase.sysFunction.nz(dr1("inv_date"), Date.MinValue) 'date
        liInvLine = Cylatia.SystemBase.sysFunction.nz(dr1("inv_line"), "0")            'integer
        liInvUnique = Cylatia.SystemBase.sysFunction.nz(dr1("inv_unique"), "0")        'integer
        lsInvoice = Cylatia.SystemBase.sysFunction.nz(dr1("invoice"), "")              'char
        lsKomment = Cylatia.SystemBase.sysFunction.nz(dr1("komment"), "")              'char
        lsLocation = Cylatia.SystemBase.sysFunction.nz(dr1("location"), "")            'char
        ldNormalPrice = Cylatia.SystemBase.sysFunction.nz(dr1("normal_price"), "0")    'double
        lsPack = Cylatia.SystemBase.sysFunction.nz(dr1("pack"), "")                    'char
        ldPrice = Cylatia.SystemBase.sysFunction.nz(dr1("price"), "0")                 'double
        lsProduct = Cylatia.SystemBase.sysFunction.nz(dr1("product"), "")              'char
        ldQtyOrdered = Cylatia.SystemBase.sysFunction.nz(dr1("qty_ordered"), "0")      'double
        ldQtySold = Cylatia.SystemBase.sysFunction.nz(dr1("qty_sold"), "0")            'double
        lsShipmentSerial = Cylatia.SystemBase.sysFunction.nz(dr1("shipment_serial"), "") 'char
        lsStockCode = Cylatia.SystemBase.sysFunction.nz(dr1("stock_code"), "")         'char
        ldStockQuantity = Cylatia.SystemBase.sysFunction.nz(dr1("stock_quantity"), "0") 'double
        lsStore = Cylatia.SystemBase.sysFunction.nz(dr1("store"), "")                  'char
        ldTax = Cylatia.SystemBase.sysFunction.nz(dr1("tax"), "0")                     'double
        ldTaxRate = Cylatia.SystemBase.sysFunction.nz(dr1("tax_rate"), "0")            'double
        ldValue = Cylatia.SystemBase.sysFunction.nz(dr1("value"), "0")                 'double
        ldVolume = Cylatia.SystemBase.sysFunction.nz(dr1("volume"), "0")               'double
        ldWeight = Cylatia.SystemBase.sysFunction.nz(dr1("weight"), "0")               'double

        ' The arguments are positional and must follow the olineitems constructor's order exactly.
        ' The 32nd argument, between tax_rate and value, is the literal 0 rather than a value read
        ' from the row.
        lcOlineitemsCollection.Add(New olineitems(ldclaim_rate, lsclaim_type, ldclaim_value, ldcost, lsDebtor, lsDiscGroup, ldDiscRate, lsDiscType, ldDiscValue, lsFECode, ldFEPrice, ldFERate, ldFEValue, ldtInvDate, liInvLine, liInvUnique, lsInvoice, lsKomment, lsLocation, ldNormalPrice, lsPack, ldPrice, lsProduct, ldQtyOrdered, ldQtySold, lsShipmentSerial, lsStockCode, ldStockQuantity, lsStore, ldTax, ldTaxRate, 0, ldValue, ldVolume, ldWeight))
        liCount = liCount + 1


      Loop
      Debug.WriteLine(Now.ToString & " - " & liCount)

      dr1.Close()

      Finally
        conn.Close()
      End Try

      ' Translation runs after the connection is closed and turns the business-entity collection
      ' into the MobileOlineitemsCollection that the web method returns to the client.
      Dim lcMobileOlineitemsCollection As New Cylatia.Web.SCWS.DataTypes.MobileOlineitemsCollection
      Dim lcCollectionTranslator As New Translators.TranslateBetweenMobileOlineitemsCollectionAndOlineitemsCollection
      lcMobileOlineitemsCollection = lcCollectionTranslator.TranslateOlineitemsCollectionToMobileOlineitemsCollection(lcOlineitemsCollection)

      lcResponse.MobileOlineitemsCollection = lcMobileOlineitemsCollection
      Debug.WriteLine("3Count = " & lcMobileOlineitemsCollection.Count)

      Dim lcDBResponse As New Cylatia.Web.SCWS.DataTypes.DBResponse

      Debug.WriteLine("4Count = " & lcMobileOlineitemsCollection.Count)

      ' Every path that reaches here sets ResponseCode "0" with empty failure fields. A failure
      ' anywhere earlier shows up as an exception rather than as a different code.
      lcDBResponse.FailedKey_ID = ""
      lcDBResponse.FailedRecommendation = ""
      lcDBResponse.ResponseCode = "0"
      lcDBResponse.ResponseDescription = ""

      Debug.WriteLine("5Count = " & lcMobileOlineitemsCollection.Count)

      lcResponse.DBResponse = lcDBResponse

      Debug.WriteLine("6Count = " & lcMobileOlineitemsCollection.Count)


      Return lcResponse

    End Function


  End Class

  ''' <summary>
  ''' Implements IMobileOrderData so that its methods mirror the service's methods. The service
  ''' calls only GetObillByStatus on this class.
  ''' </summary>
  Public Class MobileOrderDataAdapter
    Implements IMobileOrderData

    Public Function GetObillByStatus(ByVal GetObillByStatusRequest As Cylatia.Web.SCWS.ServiceContracts.MobileObillDataRequest) As Cylatia.Web.SCWS.ServiceContracts.MobileObillDataResponse Implements Cylatia.Web.SCWS.ServiceContracts.IMobileOrderData.GetObillByStatus
      Dim lcMobileOrderDataAction As New MobileOrderDataAction
      Dim lcResponse As Cylatia.Web.SCWS.ServiceContracts.MobileObillDataResponse
      Dim lcObillCollection As ObillCollection

      ' MobileOrderDataAction.GetObillDataByStatus gets the request's LowStatus and HighStatus
      ' unchanged and returns the ObillCollection that the translator below converts for the
      ' mobile client.
      lcObillCollection = lcMobileOrderDataAction.GetObillDataByStatus(GetObillByStatusRequest.LowStatus, GetObillByStatusRequest.HighStatus)

      Dim lcMobileObillCollection As New MobileObillCollection

      Dim lcTranslator As New Translators.TranslateBetweenMobileObillCollectionAndObillCollection
      lcMobileObillCollection = lcTranslator.TranslateObillCollectionToMobileObillCollection(lcObillCollection)

      ' These numbered Debug lines, present only in DEBUG builds, log the collection size at each
      ' stage of building the response. The collection is not changed between them, so every line
      ' logs the same count.
      Debug.WriteLine("1Count = " & lcMobileObillCollection.Count)

      lcResponse = New Cylatia.Web.SCWS.ServiceContracts.MobileObillDataResponse

      Debug.WriteLine("2Count = " & lcMobileObillCollection.Count)

      lcResponse.MobileObillCollection = lcMobileObillCollection

      Debug.WriteLine("3Count = " & lcMobileObillCollection.Count)

      Dim lcDBResponse As New Cylatia.Web.SCWS.DataTypes.DBResponse

      Debug.WriteLine("4Count = " & lcMobileObillCollection.Count)

      lcDBResponse.FailedKey_ID = ""
      lcDBResponse.FailedRecommendation = ""
      ' As in GetOlineitemsByStatus, the code here is always "0", and errors from the action or
      ' the translator propagate as exceptions.
      lcDBResponse.ResponseCode = "0"
      lcDBResponse.ResponseDescription = ""

      Debug.WriteLine("5Count = " & lcMobileObillCollection.Count)

      lcResponse.DBResponse = lcDBResponse

      Debug.WriteLine("6Count = " & lcMobileObillCollection.Count)


      Return lcResponse
    End Function


    Public Function GetOlineitemsByStatus(ByVal GetOlineitemsByStatusRequest As Cylatia.Web.SCWS.ServiceContracts.MobileOlineitemsDataRequest) As Cylatia.Web.SCWS.ServiceContracts.MobileOlineitemsDataResponse Implements Cylatia.Web.SCWS.ServiceContracts.IMobileOrderData.GetOlineitemsByStatus
      Throw New NotImplementedException
    End Function


  End Class
End Namespace
