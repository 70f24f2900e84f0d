Imports Cylatia.Web.SCWS.ServiceContracts

Namespace Cylatia.Web.SCWS.ServiceImplementation

''' <summary>
''' The operations of ProductDataAdapter, handed on to the ProductData service.
''' </summary>
Partial Public Class ProductDataAdapter

    ''' <summary>
    ''' Each call creates a new ProductData and passes the request through unchanged, returning its
    ''' response as is. Nothing is kept between calls; the creditor lookup below works the same way.
    ''' </summary>
    Public Function GetProductDataByShippingRef(ByVal GetProductDataByShippingRefRequest As ProductDataRequest) As ProductDataResponse Implements IProductData.GetProductDataByShippingRef
        Return New ProductData().GetProductDataByShippingRef(GetProductDataByShippingRefRequest)
    End Function

    Public Function GetProductDataByCredtr(ByVal GetProductDataByCredtrRequest As ProductDataRequest) As ProductDataResponse Implements IProductData.GetProductDataByCredtr
        Return New ProductData().GetProductDataByCredtr(GetProductDataByCredtrRequest)
    End Function

End Class

End Namespace
