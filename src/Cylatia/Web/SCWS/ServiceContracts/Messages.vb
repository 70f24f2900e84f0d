Imports Cylatia.Web.SCWS.DataTypes

Namespace Cylatia.Web.SCWS.ServiceContracts

    ' Request and response messages of the services, with the members their callers use.

    Public Class RetailerListRequest
        ''' <summary>
        ''' The position fields are Doubles, so a client that leaves them out sends 0 for Longitude
        ''' and Latitude.
        ''' </summary>
        Public Property LoginToken As LoginToken
        Public Property Country As String
        Public Property State As String
        Public Property Postcode As String
        Public Property PriceBook As String
        Public Property Longitude As Double
        Public Property Latitude As Double
    End Class

    Public Class RetailerListResponse
        Public Property RetailerDataCollection As RetailerDataCollection
    End Class

    Public Class ShipmentRequest
        ''' <summary>
        ''' OldStatus and NewStatus travel together in the same request, along with ShippingRef and
        ''' Credtr.
        ''' </summary>
        Public Property LoginToken As LoginToken
        Public Property ShippingRef As String
        Public Property Credtr As String
        Public Property OldStatus As String
        Public Property NewStatus As String
        Public Property xDocument As String
    End Class

    Public Class ShipmentResponse
        Public Property ShipmentCollection As ShipmentCollection
        ''' <summary>
        ''' DBResponse reports the database outcome next to the list of shipments.
        ''' </summary>
        Public Property DBResponse As DBResponse
    End Class

    Public Class PurchaseOrderRequest
        Public Property LoginToken As LoginToken
        Public Property OrderNo As String
        Public Property Credtr As String
    End Class

    Public Class PurchaseOrderResponse
        Public Property PurchaseOrders As PurchaseOrderCollection
    End Class

    Public Class POStatusRequest
        Public Property LoginToken As LoginToken
        Public Property POStatusLog As PurchaseOrderStatusLog
    End Class

    Public Class POStatusResponse
        Public Property DBResponse As DBResponse
    End Class

    Public Class WarrantyRequest
        Public Property LoginToken As LoginToken
        Public Property Warranty As Warranty
    End Class

    Public Class WarrantyResponse
        ''' <summary>
        ''' The property is spelled DBReponse, so code and clients must use that exact name.
        ''' </summary>
        Public Property DBReponse As DBResponse
    End Class

    Public Class ShippLabelRequest
        Public Property LoginToken As LoginToken
        Public Property ShippingRef As String
    End Class

    Public Class ShippLabelResponse
        Public Property DBResponse As DBResponse
        Public Property ShippingLabels As ShippingLabelCollection
    End Class

    Public Class ShippingEndCustInfoRequest
        Public Property LoginToken As LoginToken
        Public Property ShippingRef As String
    End Class

    Public Class ShippingEndCustInfoResponse
        Public Property DBResponse As DBResponse
        Public Property ShippingEndCustCollection As ShippingEndCustDeliveryCollection
    End Class

    Public Class ProductDataRequest
        Public Property LoginToken As LoginToken
        Public Property ShippingReference As String
        Public Property Credtr As String
    End Class

    Public Class ProductDataResponse
        Public Property DBResponse As DBResponse
        Public Property ProductUpdate As ProductDataCollection
    End Class

    ''' <summary>
    ''' This request carries no LoginToken, only the Manifest that InsertManifestRecAction inserts.
    ''' </summary>
    Public Class ManifestInsertRequest
        Public Property Manifest As Manifest
    End Class

    Public Class ManifestInsertResponse
        ''' <summary>
        ''' This holds the Boolean from InsertManifestRecAction.Execute: True when the row was
        ''' inserted.
        ''' </summary>
        Public Property SuccessFlag As Boolean
    End Class

    Public Class FinishedItemStocktakedRequest
        Public Property FinishedItemStocktakeRec As FinishedItemStockTakeRec
    End Class

    Public Class FinishedItemStocktakedResponse
        ''' <summary>
        ''' This holds StocktakeAction's string: "0" for a written row, otherwise the database's
        ''' error message.
        ''' </summary>
        Public Property DBInsertResponse As String
    End Class

    Public Class FinishedItemStktakeBarcodeRequest
        Public Property FinishedItemBarcode As FinishedItemBarcode
    End Class

    Public Class FinishedItemStktakeBarcodeResponse
        ''' <summary>
        ''' The initializer creates a DBResponse for each new message. Unlike the other responses,
        ''' this one starts with a DBResponse that is not Nothing.
        ''' </summary>
        Public Property DBResponse As New DBResponse
    End Class

    Public Class FabricDataRequest
        Public Property LoginToken As LoginToken
        Public Property ShippingRef As String
    End Class

    Public Class FabricDataResponse
        Public Property DBResponse As DBResponse
        Public Property FabricData As FabricDataCollection
    End Class

    Public Class MobileOlineitemsDataRequest
        ''' <summary>
        ''' These are the inclusive order_status bounds. A status equal to LowStatus or HighStatus
        ''' is included.
        ''' </summary>
        Public Property LowStatus As String
        Public Property HighStatus As String
    End Class

    Public Class MobileOlineitemsDataResponse
        Public Property DBResponse As DBResponse
        Public Property MobileOlineitemsCollection As MobileOlineitemsCollection
    End Class

    Public Class MobileObillDataRequest
        ''' <summary>
        ''' These are the same inclusive bounds that GetObillDataByStatus takes, lowStatus then
        ''' highStatus.
        ''' </summary>
        Public Property LowStatus As String
        Public Property HighStatus As String
    End Class

    Public Class MobileObillDataResponse
        Public Property DBResponse As DBResponse
        ''' <summary>
        ''' This holds MobileObill records, each carrying six of the obill fields.
        ''' </summary>
        Public Property MobileObillCollection As MobileObillCollection
    End Class

    Public Class ProductionItemStocktakedRequest
        ''' <summary>
        ''' This carries no LoginToken, only the stocktake record to insert.
        ''' </summary>
        Public Property ProductionStocktakeRec As ProductionStocktakeRec
    End Class

    Public Class ProductionItemStocktakedResponse
        Public Property DBResponse As DBResponse
    End Class

    Public Class MaceHeaderRequest
    End Class

    Public Class MaceHeaderResponse
    End Class

End Namespace
