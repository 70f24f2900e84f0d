Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports Cylatia.Web.SCWS.BusinessLogic
Imports Cylatia.Web.SCWS.ServiceContracts
Imports Cylatia.Web.SCWS.DataTypes

Namespace Cylatia.Web.SCWS.ServiceImplementation
''' <summary>
''' Validates login tokens for three services. Each check method returns True when the login is
''' recognised and its password matches, and otherwise throws, so callers never get False back.
''' </summary>
Public Class CheckLogin

    Private sha1CryptoService As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
    Private byteValue As Byte()
    Private hashValue As Byte()

    ''' <summary>
    ''' Runs once per instance. It encodes the fixed text as UTF-8 into byteValue, and SHA-1 turns
    ''' those bytes into a 20-byte digest kept in hashValue.
    ''' </summary>
    Sub New()
        byteValue = System.Text.Encoding.UTF8.GetBytes("passwordString")
        hashValue = sha1CryptoService.ComputeHash(byteValue)

    End Sub

    Public Function RetailersSvcCheck(ByVal RetailerListRequest As RetailerListRequest) As Boolean
        Dim Result As Boolean = False
        ' A Nothing token and a Nothing login both raise ArgumentNullException with the same
        ' parameter name "LoginToken", so the exception does not say which of the two was missing.
        If RetailerListRequest.LoginToken Is Nothing Then Throw New ArgumentNullException("LoginToken")
        If RetailerListRequest.LoginToken.Login Is Nothing Then Throw New ArgumentNullException("LoginToken")
        ' The login is upper-cased before matching, so "partnerone" and "PartnerOne" both select
        ' the PARTNERONE case. The password is compared as given, with no such conversion.
        Select Case UCase(RetailerListRequest.LoginToken.Login)
            Case "PARTNERONE"
                If Not RetailerListRequest.LoginToken.Password = "<PARTNERONE_PASSWORD>" Then
                    Throw New SecurityException("Login/Password Invalid")
                End If
            Case "VENDORADMIN"
                If Not RetailerListRequest.LoginToken.Password = "<VENDORADMIN_PASSWORD>" Then
                    Throw New SecurityException("Login/Password Invalid")
                End If
            ' An unknown login throws the same SecurityException text as a wrong password, so the
            ' caller cannot tell the two failures apart.
            Case Else
                Throw New SecurityException("Login/Password Invalid")
        End Select
        ' Reached only when a case matched and its password check passed.
        Result = True
        Return Result
    End Function

    ''' <summary>
    ''' Accepts exactly the same two logins and passwords as RetailersSvcCheck, but reads the token
    ''' from a WarrantyRequest.
    ''' </summary>
    Public Function WarrantySvcCheck(ByVal WarrantyRequest As WarrantyRequest) As Boolean
        Dim Result As Boolean = False
        If WarrantyRequest.LoginToken Is Nothing Then Throw New ArgumentNullException("LoginToken")
        If WarrantyRequest.LoginToken.Login Is Nothing Then Throw New ArgumentNullException("LoginToken")
        Select Case UCase(WarrantyRequest.LoginToken.Login)
            Case "PARTNERONE"
                If Not WarrantyRequest.LoginToken.Password = "<PARTNERONE_PASSWORD>" Then
                    Throw New SecurityException("Login/Password Invalid")
                End If
            Case "VENDORADMIN"
                If Not WarrantyRequest.LoginToken.Password = "<VENDORADMIN_PASSWORD>" Then
                    Throw New SecurityException("Login/Password Invalid")
                End If
            Case Else
                Throw New SecurityException("Login/Password Invalid")
        End Select
        Result = True
        Return Result
    End Function

    ''' <summary>
    ''' Takes the token directly and accepts a different set of four logins. PARTNERONE is rejected
    ''' here, and VENDORADMIN is checked against a different password than in the other two methods.
    ''' </summary>
    Public Function RemoteLabelSvcCheck(ByVal LoginToken As LoginToken) As Boolean
        Dim Result As Boolean = False
        If LoginToken Is Nothing Then Throw New ArgumentNullException("LoginToken")
        If LoginToken.Login Is Nothing Then Throw New ArgumentNullException("LoginToken")
        Select Case UCase(LoginToken.Login)
            Case "VENDORADMIN"
                If Not LoginToken.Password = "<VENDORADMIN_LABEL_PASSWORD>" Then
                    Throw New SecurityException("Login/Password Invalid")
                End If
            Case "SUPERB"
                If Not LoginToken.Password = "<SUPERB_PASSWORD>" Then
                    Throw New SecurityException("Login/Password Invalid")
                End If
            Case "PREMIER"
                If Not LoginToken.Password = "<PREMIER_PASSWORD>" Then
                    Throw New SecurityException("Login/Password Invalid")
                End If
            Case "RETAILERASIA"
                If Not LoginToken.Password = "<RETAILERASIA_PASSWORD>" Then
                    Throw New SecurityException("Login/Password Invalid")
                End If
            Case Else
                Throw New SecurityException("Login/Password Invalid")
        End Select
        Result = True
        Return Result
    End Function
End Class

End Namespace
