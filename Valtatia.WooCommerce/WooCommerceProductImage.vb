' Describes one product image in WooCommerce JSON, mapping the src field to URL and alt to
' AltText.
Imports Newtonsoft.Json

<System.Diagnostics.DebuggerDisplay("{ID}: {URL}")>
Public Class WooCommerceProductImage

#Region " Properties "

    <JsonProperty("id")>
    Public Property ID As Integer

    <JsonProperty("src")>
    Public Property URL As String

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("alt")>
    Public Property AltText As String

#End Region

End Class
