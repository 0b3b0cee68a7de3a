' Maps one payment transaction of an order from JSON, giving its kind, amount and currency,
' gateway, status and error code.
Imports Newtonsoft.Json

Namespace ApiVersion2021_10
Public Class ShopifyOrderTransaction

  Public Sub New()
  End Sub

  ''' <summary>
  ''' ID, OrderID and Test are nullable, so a missing value stays Nothing instead of becoming 0 or
  ''' False.
  ''' </summary>
  <JsonProperty("id")>
  Public Property ID As Long?
  <JsonProperty("order_id")>
  Public Property OrderID As Long?
  <JsonProperty("kind")>
  Public Property Kind As String
  <JsonProperty("authorization")>
  Public Property AuthorizationCode As String
  <JsonProperty("currency")>
  Public Property Currency As String
  <JsonProperty("amount")>
  Public Property Amount As Decimal
  ''' <summary>
  ''' Holds the parent transaction's id, read from parent_id.
  ''' </summary>
  <JsonProperty("parent_id")>
  Public Property AuthorizationID As Long
  <JsonProperty("gateway")>
  Public Property Gateway As String
  <JsonProperty("status")>
  Public Property Status As String
  <JsonProperty("test")>
  Public Property Test As Boolean?
  <JsonProperty("error_code")>
  Public Property ErrorCode As String

  Public Overrides Function ToString() As String
    Return Me.Kind & ": " & Me.Currency & " " & Me.Amount
  End Function

End Class

End Namespace
