' Pairs an amount in the shop's currency with the same amount in the customer's presentment
' currency. Each entry holds a decimal amount and its currency code.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
    Public Class ShopifyOrderPriceSet

        ''' <summary>
        ''' ExpandableTypeConverter lets a property grid expand the nested entry.
        ''' </summary>
        <JsonProperty("shop_money"), TypeConverter(GetType(ExpandableTypeConverter))>
        Public Property ShopMoney As ShopifyOrderPriceSetEntry

        <JsonProperty("presentment_money"), TypeConverter(GetType(ExpandableTypeConverter))>
        Public Property PresentmentMoney As ShopifyOrderPriceSetEntry

        Public Overrides Function ToString() As String
            ' Displays only the shop currency amount.
            Return ShopMoney.ToString()
        End Function

    End Class

    Public Class ShopifyOrderPriceSetEntry

        <JsonProperty("amount")>
        Public Property Amount As Decimal

        <JsonProperty("currency_code")>
        Public Property CurrencyCode As String

        Public Overrides Function ToString() As String
            ' Renders the currency code followed by the amount, such as "USD 5".
            Return CurrencyCode & " " & Amount
        End Function

    End Class
End Namespace
