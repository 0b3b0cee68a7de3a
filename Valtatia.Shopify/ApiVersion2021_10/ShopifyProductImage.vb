' Carries one image as raw bytes, which travel in JSON only as a Base64 attachment string.
Imports Newtonsoft.Json

Namespace ApiVersion2021_10
Public Class ShopifyProductImage

  <JsonProperty("attachment")>
  Public Property ImageBase64 As String
    Get
      ' Encodes again on every read, and Nothing bytes give a Nothing attachment.
      If Me.ImageBytes IsNot Nothing Then
        Return Convert.ToBase64String(Me.ImageBytes)
      Else
        Return Nothing
      End If
    End Get
    Set(value As String)
      If value IsNot Nothing Then
        ' Text that is not valid Base64 makes FromBase64String throw.
        Me.ImageBytes = Convert.FromBase64String(value)
      Else
        Me.ImageBytes = Nothing
      End If
    End Set
  End Property

  <JsonIgnore>
  Public Property ImageBytes As Byte()

  Public Sub New()
  End Sub

  Public Sub New(abytImageBytes As Byte())
    Me.ImageBytes = abytImageBytes
  End Sub

End Class

End Namespace
