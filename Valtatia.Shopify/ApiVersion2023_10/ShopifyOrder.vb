' Describes an order, its customer and its contact addresses as Newtonsoft-mapped types keyed by
' snake_case JSON names. Scalars and nested objects are set on deserialization, while the three
' lists are created with the order and filled in place. Subtotals, shipping totals and the
' tax-exclusive total are computed on demand from those lists and fields, and they are excluded
' from JSON.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace ApiVersion2023_10
Public Class ShopifyOrder

	''' <summary>
	''' Internal unique identifier for the specific order.
	''' </summary>
	<JsonProperty("id")>
  Public Property ID As Long

	''' <summary>
	''' Unique numerical identifier for the order.
	''' </summary>
	<JsonProperty("order_number")>
	Public Property OrderNumber As Integer

	''' <summary>
	''' String containing the alphanumerical identifier defined by the shop owner. Allowed length 255.
	''' </summary>
	<JsonProperty("po_number")>
  Public Property PONumber As String

	''' <summary>
	''' The customer's email address.
	''' </summary>
	<JsonProperty("email")>
  Public Property Email As String

	<JsonProperty("created_at")>
  Public Property CreatedAt As Date

	''' <summary>
	''' Whether the order is a test.
	''' </summary>
	<JsonProperty("test")>
  Public Property Test As Boolean

	''' <summary>
	''' Recomputed on each read by summing LinePriceInc across LineItems, so an order with no lines
	''' reports 0. The Ex and Tax subtotals below follow the same pattern with their own line
	''' fields.
	''' </summary>
	<JsonIgnore()>
  Public ReadOnly Property SubtotalPriceInc As Decimal
		Get
			Return Me.LineItems.Sum(Function(li) li.LinePriceInc)
		End Get
	End Property

	<JsonIgnore()>
  Public ReadOnly Property SubtotalPriceEx As Decimal
		Get
			Return Me.LineItems.Sum(Function(li) li.LinePriceEx)
		End Get
	End Property

	<JsonIgnore()>
  Public ReadOnly Property SubtotalPriceTax As Decimal
		Get
			Return Me.LineItems.Sum(Function(li) li.LinePriceTax)
		End Get
	End Property

	''' <summary>
	''' Derived rather than read from JSON as total_price minus total_tax, e.g. 110.00 - 10.00 gives
	''' 100.00, so it is only meaningful once both fields are populated.
	''' </summary>
	<JsonIgnore()>
  Public ReadOnly Property TotalPriceEx As Decimal
		Get
			Return Me.TotalPriceInc - Me.TotalTax
		End Get
	End Property

	''' <summary>
	''' Holds the raw total_price, and the Inc suffix reflects how TotalPriceEx treats it as
	''' including TotalTax.
	''' </summary>
	<JsonProperty("total_price")>
  Public Property TotalPriceInc As Decimal

	<JsonProperty("total_tax")>
  Public Property TotalTax As Decimal

	<JsonProperty("currency")>
  Public Property Currency As String

	''' <summary>
	''' Both status fields use Utilities.EnumConverter for the JSON text to enum mapping, so enum
	''' members must stay consistent with it.
	''' </summary>
	<JsonProperty("financial_status")>
	<JsonConverter(GetType(Utilities.EnumConverter))>
  Public Property FinancialStatus As ShopifyOrderFinancialStatusEnum

	<JsonProperty("fulfillment_status")>
	<JsonConverter(GetType(Utilities.EnumConverter))>
  Public Property FulfillmentStatus As ShopifyOrderFulfillmentStatusEnum

	''' <summary>
	''' The property name differs from the JSON key buyer_accepts_marketing, and the attribute alone
	''' decides the mapping.
	''' </summary>
	<JsonProperty("buyer_accepts_marketing")>
  Public Property MarketingAllowed As Boolean

	<JsonProperty("tags")>
  Public Property Tags As String

	<JsonProperty("note")>
  Public Property Notes As String

	''' <summary>
	''' This and the other price sets are separate objects, unlinked to the Decimal totals above,
	''' and can be Nothing when the JSON omits them.
	''' </summary>
	<JsonProperty("total_line_items_price_set")>
	<TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property TotalLineItemsPriceSet As ShopifyOrderPriceSet

	<JsonProperty("total_discounts_set")>
	<TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property TotalDiscountsSet As ShopifyOrderPriceSet

	<JsonProperty("total_shipping_price_set")>
	<TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property TotalShippingPriceSet As ShopifyOrderPriceSet

	<JsonProperty("subtotal_price_set")>
	<TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property SubtotalPriceSet As ShopifyOrderPriceSet

	<JsonProperty("total_price_set")>
	<TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property TotalPriceSet As ShopifyOrderPriceSet

	<JsonProperty("total_tax_set")>
	<TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property TotalTaxSet As ShopifyOrderPriceSet

	''' <summary>
	''' Read-only but pre-created, so Newtonsoft fills the existing list rather than replacing it.
	''' It is never Nothing, and a missing line_items field leaves it empty.
	''' </summary>
	<JsonProperty("line_items")>
  Public ReadOnly Property LineItems As New List(Of ShopifyOrderLineItem)

	<JsonProperty("customer")>
	<TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property Customer As ShopifyOrderCustomer

	<JsonProperty("shipping_address")>
	<TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property ShippingAddress As ShopifyOrderContact

  <JsonProperty("billing_address")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property BillingAddress As ShopifyOrderContact

  <JsonProperty("shipping_lines")>
  Public ReadOnly Property ShippingLines As New List(Of ShopifyOrderShippingLine)

	<JsonProperty("tax_lines")>
  Public ReadOnly Property TaxLines As New List(Of ShopifyOrderTaxLine)

	''' <summary>
	''' Sums each shipping line's DiscountedPriceInc, e.g. lines of 5.00 and 7.50 give 12.50, and an
	''' empty list gives 0. The Ex and Tax totals mirror this with their own fields.
	''' </summary>
	<JsonIgnore()>
  Public ReadOnly Property ShippingTotalInc As Decimal
		Get
			Return Me.ShippingLines.Select(Function(soslLine) soslLine.DiscountedPriceInc).Sum()
		End Get
	End Property

	<JsonIgnore()>
  Public ReadOnly Property ShippingTotalEx As Decimal
		Get
			Return Me.ShippingLines.Select(Function(soslLine) soslLine.DiscountedPriceEx).Sum()
		End Get
	End Property

	<JsonIgnore()>
  Public ReadOnly Property ShippingTotalTax As Decimal
		Get
			Return Me.ShippingLines.Select(Function(soslLine) soslLine.DiscountedPriceTax).Sum()
		End Get
	End Property

