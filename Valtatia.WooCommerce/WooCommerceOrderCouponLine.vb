' Holds one coupon applied to an order, with its pre-tax discount and its discount tax as sent.
' Their sum is exposed as DiscountInc, so 4.00 plus 0.80 gives 4.80.
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: {CouponCode}")>
Public Class WooCommerceOrderCouponLine

    <JsonProperty("id")>
    Public Property ID As Integer

    <JsonProperty("code")>
    Public Property CouponCode As String

    <JsonIgnore>
    Public ReadOnly Property DiscountInc As Decimal
        Get
            Return DiscountEx + DiscountTax
        End Get
    End Property

    <JsonProperty("discount")>
    Public Property DiscountEx As Decimal

    <JsonProperty("discount_tax")>
    Public Property DiscountTax As Decimal

End Class
