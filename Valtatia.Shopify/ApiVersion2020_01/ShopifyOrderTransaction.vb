' Maps one payment transaction record from JSON onto properties, and summarizes it as kind,
' currency and amount.
Imports Newtonsoft.Json


Namespace ApiVersion2020_01
Public Class ShopifyOrderTransaction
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
  ''' parent_id is read into a non-nullable Long, so a record without that key leaves
  ''' AuthorizationID at 0.
  ''' </summary>
  <JsonProperty("parent_id")>
  Public Property AuthorizationID As Long

  <JsonProperty("gateway")>
  Public Property Gateway As String

  <JsonProperty("status")>
  Public Property Status As String

  ''' <summary>
  ''' Nullable, so an absent test flag stays Nothing rather than becoming False.
  ''' </summary>
  <JsonProperty("test")>
  Public Property Test As Boolean?

  <JsonProperty("error_code")>
  Public Property ErrorCode As String

  Public Overrides Function ToString() As String
    Return Kind & ": " & Currency & " " & Amount
  End Function
End Class
End Namespace