End Class

''' <summary>
''' The customer nested in the order, whose DefaultAddress reuses the same contact type as the
''' shipping and billing addresses.
''' </summary>
Public Class ShopifyOrderCustomer
  <JsonProperty("id")>
  Public Property ID As Long
  <JsonProperty("email")>
  Public Property EMail As String
  <JsonProperty("first_name")>
  Public Property FirstName As String
  <JsonProperty("last_name")>
  Public Property LastName As String
  <JsonProperty("phone")>
  Public Property Phone As String
  <JsonProperty("default_address")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public Property DefaultAddress As ShopifyOrderContact

End Class

Public Class ShopifyOrderContact
	<JsonProperty("name")>
  Public Property Name As String

	<JsonProperty("first_name")>
  Public Property FirstName As String

	<JsonProperty("last_name")>
  Public Property LastName As String

	<JsonProperty("company")>
  Public Property Company As String

	<JsonProperty("address1")>
  Public Property Address1 As String

	<JsonProperty("address2")>
  Public Property Address2 As String

	<JsonProperty("city")>
  Public Property City As String

	''' <summary>
	''' The JSON keys province and zip land in State and PostCode, so code using those names must
	''' follow these keys.
	''' </summary>
	<JsonProperty("province")>
  Public Property State As String

  <JsonProperty("zip")>
  Public Property PostCode As String

  <JsonProperty("country")>
  Public Property Country As String

  <JsonProperty("phone")>
  Public Property Phone As String

  ''' <summary>
  ''' Shows only Name, which is Nothing when the JSON omits it.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Me.Name
  End Function

End Class
End Namespace
