' Holds a WooCommerce product as it is exchanged in JSON through Newtonsoft.Json. It maps the REST
' field names onto properties and nests images, attributes, meta data, categories, variation IDs
' and tags as lists of companion types. The constructor creates every list up front because those
' properties are read-only. Two indexed properties are shortcuts over those lists: MetaDataValue
' reads, replaces or removes meta entries by key, and HasTag tests, adds or removes tags by name.
' Both are marked JsonIgnore, so neither appears in the JSON.
Imports System.ComponentModel
Imports Newtonsoft.Json

<System.Diagnostics.DebuggerDisplay("{ID}: {Name}")>
Public Class WooCommerceProduct

    Public Sub New()

        MyBase.New()

        ' The read-only list properties have no setter, so their backing fields must be filled
        ' here; a new product therefore never exposes a Nothing list.
        _Images = New List(Of WooCommerceProductImage)
        _Attributes = New List(Of WooCommerceProductAttribute)
        _MetaData = New List(Of WooCommerceProductMetaData)
        _Categories = New List(Of WooCommerceProductCategory)
        _VariationIDs = New List(Of Integer)
        _Tags = New List(Of WooCommerceProductTag)

    End Sub

#Region " Properties "

    <JsonProperty("id")>
    Public Property ID As Integer

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("type")>
    Public Property Type As String

    <JsonProperty("status")>
    Public Property Status As String

    <JsonProperty("description")>
    Public Property Description As String

    <JsonProperty("short_description")>
    Public Property ShortDescription As String

    <JsonProperty("sku")>
    Public Property Code As String

    ''' <summary>
    ''' Price is a plain Decimal and reads 0 when unset, whereas RegularPrice and Weight below are
    ''' nullable and can stay Nothing.
    ''' </summary>
    <JsonProperty("price")>
    <JsonConverter(GetType(StringDecimalConverter))>
    Public Property Price As Decimal

    <JsonProperty("regular_price")>
    <JsonConverter(GetType(StringDecimalConverter))>
    Public Property RegularPrice As Decimal?

    <JsonProperty("tax_status")>
    Public Property TaxStatus As String

    <JsonProperty("tax_class")>
    Public Property TaxClass As String

    <JsonProperty("weight")>
    <JsonConverter(GetType(StringDecimalConverter))>
    Public Property Weight As Decimal?

    <JsonProperty("images")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public ReadOnly Property Images As List(Of WooCommerceProductImage)

    <JsonProperty("attributes")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public ReadOnly Property Attributes As List(Of WooCommerceProductAttribute)

    <JsonProperty("meta_data")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public ReadOnly Property MetaData As List(Of WooCommerceProductMetaData)

    <JsonProperty("categories")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public ReadOnly Property Categories As List(Of WooCommerceProductCategory)

    <JsonProperty("variations")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public ReadOnly Property VariationIDs As List(Of Integer)

    <JsonProperty("tags")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public ReadOnly Property Tags As List(Of WooCommerceProductTag)

    <JsonIgnore>
    Default Public Property MetaDataValue(key As String) As Object
        Get
            ' Returns the value of the first entry whose key matches; a missing key gives Nothing,
            ' the same value the setter treats as a removal.
            For Each m In MetaData
                If m.Key = key Then
                    Return m.Value
                End If
            Next
            Return Nothing
        End Get
        Set(value As Object)
            If value Is Nothing Then
                ' Assigning Nothing deletes every entry with that key rather than storing a null
                ' value.
                MetaData.RemoveAll(Function(m) m.Key = key)
            Else
                Dim _match As Boolean

                ' Every matching entry is overwritten, not only the first, so duplicate keys end
                ' up with the same value; a new entry is added only when none matched.
                For Each m In MetaData
                    If m.Key = key Then
                        m.Value = value
                        _match = True
                    End If
                Next

                If Not _match Then
                    MetaData.Add(New WooCommerceProductMetaData(key, value))
                End If
            End If
        End Set
    End Property

    <JsonIgnore>
    Public Property HasTag(name As String) As Boolean
        Get
            Return Tags.Any(Function(t) t.Name = name)
        End Get
        Set(value As Boolean)

            If value Then
                ' Checking first keeps this setter from adding a second tag with the same name,
                ' while clearing removes all tags with that name.
                If Not HasTag(name) Then
                    Tags.Add(New WooCommerceProductTag(name, name))
                End If
            Else
                Tags.RemoveAll(Function(t) t.Name = name)
            End If

        End Set
    End Property

#End Region

End Class
