'Wrapper class for holding name-value pair.
'Holds SQL query parameters.
Public Class Pair
    ''' <summary>
    ''' Both values are untyped. DAL uses First.ToString() as a parameter name and Second as its
    ''' value, so First must not be Nothing there.
    ''' </summary>
    Private mFirst As Object
    Private mSecond As Object

    Public Sub New(ByVal First As Object, ByVal second As Object)
        mFirst = First
        mSecond = second
    End Sub

    Public Property First() As Object
        Get
            Return mFirst
        End Get
        Set(ByVal Value As Object)
            mFirst = Value
        End Set
    End Property

    Public Property Second() As Object
        Get
            Return mSecond
        End Get
        Set(ByVal Value As Object)
            mSecond = Value
        End Set
    End Property
End Class
