Option Explicit On 
Option Strict On

Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports CylatiaSystem
Imports Cylatia.Web.SCWS.ServiceContracts

''' <summary>
''' Exposes the operations of IGetNextReferenceNumber as an ASMX web service named
''' GetNextReferenceNumber, whose WSDL claims conformance with WS-I Basic Profile 1.1.
''' </summary>
<WebService(Namespace:="http://Cylatia.Web.SCWS.ServiceContracts/2007/02", _
  Name:="GetNextReferenceNumber")> _
<System.Web.Services.WebServiceBinding(conformsTo:=WsiProfiles.BasicProfile1_1, EmitConformanceClaims:=True)> _
Public Class GetNextReferenceNumber
  Implements IGetNextReferenceNumber

  Public Function GetNextIBatchNo(ByVal GetNextIBatchNoRequest As MaceHeaderRequest) As MaceHeaderResponse Implements IGetNextReferenceNumber.GetNextIBatchNo
    Throw New Exception("The method or operation is not implemented.")
  End Function

End Class
