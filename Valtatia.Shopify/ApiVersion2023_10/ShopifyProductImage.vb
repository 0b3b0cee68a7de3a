' Holds a product image as raw bytes and exposes them to JSON only as a base64 attachment string,
' converting again on every get and set.
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
Public Class ShopifyProductImage

    Public Sub New()

    End Sub
    Public Sub New(abytImageBytes As Byte())
        Me.ImageBytes = abytImageBytes
    End Sub

    <JsonProperty("id")>
    Public Property ID As Long
    <JsonProperty("product_id")>
    Public Property ProductID As Long
    ''' <summary>
    ''' Null maps to null bytes in both directions. A string that is not valid base64 makes
    ''' Convert.FromBase64String throw a FormatException during deserialization.
    ''' </summary>
    <JsonProperty("attachment")>
    Public Property ImageBase64 As String
        Get
            If ImageBytes Is Nothing Then Return Nothing
            Return Convert.ToBase64String(ImageBytes)
        End Get
        Set(value As String)
            If (value IsNot Nothing) Then
                ImageBytes = Convert.FromBase64String(value)
            Else
                ImageBytes = Nothing
            End If
        End Set
    End Property
    <JsonIgnore>
    Public Property ImageBytes As Byte()

End Class
End Namespace
