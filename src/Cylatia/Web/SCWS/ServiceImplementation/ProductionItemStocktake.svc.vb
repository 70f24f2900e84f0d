' Accepts a production stocktake record through a web service and converts it into an
' x02_prod_stocktake record with a translator. It hands that record to
' StocktakeAction.InsertProductionStocktakeItem. The string that call returns becomes the response
' description, wrapped in a DBResponse inside a ProductionItemStocktakedResponse.
Imports System.Web.Services
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.DataTypes
Imports Cylatia.Web.SCWS.BusinessLogic
Imports Cylatia.Web.SCWS.BusinessEntities

Namespace Cylatia.Web.SCWS.ServiceImplementation

<System.Web.Services.WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/03", Name:="ProductionItemStocktake")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
Public Class ProductionItemStocktake
    Implements Cylatia.Web.SCWS.ServiceContracts.IProductionItemStocktake

    Public Function AddProductionItemStocktake(ByVal AddProductionItemStocktakeRequest As ProductionItemStocktakedRequest) As ProductionItemStocktakedResponse Implements IProductionItemStocktake.AddProductionItemStocktake


        ' Translate Production Stocktake Rec to an x02 Production Stocktake 
        Dim TranslateBetweenProductionStocktakeRecAndx02_prod_stocktake As Translators.TranslateBetweenProductionStocktakeRecAndx02_prod_stocktake = Nothing
        Dim x02ProdStocktake As x02_prod_stocktake

        TranslateBetweenProductionStocktakeRecAndx02_prod_stocktake = _
            New Translators.TranslateBetweenProductionStocktakeRecAndx02_prod_stocktake()

        ' Conversion must come first, because the business layer call takes the x02 record rather
        ' than the request's ProductionStocktakeRec.
        x02ProdStocktake = TranslateBetweenProductionStocktakeRecAndx02_prod_stocktake.TranslateProductionStocktakeRecTox02_prod_stocktake _
        (AddProductionItemStocktakeRequest.ProductionStocktakeRec)

        ' Pass the x02 record into the BL layer
        Dim StocktakeAction As New StocktakeAction
        Dim InsertProductionStocktakeItemResult As String

        ' Nothing here catches exceptions, so a failure in translation or insertion propagates to
        ' the caller instead of producing a response.
        InsertProductionStocktakeItemResult = StocktakeAction.InsertProductionStocktakeItem(x02ProdStocktake)

        Dim sDBResponse As DBResponse

        sDBResponse = New DBResponse()
        sDBResponse.FailedKey_ID = ""
        sDBResponse.FailedRecommendation = ""
        ' ResponseCode is "0" and the failure fields are empty whatever the insert returned; the
        ' outcome is conveyed only through ResponseDescription.
        sDBResponse.ResponseCode = "0"
        sDBResponse.ResponseDescription = InsertProductionStocktakeItemResult


        Dim sProductionItemStocktakedResponse As ProductionItemStocktakedResponse
        sProductionItemStocktakedResponse = New ProductionItemStocktakedResponse
        sProductionItemStocktakedResponse.DBResponse = sDBResponse

        Return sProductionItemStocktakedResponse

    End Function
End Class

End Namespace
