' Models one order as read from the WooCommerce REST API, mapping its snake_case JSON fields onto
' properties and deriving tax-inclusive or tax-exclusive totals from the stored pairs. Child
' collections are created empty, so Json.NET fills the existing lists and callers never replace
' them. The default indexer reads and edits the meta_data list by key.
' ToOrderLineItemUpdateWithFees turns the line and fee collections into the smaller update payload
' defined by the nested class.
Imports System.ComponentModel
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: {OrderNumber}")>
Public Class WooCommerceOrder

    <JsonProperty("id")>
    Public Property ID As Integer
    <JsonProperty("parent_id")>
    Public Property ParentID As Integer

    <JsonProperty("number")>
    Public Property OrderNumber As String

    <JsonProperty("status")>
    Public Property OrderStatus As String

    <JsonProperty("date_created_gmt")>
    Public Property CreatedUTC As DateTime
    <JsonProperty("date_modified_gmt")>
    Public Property ModifiedUTC As DateTime

    <JsonProperty("discount_total")>
    Public Property DiscountEx As Decimal

    ''' <summary>
    ''' Derived and never serialized: a discount_total of 5.00 plus a discount_tax of 1.00 gives
    ''' 6.00.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property DiscountInc As Decimal
        Get
            Return DiscountEx + DiscountTax
        End Get
    End Property

    <JsonProperty("discount_tax")>
    Public Property DiscountTax As Decimal


    <JsonProperty("shipping_total")>
    Public Property ShippingEx As Decimal
    <JsonIgnore>
    Public ReadOnly Property ShippingInc As Decimal
        Get
            Return ShippingEx + ShippingTax
        End Get
    End Property

    <JsonProperty("shipping_tax")>
    Public Property ShippingTax As Decimal

    ''' <summary>
    ''' Derived the other way from the stored pair: a total of 110.00 minus a total_tax of 10.00
    ''' gives 100.00.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property TotalEx As Decimal
        Get
            Return TotalInc - TotalTax
        End Get
    End Property

    <JsonProperty("total")>
    Public Property TotalInc As Decimal

    <JsonProperty("total_tax")>
    Public Property TotalTax As Decimal

    <JsonProperty("customer_note")>
    Public Property Notes As String


    <JsonProperty("billing")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public Property BillingAddress As WooCommerceOrderBillingAddress

    <JsonProperty("shipping")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public Property ShippingAddress As WooCommerceOrderShippingAddress

    ''' <summary>
    ''' Read-only with an initializer, so deserialization adds items to this list rather than
    ''' assigning a new one.
    ''' </summary>
    <JsonProperty("line_items")>
    Public ReadOnly Property LineItems As New List(Of WooCommerceOrderLineItem)

    <JsonProperty("shipping_lines")>
    Public ReadOnly Property ShippingLines As New List(Of WooCommerceOrderShippingLine)

    <JsonProperty("coupon_lines")>
    Public ReadOnly Property CouponLines As New List(Of WooCommerceOrderCouponLine)


    <JsonProperty("meta_data")>
    Public ReadOnly Property MetaData As New List(Of WooCommerceOrderMetaDataEntry)

    <JsonProperty("fee_lines")>
    Public ReadOnly Property FeeLines As New List(Of WooCommerceOrderExtraFeeLine)

    ''' <summary>
    ''' Default property, so order("key") works. Get returns the value of the first entry with that
    ''' key, or Nothing when no entry has it.
    ''' </summary>
    <JsonIgnore>
    Default Public Property MetaDataValue(key As String) As Object
        Get
            For Each m As WooCommerceOrderMetaDataEntry In MetaData
                If m.Key = key Then Return m.Value
            Next
            Return Nothing
        End Get
        Set(value As Object)
            ' Assigning Nothing deletes every entry with the key, so a later read returns Nothing,
            ' the same as for a key that was never set.
            If value Is Nothing Then
                MetaData.RemoveAll(Function(m) m.Key = key)
            Else
                Dim found As Boolean
                ' Every matching entry is updated, not only the first, so duplicate keys end up
                ' with the same value. A new entry is appended only when none matched.
                For Each m As WooCommerceOrderMetaDataEntry In MetaData
                    If m.Key = key Then
                        m.Value = value
                        found = True
                    End If
                Next
                If Not found Then
                    MetaData.Add(New WooCommerceOrderMetaDataEntry() With {.Key = key, .Value = value})
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the update payload by mapping each line item and each fee line in list order. No
    ''' other order fields are carried over.
    ''' </summary>
    Friend Function ToOrderLineItemUpdateWithFees() As OrderLineItemUpdate
        Dim result As New OrderLineItemUpdate()
        For Each line As WooCommerceOrderLineItem In LineItems
            result.LineItems.Add(line.ToLineItemUpdate())
        Next
        For Each fee As WooCommerceOrderExtraFeeLine In FeeLines
            result.FeeLines.Add(fee.ToFeeLineUpdate())
        Next
        Return result
    End Function

    ''' <summary>
    ''' Serializes under the same line_items and fee_lines keys as the order itself, but holds only
    ''' the reduced update forms.
    ''' </summary>
    Friend Class OrderLineItemUpdate
        <JsonProperty("line_items")>
        Public ReadOnly Property LineItems As New List(Of WooCommerceOrderLineItem.LineItemUpdate)

        <JsonProperty("fee_lines")>
        Public ReadOnly Property FeeLines As New List(Of WooCommerceOrderExtraFeeLine.FeeLineUpdate)

    End Class

End Class
