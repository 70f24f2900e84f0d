Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.ServiceModel
Imports CylatiaSystem

Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.ServiceImplementation
Imports Cylatia.Web.SCWS.BusinessEntities
Imports Cylatia.Web.SCWS.BusinessLogic
Imports Cylatia.Web.SCWS.DataTypes


Namespace Cylatia.Web.SCWS.ServiceImplementation

''' <summary>
''' SOAP facade for manifest inserts. InsertManifest builds a new ManifestInsertAdapter for every
''' call and returns its response as it is, so the service keeps no state between requests.
''' </summary>
<WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/02", _
    Name:="Manifest")> _
  <System.Web.Services.WebServiceBinding(conformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
  Public Class Manifest
    Implements IManifest


    Public Function InsertManifest(ByVal InsertRequest As ManifestInsertRequest) As ManifestInsertResponse Implements IManifest.InsertManifest
      Dim lcAdapter As ManifestInsertAdapter
      lcAdapter = New ManifestInsertAdapter
      Return lcAdapter.InsertManifest(InsertRequest)
    End Function


  End Class

  ''' <summary>
  ''' Also implements IManifest, which keeps its InsertManifest signature identical to the facade
  ''' method that forwards to it.
  ''' </summary>
  Public Class ManifestInsertAdapter
    Implements IManifest

    Public Function InsertManifest(ByVal InsertRequest As ManifestInsertRequest) As ManifestInsertResponse Implements IManifest.InsertManifest
      Dim lcManifestAction As InsertManifestRecAction
      Dim lcManifestInsertResponse As ManifestInsertResponse
      Dim lbReturnMessage As Boolean
      Dim lcx02_Manifest As x02_manifest
      Dim lcTranslator As New Translators.TranslateBetweenManifestAndx02_manifest

      '===============================================
      '             Translate request to entity
      '           ===============================
      lcx02_Manifest = lcTranslator.TranslateManifestTox02_manifest(InsertRequest.Manifest)

      '===============================================
      '                    Do action
      '           ===============================
      lcManifestAction = New InsertManifestRecAction
      ' By this point the request's Manifest has been mapped to an x02_manifest entity.
      ' InsertManifestRecAction.Execute stores it and reports the outcome as a Boolean.
      lbReturnMessage = lcManifestAction.Execute(lcx02_Manifest)


      '===============================================
      '        Translate entity to Response
      '           =============================

      lcManifestInsertResponse = New ManifestInsertResponse
      ' That Boolean becomes SuccessFlag, the only field this method sets on the response. An
      ' exception from translation or from Execute propagates instead of producing a False flag.
      lcManifestInsertResponse.SuccessFlag = lbReturnMessage

      Return lcManifestInsertResponse

    End Function
  End Class

End Namespace
