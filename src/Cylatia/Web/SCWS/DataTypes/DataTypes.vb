Namespace Cylatia.Web.SCWS.DataTypes

    ' The records the services exchange with their clients, and their collections.

    Public Class DBResponse
        ''' <summary>
        ''' The four fields match web_DBresponse_log. Most response messages carry this type to
        ''' report how a database call went.
        ''' </summary>
        Public Property ResponseCode As String
        Public Property ResponseDescription As String
        Public Property FailedRecommendation As String
        Public Property FailedKey_ID As String
    End Class

    Public Class LoginToken
        ''' <summary>
        ''' Nine request messages carry this token: retailer list, shipment, purchase order, PO
        ''' status, warranty, shipping label, end-customer info, product data and fabric data. The
        ''' manifest, stocktake and mobile requests carry none.
        ''' </summary>
        Public Property Login As String
        Public Property Password As String
        Public Property Ip_address As String
        Public Property Host_name As String
        Public Property Public_key As String
    End Class

    Public Class FabricData
        ''' <summary>
        ''' All eleven fields are Strings. The three fibre-content fields have the same names as
        ''' three fields of ShippingLabel.
        ''' </summary>
        Public Property CoverDescription As String
        Public Property CoverCode As String
        Public Property CoverName As String
        Public Property CoverColour As String
        Public Property CareCode As String
        Public Property CareType As String
        Public Property Material As String
        Public Property Range As String
        Public Property FibreContent As String
        Public Property BaseFibreContent As String
        Public Property PileFibreContent As String
    End Class

    ''' <summary>
    ''' FabricDataResponse returns this list.
    ''' </summary>
    Public Class FabricDataCollection
        Inherits List(Of FabricData)
    End Class

    Public Class MobileRollMove
    End Class

    Public Class MobileRollMaster
        ''' <summary>
        ''' Lengths are Doubles, so meter and yard figures can hold fractions. Rec_date is the only
        ''' Date field; if unset, it stays at Date.MinValue.
        ''' </summary>
        Public Property Avail_meters As Double
        Public Property Colour As String
        Public Property Die_lot As String
        Public Property Location As String
        Public Property Marking As String
        Public Property Meters As Double
        Public Property Mill As String
        Public Property Name As String
        Public Property Po_number As String
        Public Property Rec_date As Date
        Public Property Rec_meters As Double
        Public Property Rec_yards As Double
        Public Property Roll_code As String
        Public Property Status As String
        Public Property Supplier As String
    End Class

    Public Class Warranty
        ''' <summary>
        ''' The month and year of purchase are Strings, not a Date, so the format depends on whoever
        ''' fills them. WarrantyRequest carries this record.
        ''' </summary>
        Public Property month_purchase As String
        Public Property year_purchase As String
        Public Property store_purchase As String
        Public Property city_purchase As String
        Public Property state_purchase As String
        Public Property sales_person As String
        Public Property product_name As String
        Public Property product_serial As String
        Public Property prod_combination As String
        ''' <summary>
        ''' This is the only Decimal in these types. It keeps exact base-ten values, while the cost
        ''' fields elsewhere are Doubles.
        ''' </summary>
        Public Property price_purchase As Decimal
        Public Property title As String
        Public Property first_name As String
        Public Property initials As String
        Public Property last_name As String
        Public Property address As String
        Public Property suburb As String
        Public Property city As String
        Public Property state As String
        Public Property postcode As String
        Public Property country As String
        Public Property email As String
        ''' <summary>
        ''' Every questionnaire answer, numbered or "_other", is a String. A question left
        ''' unanswered therefore arrives as Nothing, not as a default value.
        ''' </summary>
        Public Property q1_answer As String
        Public Property q1_other As String
        Public Property q2_answer As String
        Public Property q2_other As String
        Public Property q3_answer As String
        Public Property q4_1_answer As String
        Public Property q4_2_answer As String
        Public Property q4_3_answer As String
        Public Property q4_4_answer As String
        Public Property q4_5_answer As String
        Public Property q4_6_answer As String
        Public Property q4_7_answer As String
        Public Property q4_8_answer As String
        Public Property q4_other As String
        Public Property q5_1_answer As String
        Public Property q5_2_answer As String
        Public Property q5_3_answer As String
        Public Property q6_you_answer As String
        Public Property q6_other As String
        Public Property q6_3_you_answer As String
        Public Property q6_4_you_answer As String
        Public Property q6_5_you_answer As String
        Public Property q6_6_you_answer As String
        Public Property q6_7_you_answer As String
        Public Property q6_8_you_answer As String
        Public Property q6_9_you_answer As String
        Public Property q6_9_you_other As String
        Public Property q6_spouse_answer As String
        Public Property q6_2_spouse_answer As String
        Public Property q6_3_spouse_answer As String
        Public Property q6_4_spouse_answer As String
        Public Property q6_5_spouse_answer As String
        Public Property q6_6_spouse_answer As String
        Public Property q6_7_spouse_answer As String
        Public Property q6_8_spouse_answer As String
        Public Property q6_9_spouse_answer As String
        Public Property q6_9_spouse_other As String
        Public Property q7_answer As String
        Public Property q8_answer As String
        Public Property q9_answer As String
        Public Property q10_answer As String
        Public Property q10_other As String
        Public Property q11_answer As String
        Public Property q11_other As String
        Public Property q12_answer As String
        ''' <summary>
        ''' date_submit and ip_address share their names with columns of web_warranty, which also
        ''' holds address, city, city_purchase and country. A date_submit that is not set stays at
        ''' Date.MinValue.
        ''' </summary>
        Public Property date_submit As Date
        Public Property ip_address As String
    End Class

    Public Class Container
        ''' <summary>
        ''' The property has the same name as its class. Inside the class, the name Container refers
        ''' to the property. Its six fields match x02_container apart from casing.
        ''' </summary>
        Public Property Container As String
        Public Property Vessel As String
        Public Property Store As String
        Public Property Eta_date As Date
        Public Property Status As String
        Public Property Destination As String
    End Class

    Public Class Manifest
        ''' <summary>
        ''' These five fields match x02_manifest apart from casing. ManifestInsertRequest carries
        ''' this record to the insert.
        ''' </summary>
        Public Property Pre_ship As String
        Public Property Invoice As String
        Public Property Product As String
        Public Property Vessel As String
        Public Property Destination As String
    End Class

    Public Class FinishedItemBarcode
        ''' <summary>
        ''' These are the four fields that InsertFinishedGoodsBarcode writes, named like x02_stktake
        ''' with capitals.
        ''' </summary>
        Public Property Reference As String
        Public Property Sdate As Date
        Public Property Stime As String
        Public Property Location As String
    End Class

    Public Class FinishedItemStockTakeRec
        ''' <summary>
        ''' These fifteen fields match x02_stktake, in the same order and apart from casing. The
        ''' full finished-goods insert writes each one.
        ''' </summary>
        Public Property Reference As String
        Public Property Sdate As Date
        Public Property Stime As String
        Public Property Invoice As String
        Public Property Location As String
        Public Property Line As Integer
        Public Property Item As Integer
        Public Property Bitem As Integer
        Public Property Product As String
        Public Property User As String
        Public Property Lqty As Double
        Public Property Lcost As Double
        Public Property Bqty As Double
        Public Property Bcost As Double
        Public Property Bline As Integer
    End Class

    Public Class ProductionStocktakeRec
        ''' <summary>
        ''' These nineteen fields match x02_prod_stocktake, in the same order and apart from casing.
        ''' Date_entered and Time_entered keep date and time apart, as Sdate and Stime do.
        ''' </summary>
        Public Property Reference As String
        Public Property Sdate As Date
        Public Property Stime As String
        Public Property Invoice As String
        Public Property Location As String
        Public Property Line As Integer
        Public Property Item As Integer
        Public Property Bline As Integer
        Public Property Bitem As Integer
        Public Property Pitem As Integer
        Public Property Barcode As String
        Public Property Product As String
        Public Property User As String
        Public Property Lqty As Double
        Public Property Lcost As Double
        Public Property Bqty As Double
        Public Property Bcost As Double
        Public Property Date_entered As Date
        Public Property Time_entered As String
    End Class

    Public Class MobileObill
        ''' <summary>
        ''' This type holds six of the thirteen obill fields, under the same names with a capital
        ''' letter.
        ''' </summary>
        Public Property Bill_item As Integer
        Public Property Cost_each As Double
        Public Property Inv_line As Integer
        Public Property Invoice As String
        Public Property Qty_required As Double
        Public Property Raw_material As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The constructor takes the six values in property order. Each parameter shadows its
        ''' property, so Me. is needed to set the property.
        ''' </summary>
        Public Sub New(ByVal Bill_item As Integer, ByVal Cost_each As Double, ByVal Inv_line As Integer, ByVal Invoice As String, ByVal Qty_required As Double, ByVal Raw_material As String)
            Me.Bill_item = Bill_item
            Me.Cost_each = Cost_each
            Me.Inv_line = Inv_line
            Me.Invoice = Invoice
            Me.Qty_required = Qty_required
            Me.Raw_material = Raw_material
        End Sub
    End Class

    Public Class MobileObillCollection
        Inherits List(Of MobileObill)
    End Class

    Public Class MobileOlineitems
        ''' <summary>
        ''' This type holds seven of the olineitems fields, under the same names with a capital
        ''' letter.
        ''' </summary>
        Public Property Cost As Double
        Public Property Debtor As String
        Public Property Inv_line As Integer
        Public Property Invoice As String
        Public Property Komment As String
        Public Property Product As String
        Public Property Qty_ordered As Double

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The constructor takes the seven values in property order and uses Me. because the
        ''' parameter names shadow the properties.
        ''' </summary>
        Public Sub New(ByVal Cost As Double, ByVal Debtor As String, ByVal Inv_line As Integer, ByVal Invoice As String, ByVal Komment As String, ByVal Product As String, ByVal Qty_ordered As Double)
            Me.Cost = Cost
            Me.Debtor = Debtor
            Me.Inv_line = Inv_line
            Me.Invoice = Invoice
            Me.Komment = Komment
            Me.Product = Product
            Me.Qty_ordered = Qty_ordered
        End Sub
    End Class

    Public Class MobileOlineitemsCollection
        Inherits List(Of MobileOlineitems)
    End Class

    Public Class RetailerData
        ''' <summary>
        ''' All thirteen fields are Strings. StorePostCode and PostNumCode are separate fields, and
        ''' each is filled on its own.
        ''' </summary>
        Public Property DebtorCode As String
        Public Property StoreName As String
        Public Property StoreAddr1 As String
        Public Property StoreAddr2 As String
        Public Property StoreAddr3 As String
        Public Property StorePostCode As String
        Public Property PriceBook As String
        Public Property RegionCity As String
        Public Property PostNumCode As String
        Public Property TownSuburb As String
        Public Property PhoneNumber As String
        Public Property WebSite As String
        Public Property Email As String
    End Class

    ''' <summary>
    ''' RetailerListResponse returns this list.
    ''' </summary>
    Public Class RetailerDataCollection
        Inherits List(Of RetailerData)
    End Class

    Public Class PurchaseOrder
        ''' <summary>
        ''' OrderDate is a Date, which stays at Date.MinValue if unset. The other fields are
        ''' Strings.
        ''' </summary>
        Public Property OrderNo As String
        Public Property OrderDate As Date
        Public Property OrderStatus As String
        Public Property FollowUpComments As String
    End Class

    ''' <summary>
    ''' PurchaseOrderResponse returns this list as PurchaseOrders.
    ''' </summary>
    Public Class PurchaseOrderCollection
        Inherits List(Of PurchaseOrder)
    End Class

    Public Class PurchaseOrderStatusLog
    End Class

    Public Class Shipment
        ''' <summary>
        ''' ShipmentDate is a String, unlike the Date fields elsewhere, so its format is whatever
        ''' the code that fills it writes.
        ''' </summary>
        Public Property ShippingRef As String
        Public Property ShipmentDate As String
        Public Property ShipmentStatus As String
        Public Property FreightFwdr As String
        Public Property Destination As String
        Public Property Vessel As String
        Public Property Voyage As String
    End Class

    ''' <summary>
    ''' ShipmentResponse returns this list.
    ''' </summary>
    Public Class ShipmentCollection
        Inherits List(Of Shipment)
    End Class

    Public Class ShippingEndCustDeliveryInfo
        ''' <summary>
        ''' The eight fields from CustName to PostCode share their names with fields of
        ''' ShippingLabel. Customer exists only here.
        ''' </summary>
        Public Property CustName As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Address3 As String
        Public Property CustRef As String
        Public Property InvoiceNo As String
        Public Property Area As String
        Public Property PostCode As String
        Public Property Customer As String
    End Class

    ''' <summary>
    ''' ShippingEndCustInfoResponse returns this list.
    ''' </summary>
    Public Class ShippingEndCustDeliveryCollection
        Inherits List(Of ShippingEndCustDeliveryInfo)
    End Class

    Public Class ShippingLabel
        ''' <summary>
        ''' LabelNo and LabelTotal are Longs, while NoOfLabels is an Integer.
        ''' </summary>
        Public Property LabelNo As Long
        Public Property LabelTotal As Long
        Public Property NoOfLabels As Integer
        Public Property BatchNo As String
        Public Property SerialNo As String
        Public Property SuppMakeRef As String
        Public Property Model As String
        Public Property Style As String
        Public Property Cover As String
        Public Property BarCode As String
        Public Property Code As String
        Public Property Product As String
        Public Property ProductCode As String
        Public Property SuppItemCode As String
        Public Property SuppItem As String
        Public Property SuppProductCode As String
        Public Property SuppProduct As String
        Public Property SuppCover As String
        Public Property SuppCustRef As String
        Public Property SuppRef As String
        Public Property CustName As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Address3 As String
        Public Property CustRef As String
        Public Property InvoiceNo As String
        Public Property Area As String
        Public Property PostCode As String
        Public Property Version As String
        Public Property Brand As String
        Public Property CustDescription As String
        Public Property CustCover As String
        Public Property CustRange As String
        Public Property CustSKU As String
        Public Property CustBarCode As String
        Public Property CustDimensions As String
        ''' <summary>
        ''' CustDimensions, CustVolume and CustWeight are Strings, so they carry text as given
        ''' rather than numbers.
        ''' </summary>
        Public Property CustVolume As String
        Public Property CustWeight As String
        Public Property LabelType As String
        Public Property PileFibreContent As String
        Public Property FibreContent As String
        Public Property BaseFibreContent As String
    End Class

    ''' <summary>
    ''' ShippLabelResponse returns this list.
    ''' </summary>
    Public Class ShippingLabelCollection
        Inherits List(Of ShippingLabel)
    End Class

    Public Class ProductData
        ''' <summary>
        ''' NoOfPacks is a String, not a number, as are all fields of this type.
        ''' </summary>
        Public Property Product As String
        Public Property ProductCode As String
        Public Property Style As String
        Public Property SuppProdCode As String
        Public Property SuppProdDescription As String
        Public Property SuppStyle As String
        Public Property NoOfPacks As String
    End Class

    ''' <summary>
    ''' ProductDataResponse returns this list as ProductUpdate.
    ''' </summary>
    Public Class ProductDataCollection
        Inherits List(Of ProductData)
    End Class

End Namespace
