' Holds one product image and exposes it to JSON only as base64 text under the attachment field,
' while code works with the raw bytes.
Imports Newtonsoft.Json

Namespace ApiVersion2020_01

    Public Class ShopifyProductImage

        Private _ImageBytes As Byte()

        Public Sub New()

        End Sub

        Public Sub New(ByVal abytImageBytes As Byte())
            Me.ImageBytes = abytImageBytes
        End Sub


        ''' <summary>
        ''' This value is worked out from ImageBytes each time it is read and is not stored. For
        ''' example, bytes 1, 2, 3 read back as "AQID". Setting text that is not valid base64 makes
        ''' Convert.FromBase64String throw.
        ''' </summary>
        <JsonProperty("attachment")>
        Public Property ImageBase64 As String
            Get
                If Me.ImageBytes IsNot Nothing Then
                    Return System.Convert.ToBase64String(Me.ImageBytes)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As String)
                If value IsNot Nothing Then
                    Me.ImageBytes = Convert.FromBase64String(value)
                Else
                    Me.ImageBytes = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' This property is excluded from JSON, so the bytes only travel through ImageBase64.
        ''' </summary>
        <JsonIgnore>
        Public Property ImageBytes As Byte()
            Get
                Return _ImageBytes
            End Get
            Set(value As Byte())
                _ImageBytes = value
            End Set
        End Property

    End Class

End Namespace
