' Holds one tax charge with its amount, rate and label, which order lines and shipping lines add
' up to get their tax.
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
    Public Class ShopifyOrderTaxLine

        <JsonProperty("price")>
        Public Property Price As Decimal

        <JsonProperty("rate")>
        Public Property Rate As Decimal

        <JsonProperty("title")>
        Public Property Title As String

        Public Overrides Function ToString() As String
            ' Shows only the tax amount, as text.
            Return CStr(Price)
        End Function

    End Class
End Namespace
