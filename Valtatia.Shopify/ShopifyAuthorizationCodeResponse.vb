''' <summary>
''' Holds the host, shop and code values of an authorization code response as strings. Only code in
''' this assembly can construct one, and no property can be changed afterward.
''' </summary>
Public Class ShopifyAuthorizationCodeResponse

    Private _Host As String
    Public ReadOnly Property Host As String
        Get
            Return _Host
        End Get
    End Property

    Private _Shop As String
    Public ReadOnly Property Shop As String
        Get
            Return _Shop
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code As String
        Get
            Return _Code
        End Get
    End Property

#Region "Constructors"

    Friend Sub New(hostValue As String, shopValue As String, codeValue As String)
        _Host = hostValue
        _Shop = shopValue
        _Code = codeValue
    End Sub

#End Region

End Class
