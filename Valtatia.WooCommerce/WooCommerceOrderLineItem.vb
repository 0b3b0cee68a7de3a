' Maps one WooCommerce order line item to and from JSON through Newtonsoft attributes. The
' inclusive totals before and after discounts are computed from the deserialized ex-tax and tax
' amounts. Meta data entries can be looked up by key. ToLineItemUpdate copies a few fields into
' the nested LineItemUpdate type, which serializes only the id, the ex-tax total and the quantity.
Imports System.ComponentModel
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: {Quantity} x {Name}")>
Public Class WooCommerceOrderLineItem

  #Region " Properties (WordPress) "

  <JsonProperty("id")>
  Public Property ID As Integer

  <JsonProperty("name")>
  Public Property Name As String

  <JsonProperty("product_id")>
  Public Property ProductID As Integer

  <JsonProperty("sku")>
  Public Property Code As String

  <JsonProperty("variation_id")>
  Public Property VariationID As Integer

  <JsonProperty("quantity")>
  Public Property Quantity As Decimal

  <JsonProperty("tax_class")>
  Public Property TaxClassSlug As String

  <JsonProperty("bundled_items")>
  Public Property BundledOrderLineItemIDs As Integer()

  <JsonProperty("bundled_by")>
  Public Property BundledByOrderLineItemID As Integer?

  <JsonIgnore>
  Public ReadOnly Property LineTotalIncBeforeDiscounts As Decimal
    Get
      ' Not serialized, so it is always derived from subtotal plus subtotal_tax; for example 20.00
      ' + 4.00 gives 24.00.
      Return Me.LineTotalExBeforeDiscounts + Me.LineTotalTaxBeforeDiscounts
    End Get
  End Property

  <JsonProperty("price")>
  Public Property PricePerUnitEx As Decimal

  <JsonProperty("subtotal")>
  Public Property LineTotalExBeforeDiscounts As Decimal

  <JsonProperty("subtotal_tax")>
  Public Property LineTotalTaxBeforeDiscounts As Decimal

  <JsonIgnore>
  Public ReadOnly Property LineTotalInc As Decimal
    Get
      ' This is the same sum taken after discounts, total plus total_tax; for example 18.00 + 3.60
      ' gives 21.60.
      Return Me.LineTotalEx + Me.LineTotalTax
    End Get
  End Property

  <JsonProperty("total")>
  Public Property LineTotalEx As Decimal

  <JsonProperty("total_tax")>
  Public Property LineTotalTax As Decimal

  #Region " Meta Data "

  <JsonProperty("meta_data")>
  <TypeConverter(GetType(ExpandableTypeConverter))>
  Public ReadOnly Property MetaData As New List(Of WooCommerceOrderLineItemMetaData)

  <JsonIgnore>
  Default Public ReadOnly Property MetaDataValue(key As String) As Object
    Get
      ' Default property, so item("key") works; only the first entry with a matching key counts,
      ' and a missing key gives Nothing.
      Return Me.MetaData.FirstOrDefault(Function(m) m.Key = key)?.Value
    End Get
  End Property

  Public ReadOnly Property MetaDataDisplayValue(key As String) As Object
    Get
      ' This uses the same first-match lookup but returns the entry's DisplayValue, and it is
      ' Nothing when the key is absent.
      Return Me.MetaData.FirstOrDefault(Function(m) m.Key = key)?.DisplayValue
    End Get
  End Property

  #End Region

  #End Region

  #Region " Line updates "

  Friend Function ToLineItemUpdate() As LineItemUpdate
    ' Only the id, ex-tax total and quantity are carried; the tax and subtotal fields are left to
    ' be derived elsewhere.
    Return New LineItemUpdate With {
      .ID = Me.ID,
      .LineTotalEx = Me.LineTotalEx,
      .Quantity = Me.Quantity
    }
  End Function

  #End Region

  #Region " Backend "

  Friend Class LineItemUpdate

    <JsonProperty("id")>
    Public Property ID As Integer

    <JsonProperty("total")>
    <JsonConverter(GetType(StringDecimalConverter))>
    Public Property LineTotalEx As Decimal

    <JsonProperty("quantity")>
    <JsonConverter(GetType(StringDecimalConverter))>
    Public Property Quantity As Decimal

  End Class

  #End Region

End Class
