Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.ServiceModel
Imports CylatiaSystem

Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.BusinessEntities
Imports Cylatia.Web.SCWS.BusinessLogic
Imports Cylatia.Web.SCWS.DataTypes

Namespace Cylatia.Web.SCWS.ServiceImplementation

''' <summary>
''' SOAP facade for finished-item stocktakes. Each web method creates a new
''' FinishedItemStocktakeAdapter and returns its result unchanged, so no state is kept between
''' calls. WebServiceBinding declares conformance with WS-I Basic Profile 1.1 and emits that claim
''' in the WSDL.
''' </summary>
<WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/03", _
  Name:="FinishedItemStocktake")> _
<System.Web.Services.WebServiceBinding(conformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
  Public Class FinishedItemStocktake
    Implements IFinishedItemStocktake

    ''' <summary>
    ''' Record-based entry point. The request goes straight to the adapter, which translates it,
    ''' inserts it and builds the response.
    ''' </summary>
    Public Function AddFinishedItemStocktakeByRec(ByVal AddFinishedItemStocktakeByRecRequest As FinishedItemStocktakedRequest) As FinishedItemStocktakedResponse Implements IFinishedItemStocktake.AddFinishedItemStocktakeByRec
      Dim lcAdapter As FinishedItemStocktakeAdapter
      lcAdapter = New FinishedItemStocktakeAdapter
      Return lcAdapter.AddFinishedItemStocktakeByRec(AddFinishedItemStocktakeByRecRequest)
    End Function

    ''' <summary>
    ''' Barcode-based entry point. It differs from the record path only in the request type and in
    ''' how the adapter reports the insert result.
    ''' </summary>
    Public Function AddFinishedItemStocktakeByBarcode(ByVal AddFinishedItemStocktakeByBarcodeRequest As FinishedItemStktakeBarcodeRequest) As FinishedItemStktakeBarcodeResponse Implements IFinishedItemStocktake.AddFinishedItemStocktakeByBarcode
      Dim lcAdapter As FinishedItemStocktakeAdapter
      lcAdapter = New FinishedItemStocktakeAdapter
      Return lcAdapter.AddFinishedItemStocktakeByBarcode(AddFinishedItemStocktakeByBarcodeRequest)
    End Function

    ''' <summary>
    ''' Passes the request string to the adapter and returns its integer unchanged.
    ''' </summary>
    Public Function GetStocktakeCount(ByVal GetStocktakeCountRequest As String) As Integer Implements IFinishedItemStocktake.GetStocktakeCount
      Dim lcAdapter As FinishedItemStocktakeAdapter
      lcAdapter = New FinishedItemStocktakeAdapter
      Return lcAdapter.GetStocktakeCount(GetStocktakeCountRequest)
    End Function

  End Class

  ''' <summary>
  ''' Does the actual work and implements the same IFinishedItemStocktake contract as the facade.
  ''' This lets the facade forward each call one-to-one, and it means both classes must change
  ''' together when the contract changes.
  ''' </summary>
  Public Class FinishedItemStocktakeAdapter
    Implements IFinishedItemStocktake


    ''' <summary>
    ''' Adds a Finished Item Stock Take record to the 02_Stktake table
    ''' </summary>
    Public Function AddFinishedItemStocktakeByBarcode(ByVal AddFinishedItemStocktakeByBarcodeRequest As FinishedItemStktakeBarcodeRequest) As FinishedItemStktakeBarcodeResponse Implements IFinishedItemStocktake.AddFinishedItemStocktakeByBarcode
      Dim lcFinishedItemStkTakeAction As StocktakeAction
      Dim lcAddFinishedItemStocktakeByBarcodeResponse As FinishedItemStktakeBarcodeResponse
      Dim lsReturnMessage As String
      Dim lcStktake As x02_stktake
      ' The request is handled in three steps: map FinishedItemBarcode to an x02_stktake entity
      ' with this translator, insert it through StocktakeAction.InsertFinishedGoodsBarcode, then
      ' wrap the returned string in a new response. An exception in either of the first two steps
      ' propagates and no response is built.
      Dim lcEntityTranslator As New Translators.TranslateBetweenFinishedItemBarcodeAndx02_stktake

      '===============================================
      '             Translate request to entity
      '           ===============================
      lcStktake = lcEntityTranslator.TranslateFinishedItemBarcodeTox02_stktake(AddFinishedItemStocktakeByBarcodeRequest.FinishedItemBarcode)
      lcFinishedItemStkTakeAction = New StocktakeAction
      lsReturnMessage = lcFinishedItemStkTakeAction.InsertFinishedGoodsBarcode(lcStktake)

      '===============================================
      '        Translate entity to Response
      '           =============================

      lcAddFinishedItemStocktakeByBarcodeResponse = New FinishedItemStktakeBarcodeResponse
      ' The insert's string becomes DBResponse.ResponseCode. Because this writes through
      ' DBResponse directly, a new FinishedItemStktakeBarcodeResponse must already hold a
      ' DBResponse object.
      lcAddFinishedItemStocktakeByBarcodeResponse.DBResponse.ResponseCode = lsReturnMessage

      Return lcAddFinishedItemStocktakeByBarcodeResponse
    End Function


    ''' <summary>
    ''' Adds a Finished Item Stock Take record to the 02_Stktake table
    ''' </summary>
    Public Function AddFinishedItemStocktakeByRec(ByVal AddFinishedItemStocktakeByRecRequest As FinishedItemStocktakedRequest) As FinishedItemStocktakedResponse Implements IFinishedItemStocktake.AddFinishedItemStocktakeByRec
      Dim lcFinishedItemStkTakeAction As StocktakeAction
      Dim lcAddFinishedItemStocktakeByRecResponse As FinishedItemStocktakedResponse
      Dim lsReturnMessage As String
      Dim lcStktake As x02_stktake
      ' Uses the same three steps as the barcode path, but with the record translator and
      ' StocktakeAction.InsertFinishedGoodsRec, starting from the request's
      ' FinishedItemStocktakeRec.
      Dim lcEntityTranslator As New Translators.TranslateBetweenFinishedItemStockTakeRecAndx02_stktake

      '===============================================
      '             Translate request to entity
      '           ===============================
      lcStktake = lcEntityTranslator.TranslateFinishedItemStockTakeRecTox02_stktake(AddFinishedItemStocktakeByRecRequest.FinishedItemStocktakeRec)
      lcFinishedItemStkTakeAction = New StocktakeAction
      lsReturnMessage = lcFinishedItemStkTakeAction.InsertFinishedGoodsRec(lcStktake)

      '===============================================
      '        Translate entity to Response
      '           =============================

      lcAddFinishedItemStocktakeByRecResponse = New FinishedItemStocktakedResponse
      ' Unlike the barcode path, the result string goes into the response's DBInsertResponse
      ' property rather than into a DBResponse object, so callers of the two operations read the
      ' outcome from different places.
      lcAddFinishedItemStocktakeByRecResponse.DBInsertResponse = lsReturnMessage

      Return lcAddFinishedItemStocktakeByRecResponse
    End Function

    Public Function GetStocktakeCount(ByVal lvGetStocktakeCountRequest As String) As Integer Implements IFinishedItemStocktake.GetStocktakeCount

      Return 1

    End Function

  End Class

End Namespace
