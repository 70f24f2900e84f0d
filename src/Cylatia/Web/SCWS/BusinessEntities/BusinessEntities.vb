Namespace Cylatia.Web.SCWS.BusinessEntities

    ' The database rows the business layer works with; each field is the table column of the
    ' same name.

    Public Class x02_stktake
        ''' <summary>
        ''' These fields are the columns of x02_stktake. InsertFinishedGoodsBarcode writes only
        ''' reference, sdate, stime and location. InsertFinishedGoodsRec writes all fifteen. Either
        ''' insert sends a String field that is Nothing as an empty string.
        ''' </summary>
        Public Property reference As String
        ''' <summary>
        ''' A Date can't be Nothing, so an sdate that was never set stays at Date.MinValue and is
        ''' sent to the insert unchanged.
        ''' </summary>
        Public Property sdate As Date
        Public Property stime As String
        Public Property invoice As String
        Public Property location As String
        Public Property line As Integer
        Public Property item As Integer
        Public Property bitem As Integer
        Public Property product As String
        ''' <summary>
        ''' USER is a reserved word in SQL Server, so the inserts write this column as [user].
        ''' </summary>
        Public Property user As String
        ''' <summary>
        ''' The quantity and cost fields are Doubles, so an unset value goes to the database as 0
        ''' rather than as a null.
        ''' </summary>
        Public Property lqty As Double
        Public Property lcost As Double
        Public Property bqty As Double
        Public Property bcost As Double
        Public Property bline As Integer
    End Class

    ''' <summary>
    ''' These fields are the columns of x02_prod_stocktake, and InsertProductionStocktakeItem writes
    ''' all nineteen. It adds pitem, barcode and the entry date and time to the fields of
    ''' x02_stktake, and it puts bline before bitem.
    ''' </summary>
    Public Class x02_prod_stocktake
        Public Property reference As String
        Public Property sdate As Date
        Public Property stime As String
        Public Property invoice As String
        Public Property location As String
        Public Property line As Integer
        Public Property item As Integer
        Public Property bline As Integer
        Public Property bitem As Integer
        Public Property pitem As Integer
        Public Property barcode As String
        Public Property product As String
        Public Property user As String
        Public Property lqty As Double
        Public Property lcost As Double
        Public Property bqty As Double
        Public Property bcost As Double
        ''' <summary>
        ''' The entry moment is split, as sdate and stime are: the date is a Date and the time is a
        ''' String, so the two are filled and read separately.
        ''' </summary>
        Public Property date_entered As Date
        Public Property time_entered As String
    End Class

    ''' <summary>
    ''' InsertManifestRecAction writes all five fields. A field left as Nothing reaches the table as
    ''' an empty string.
    ''' </summary>
    Public Class x02_manifest
        Public Property pre_ship As String
        Public Property invoice As String
        Public Property product As String
        Public Property vessel As String
        Public Property destination As String
    End Class

    ''' <summary>
    ''' All nine fields are Strings, so a row of this type holds no typed dates or numbers.
    ''' </summary>
    Public Class x02_fabric
        Public Property colour As String
        Public Property name As String
        Public Property product As String
        Public Property range As String
        Public Property material As String
        Public Property comp1 As String
        Public Property comp3 As String
        Public Property comp4 As String
        Public Property comp5 As String
    End Class

    ''' <summary>
    ''' eta_date is the only Date field here. If it is never set it stays at Date.MinValue.
    ''' </summary>
    Public Class x02_container
        Public Property container As String
        Public Property vessel As String
        Public Property store As String
        Public Property eta_date As Date
        Public Property status As String
        Public Property destination As String
    End Class

    ''' <summary>
    ''' This type holds five of the columns that the Warranty data type also carries: address, city,
    ''' city_purchase, country and date_submit.
    ''' </summary>
    Public Class web_warranty
        Public Property address As String
        Public Property city As String
        Public Property city_purchase As String
        Public Property country As String
        Public Property date_submit As Date
    End Class

    ''' <summary>
    ''' These are the same five String fields as LoginToken, under the same names.
    ''' </summary>
    Public Class web_login_token_log
        Public Property Login As String
        Public Property Password As String
        Public Property Ip_address As String
        Public Property Host_name As String
        Public Property Public_key As String
    End Class

    ''' <summary>
    ''' These are the same four String fields as DBResponse, under the same names.
    ''' </summary>
    Public Class web_DBresponse_log
        Public Property ResponseCode As String
        Public Property ResponseDescription As String
        Public Property FailedRecommendation As String
        Public Property FailedKey_ID As String
    End Class

    ''' <summary>
    ''' The properties are listed alphabetically, and the full constructor takes its arguments in
    ''' that same order.
    ''' </summary>
    Public Class olineitems
        Public Property claim_rate As Double
        Public Property claim_type As String
        Public Property claim_value As Double
        Public Property cost As Double
        Public Property debtor As String
        Public Property disc_group As String
        Public Property disc_rate As Double
        Public Property disc_type As String
        Public Property disc_value As Double
        Public Property fe_code As String
        Public Property fe_price As Double
        Public Property fe_rate As Double
        Public Property fe_value As Double
        Public Property inv_date As Date
        Public Property inv_line As Integer
        Public Property inv_unique As Integer
        Public Property invoice As String
        Public Property komment As String
        Public Property location As String
        Public Property normal_price As Double
        Public Property pack As String
        Public Property price As Double
        Public Property product As String
        Public Property qty_ordered As Double
        Public Property qty_sold As Double
        Public Property shipment_serial As String
        Public Property stock_code As String
        Public Property stock_quantity As Double
        Public Property store As String
        Public Property tax As Double
        Public Property tax_rate As Double
        Public Property this_id As Integer
        Public Property value As Double
        Public Property volume As Double
        Public Property weight As Double

        ''' <summary>
        ''' Every field keeps its type default: Nothing for Strings, 0 for numbers and Date.MinValue
        ''' for inv_date.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The constructor takes all 35 fields by position, in property order. Many neighbouring
        ''' parameters are Doubles, so swapping two of them still compiles and silently stores the
        ''' values in the wrong fields.
        ''' </summary>
        Public Sub New(ByVal claim_rate As Double, ByVal claim_type As String, ByVal claim_value As Double, ByVal cost As Double, ByVal debtor As String, ByVal disc_group As String, ByVal disc_rate As Double, ByVal disc_type As String, ByVal disc_value As Double, _
                       ByVal fe_code As String, ByVal fe_price As Double, ByVal fe_rate As Double, ByVal fe_value As Double, ByVal inv_date As Date, ByVal inv_line As Integer, ByVal inv_unique As Integer, ByVal invoice As String, ByVal komment As String, _
                       ByVal location As String, ByVal normal_price As Double, ByVal pack As String, ByVal price As Double, ByVal product As String, ByVal qty_ordered As Double, ByVal qty_sold As Double, ByVal shipment_serial As String, ByVal stock_code As String, _
                       ByVal stock_quantity As Double, ByVal store As String, ByVal tax As Double, ByVal tax_rate As Double, ByVal this_id As Integer, ByVal value As Double, ByVal volume As Double, ByVal weight As Double)
            ' The parameters shadow the properties, so Me. is required here. Without it, each line
            ' would assign a parameter to itself and leave the property at its default.
            Me.claim_rate = claim_rate
            Me.claim_type = claim_type
            Me.claim_value = claim_value
            Me.cost = cost
            Me.debtor = debtor
            Me.disc_group = disc_group
            Me.disc_rate = disc_rate
            Me.disc_type = disc_type
            Me.disc_value = disc_value
            Me.fe_code = fe_code
            Me.fe_price = fe_price
            Me.fe_rate = fe_rate
            Me.fe_value = fe_value
            Me.inv_date = inv_date
            Me.inv_line = inv_line
            Me.inv_unique = inv_unique
            Me.invoice = invoice
            Me.komment = komment
            Me.location = location
            Me.normal_price = normal_price
            Me.pack = pack
            Me.price = price
            Me.product = product
            Me.qty_ordered = qty_ordered
            Me.qty_sold = qty_sold
            Me.shipment_serial = shipment_serial
            Me.stock_code = stock_code
            Me.stock_quantity = stock_quantity
            Me.store = store
            Me.tax = tax
            Me.tax_rate = tax_rate
            Me.this_id = this_id
            Me.value = value
            Me.volume = volume
            Me.weight = weight
        End Sub
    End Class

    ''' <summary>
    ''' This is a named List(Of olineitems), so code can pass or return it as one type.
    ''' </summary>
    Public Class OlineitemsCollection
        Inherits List(Of olineitems)
    End Class

    ''' <summary>
    ''' GetObillDataByStatus builds one of these from each obill row that it reads.
    ''' </summary>
    Public Class obill
        Public Property bill_item As Integer
        Public Property cost_each As Double
        Public Property description As String
        Public Property due_date As Date
        Public Property inv_line As Integer
        Public Property inv_unique As Integer
        Public Property invoice As String
        Public Property komment As String
        Public Property last_cost As Double
        Public Property location As String
        Public Property qty_required As Double
        Public Property raw_material As String
        Public Property this_id As Integer

        ''' <summary>
        ''' Every field keeps its default: Nothing, 0, or Date.MinValue for due_date.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' GetObillDataByStatus calls this constructor positionally with thirteen values in
        ''' property order. Reordering the parameters would put its values into the wrong fields
        ''' without a compile error where the types still convert.
        ''' </summary>
        Public Sub New(ByVal bill_item As Integer, ByVal cost_each As Double, ByVal description As String, ByVal due_date As Date, ByVal inv_line As Integer, ByVal inv_unique As Integer, ByVal invoice As String, _
                       ByVal komment As String, ByVal last_cost As Double, ByVal location As String, ByVal qty_required As Double, ByVal raw_material As String, ByVal this_id As Integer)
            ' Me. is needed because each parameter has the same name as the property it sets.
            Me.bill_item = bill_item
            Me.cost_each = cost_each
            Me.description = description
            Me.due_date = due_date
            Me.inv_line = inv_line
            Me.inv_unique = inv_unique
            Me.invoice = invoice
            Me.komment = komment
            Me.last_cost = last_cost
            Me.location = location
            Me.qty_required = qty_required
            Me.raw_material = raw_material
            Me.this_id = this_id
        End Sub
    End Class

    ''' <summary>
    ''' GetObillDataByStatus returns this list ordered by invoice, then inv_line, then bill_item.
    ''' </summary>
    Public Class ObillCollection
        Inherits List(Of obill)
    End Class

End Namespace
