' Describes one order transaction in Shopify JSON. Newtonsoft.Json attributes bind each property
' to a snake_case key, and the kind, status and error code enums are read and written through
' EnumConverter.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net

Namespace ApiVersion2023_10
Public Class ShopifyOrderTransaction

    <JsonProperty("id")>
    Public Property ID As Long?
    <JsonProperty("order_id")>
    Public Property OrderID As Long?
    <JsonProperty("kind"), JsonConverter(GetType(EnumConverter))>
    Public Property Kind As ShopifyOrderTransactionKindEnum
    <JsonProperty("authorization")>
    Public Property AuthorizationCode As String
    <JsonProperty("currency")>
    Public Property Currency As String
    <JsonProperty("amount")>
    Public Property Amount As Decimal
    <JsonProperty("parent_id")>
    Public Property ParentID As Long
    <JsonProperty("gateway")>
    Public Property Gateway As String
    <JsonProperty("status"), JsonConverter(GetType(EnumConverter))>
    Public Property Status As ShopifyOrderTransactionStatusEnum
    <JsonProperty("message")>
    Public Property Message As String
    <JsonProperty("receipt")>
    Public Property Receipt As JObject
    <JsonProperty("test")>
    Public Property Test As Boolean?
    ''' <summary>
    ''' UnknownError is passed to the converter's constructor. The initializer leaves ErrorCode at
    ''' None whenever the JSON has no error_code key.
    ''' </summary>
    <JsonProperty("error_code"), JsonConverter(GetType(EnumConverter), ShopifyOrderTransactionErrorCodeEnum.UnknownError)>
    Public Property ErrorCode As ShopifyOrderTransactionErrorCodeEnum = ShopifyOrderTransactionErrorCodeEnum.None

    ''' <summary>
    ''' Joins kind, currency and amount for display using VB string concatenation.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Kind & ": " & Currency & " " & Amount
    End Function

End Class
End Namespace
