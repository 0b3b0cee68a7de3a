' Holds one amount with its currency code and shows them as the code, a space, then the amount.
Imports Newtonsoft.Json

Namespace ApiVersion2021_10
Public Class ShopifyOrderPriceSetEntry

  <JsonProperty("amount")>
  Public Property Amount As Decimal
  <JsonProperty("currency_code")>
  Public Property CurrencyCode As String

  Public Overrides Function ToString() As String
    Return Me.CurrencyCode & " " & Me.Amount
  End Function

End Class

End Namespace
