''' <summary>
''' Pairs an authorization URI with a signed nonce. Instances are created only inside this assembly,
''' and neither value can change after construction.
''' </summary>
Public Class ShopifyAuthorizationCodeRequest

    Private _Uri As Uri
    Public ReadOnly Property Uri As Uri
        Get
            Return _Uri
        End Get
    End Property

    Private _SignedNonce As String
    Public ReadOnly Property SignedNonce As String
        Get
            Return _SignedNonce
        End Get
    End Property

#Region "Constructors"

    Friend Sub New(uriValue As Uri, signedNonceValue As String)
        _Uri = uriValue
        _SignedNonce = signedNonceValue
    End Sub

#End Region

End Class
