Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace Cylatia.Web.SCWS.ServiceContracts

    ''' <summary>
    ''' The service contracts. Each web method is declared here once; the ASMX host exposes the
    ''' class method that implements it. A Bare operation's request element is named after its
    ''' parameter here, so the names differ within a service.
    ''' </summary>
    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IShipments
        ''' <summary>
        ''' Under Bare style the parameter itself is the SOAP body element, with no wrapper named
        ''' after the method. The server therefore tells GetOne, GetActive and Confirm apart only by
        ''' that element's name. All three take ShipmentRequest, so only their differing parameter
        ''' names keep the three messages distinct.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetOne(ByVal GetOneRequest As ShipmentRequest) As ShipmentResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetActive(ByVal GetActiveRequest As ShipmentRequest) As ShipmentResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function Confirm(ByVal ConfirmRequest As ShipmentRequest) As DataTypes.DBResponse
    End Interface

    ''' <summary>
    ''' As on every interface here, this attribute asks ASP.NET to check the contract against WS-I
    ''' Basic Profile 1.1 when it generates the WSDL, and to put that conformance claim into the
    ''' WSDL.
    ''' </summary>
    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IShippingEndCustInfo
        ''' <summary>
        ''' The request element is GetByShippingRefRequest, not a name built from the method. Bare
        ''' style takes the element name from the parameter, so renaming the parameter changes what
        ''' callers must send.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetEndCustByShippingRef(ByVal GetByShippingRefRequest As ShippingEndCustInfoRequest) As ShippingEndCustInfoResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IPurchaseOrders
        ''' <summary>
        ''' GetOneRequest, GetActiveRequest and ConfirmRequest are also the element names in
        ''' IShipments. That works only because each interface is its own binding. Moving operations
        ''' from one interface into the other would put two operations with the same body element
        ''' into one binding.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetOnePO(ByVal GetOneRequest As PurchaseOrderRequest) As PurchaseOrderResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetActivePO(ByVal GetActiveRequest As PurchaseOrderRequest) As PurchaseOrderResponse
        ''' <summary>
        ''' This parameter is named like its type, so the body element is POStatusRequest. Renaming
        ''' either the parameter or the method's counterpart element changes the wire message that
        ''' existing clients send.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function AddStatusLogPO(ByVal POStatusRequest As POStatusRequest) As POStatusResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function ConfirmPO(ByVal ConfirmRequest As PurchaseOrderRequest) As DataTypes.DBResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IRetailers
        ''' <summary>
        ''' All five retailer lookups take the same RetailerListRequest type. Which search runs
        ''' depends on the name of the request element, which comes from each parameter name. For
        ''' example, a body whose element is GetRetailersByStateRequest reaches GetRetailersByState.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetRetailersByLongLat(ByVal GetRetailersByLongLatRequest As RetailerListRequest) As RetailerListResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetRetailersByPostCode(ByVal GetRetailersByPostCodeRequest As RetailerListRequest) As RetailerListResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetRetailersByPriceBook(ByVal GetRetailersByPriceBookRequest As RetailerListRequest) As RetailerListResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetRetailersByState(ByVal GetRetailersByStateRequest As RetailerListRequest) As RetailerListResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetRetailersPriceBooks(ByVal GetRetailersPriceBooksRequest As RetailerListRequest) As RetailerListResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IWarranty
        ''' <summary>
        ''' InsertRequest is also the element name used by IManifest.InsertManifest, with a
        ''' different type. The two stay apart only because they sit in separate bindings.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function Insert(ByVal InsertRequest As WarrantyRequest) As WarrantyResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IMobileOrderData
        ''' <summary>
        ''' The two mobile order operations use different request and response types. Their element
        ''' names still come from the parameter names, GetObillByStatusRequest and
        ''' GetOlineitemsByStatusRequest.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetObillByStatus(ByVal GetObillByStatusRequest As MobileObillDataRequest) As MobileObillDataResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetOlineitemsByStatus(ByVal GetOlineitemsByStatusRequest As MobileOlineitemsDataRequest) As MobileOlineitemsDataResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IManifest
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function InsertManifest(ByVal InsertRequest As ManifestInsertRequest) As ManifestInsertResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IFinishedItemStocktake
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function AddFinishedItemStocktakeByRec(ByVal AddFinishedItemStocktakeByRecRequest As FinishedItemStocktakedRequest) As FinishedItemStocktakedResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function AddFinishedItemStocktakeByBarcode(ByVal AddFinishedItemStocktakeByBarcodeRequest As FinishedItemStktakeBarcodeRequest) As FinishedItemStktakeBarcodeResponse
        ''' <summary>
        ''' With Bare style this plain String becomes a body element named GetStocktakeCountRequest
        ''' whose text is the string. The Integer result is returned as the single part of the
        ''' response body.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetStocktakeCount(ByVal GetStocktakeCountRequest As String) As Integer
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IProductionItemStocktake
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function AddProductionItemStocktake(ByVal AddProductionItemStocktakeRequest As ProductionItemStocktakedRequest) As ProductionItemStocktakedResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IProductData
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetProductDataByShippingRef(ByVal GetProductDataByShippingRefRequest As ProductDataRequest) As ProductDataResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetProductDataByCredtr(ByVal GetProductDataByCredtrRequest As ProductDataRequest) As ProductDataResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IFabricData
        ''' <summary>
        ''' GetByShipRef and GetByCredtr share the FabricDataRequest type. Their body elements are
        ''' FabricRequest and FabricDataRequest, and the second of these happens to equal the type
        ''' name.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetByShipRef(ByVal FabricRequest As FabricDataRequest) As FabricDataResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetByCredtr(ByVal FabricDataRequest As FabricDataRequest) As FabricDataResponse
        ''' <summary>
        ''' From here on, methods carry no SoapDocumentMethod and so use the default Wrapped style.
        ''' Their parameters sit inside an element named after the method, which is how methods such
        ''' as UpdateRollMasterLocation can take two plain strings. AddRollMove is a Sub that is not
        ''' marked one-way, so callers still receive an empty response and wait for it.
        ''' </summary>
        <WebMethod()> Sub AddRollMove(ByVal lvRollMove As DataTypes.MobileRollMove)
        <WebMethod()> Function ExistsOjsched(ByVal lvInvoice As String) As Boolean
        <WebMethod()> Function GetFabric(ByVal lvProductCode As String) As DataTypes.FabricData
        ' Not a web method: an operation name is offered once.
        Function GetFabric(ByVal lvName As String, ByVal lvColour As String) As DataTypes.FabricData
        ''' <summary>
        ''' This parameterless GetNextIBatchNo returns a plain string. The Bare operation of the
        ''' same name in IGetNextReferenceNumber belongs to a different binding, with its own
        ''' request and response types, so the two do not clash.
        ''' </summary>
        <WebMethod()> Function GetNextIBatchNo() As String
        <WebMethod()> Function GetRollMaster(ByVal lvRollCode As String) As DataTypes.MobileRollMaster
        <WebMethod()> Function GetRollMoves(ByVal lvRollCode As String) As DataTypes.MobileRollMove
        ''' <summary>
        ''' The result is void and the call is not one-way, so the caller learns of a failure
        ''' through a SOAP fault in the response.
        ''' </summary>
        <WebMethod()> Sub UpdateRollMasterLocation(ByVal lvRollCode As String, ByVal lvLocation As String)
        <WebMethod()> Function GetNextRollStkBatchNo() As String
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IShippingLabel
        ''' <summary>
        ''' GetByRef and GetFullLabelByRef share ShippLabelRequest and ShippLabelResponse. Only the
        ''' element names GetByRefRequest and GetFullLabelByRefRequest route a call to one or the
        ''' other.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetByRef(ByVal GetByRefRequest As ShippLabelRequest) As ShippLabelResponse
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetFullLabelByRef(ByVal GetFullLabelByRefRequest As ShippLabelRequest) As ShippLabelResponse
    End Interface

    <WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
    Public Interface IGetNextReferenceNumber
        ''' <summary>
        ''' This Bare operation takes its element name, GetNextIBatchNoRequest, from the parameter
        ''' even though the type is MaceHeaderRequest.
        ''' </summary>
        <WebMethod(), SoapDocumentMethod(ParameterStyle:=SoapParameterStyle.Bare)> _
        Function GetNextIBatchNo(ByVal GetNextIBatchNoRequest As MaceHeaderRequest) As MaceHeaderResponse
    End Interface

End Namespace
