'This class holds basic configuration details that are necessary for data access.
'Provider property has the type of data provider to be used.
'Connection string property is self explanatory. Specifies database name, login, pwd.
Public Class ConfigSettings
    Private mProvider As DataProviderType
    Private mConnString As String

    Public Sub New(ByVal Provider As DataProviderType, ByVal ConnString As String)
        mProvider = Provider
        mConnString = ConnString
    End Sub

    Public Property Provider() As DataProviderType
        Get
            Return mProvider
        End Get
        Set(ByVal Value As DataProviderType)
            mProvider = Value
        End Set
    End Property

    Public Property ConnectionString() As String
        Get
            Return mConnString
        End Get
        Set(ByVal Value As String)
            mConnString = Value
        End Set
    End Property
End Class
