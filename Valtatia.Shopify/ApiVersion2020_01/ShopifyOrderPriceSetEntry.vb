Imports Newtonsoft.Json


Namespace ApiVersion2020_01
''' <summary>
''' Holds one monetary amount and its currency code, filled from the JSON keys "amount" and
''' "currency_code" by Newtonsoft.Json.
''' </summary>
Public Class ShopifyOrderPriceSetEntry
  <JsonProperty("amount")>
  Public Property Amount As Decimal

  <JsonProperty("currency_code")>
  Public Property CurrencyCode As String

  ''' <summary>
  ''' VB's &amp; turns a Nothing currency code into an empty string, giving " 12.50", and formats
  ''' the amount in the current culture.
  ''' </summary>
  Public Overrides Function ToString() As String
    ' Currency code, then amount, e.g. "EUR 12.50".
    Return CurrencyCode & " " & Amount
  End Function
End Class
End Namespace
