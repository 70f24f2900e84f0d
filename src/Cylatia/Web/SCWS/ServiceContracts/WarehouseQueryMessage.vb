Namespace Cylatia.Web.SCWS.ServiceContracts

    ''' <summary>
    ''' The one message of the warehouse scanner service: the request the gun sends and the reply
    ''' it gets back.
    ''' </summary>
    Public Class WarehouseQueryMessage

        ''' <summary>
        ''' These members have no explicit values, so they are numbered from 0 in order. QUERY is 0,
        ''' and a newly created message's whAction starts as QUERY.
        ''' </summary>
        Public Enum warehouseAction
            QUERY
            LOCNCHANGE
        End Enum

        Public Enum warehouseListType
            ACTIVERUNSONLY
            ACTIVERUNSWITHMAXLOADSEQUENCE
            YORKBARSTORE
            CONTAINERSTATUS
        End Enum

        ''' <summary>
        ''' QUERYOK is 0, which makes it the value of ResultCode on a new instance before any
        ''' outcome is set. Inserting or reordering members shifts the numbers of every member after
        ''' that point.
        ''' </summary>
        Public Enum warehouseResultcodes
            QUERYOK
            QUERYNOMATCH
            QUERYINVALID
            MULTIPLESERIALS
            GENERALFAULT
            IOHMOVEDBFAULT
            IOHMOVECOMPLETE
            STKMOVED
            STKMOVED2
            NOONHAND1
            NOONHAND2
            NOONHAND3
            NOONHAND4
            ZAPPEDLOCATION
            WHMULTIPLETAKE
            LOADGENERALFAULT
            INVNOTFOUND
            TRUCKLOADOK
            TRUCKLOADOK_NEWRUN
            SERIALNOTIN
            SERIALNOTINJOB
            CONTLOADMISSING
            LOADMULTIPLESERIALS
            LOADOK
            LOADOK_NEWRUN
            ADMINLOADOK
            CONTAINERJOBNOTFOUND
            ITEMONOTHERJOB
            BARCODENOTFOUND
            INVSTATUSINVALID
            INVSTOREINVALID
            INVSYDNEYSTOREINVALID
            INVNZSTOREINVALID
            CONTLOADPARTJOBLOADED
            ITEMUNLOADED
            ITEMALREADYLOADED
            CONLOADOK
            CONTAINERCOMPLETED
            CONTAINERCLOSED
            CONTAINEREXISTS
            CONTAINERNOTFOUND
        End Enum

        ''' <summary>A code and its description, e.g. a barcode, a store or a run.</summary>
        Public Structure OptionalBarcode
            Public Code As String
            Public Description As String
        End Structure

        Public whAction As warehouseAction
        Public ResultCode As warehouseResultcodes
        Public ResultMessage As String
        ''' <summary>
        ''' The list is created with each instance, so UpdateOptionalBarcode can add entries to a
        ''' freshly constructed message without a null check.
        ''' </summary>
        Public OptionalCodes As New List(Of OptionalBarcode)

        Public IOHQtyOnHand As Long
        Public IOHQtyCommitted As Long

        ''' <summary>
        ''' These override flags all start False on a new message.
        ''' </summary>
        Public ctrOverrideInvStatus As Boolean
        Public ctrOverridePerthDebtor As Boolean
        Public ctrOverrideSydneyStore As Boolean
        Public ctrOverrideNZStore As Boolean
        Public ctrOverrideAlreadyLoaded As Boolean

        Public IOHSerial As String
        Public IOHGeneralProduct As String
        Public IOHItemProduct As String
        Public IOHSuiteProduct As String
        Public IOHDescription As String
        Public IOHLocation As String
        Public IOHOldLocation As String
        Public IOHStore As String
        Public Barcode As String
        Public Invoice As String
        Public Debtor As String
        Public RunID As String
        Public CheckFlag As String
        Public PreShip As String
        Public login As String
        Public whItem As String

        ''' <summary>Adds one entry: the code, and the description with the location after it.</summary>
        Public Sub UpdateOptionalBarcode(ByVal code As String, ByVal description As String, ByVal location As String)
            ' OptionalBarcode is a structure, so Add stores a copy. Changing entry afterwards, or
            ' changing a value read back through the list's indexer, does not alter the stored
            ' item.
            Dim entry As New OptionalBarcode
            entry.Code = code
            ' Trim drops the joining space when either part is empty. For example, "Pallet" with
            ' location "" gives "Pallet", "" with "B12" gives "B12", and Nothing for both gives
            ' "".
            entry.Description = Trim(description & " " & location)
            OptionalCodes.Add(entry)
        End Sub

    End Class

End Namespace
