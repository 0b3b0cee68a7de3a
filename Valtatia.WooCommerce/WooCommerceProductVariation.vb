' Holds one variation of a WooCommerce product in JSON, with its own attributes, image and meta
' data. New variations start with status publish and purchasable True, so those values are sent
' unless changed. MetaDataValue gives keyed access to the meta list under the same rules as on the
' product. A private DebuggerDisplay string summarizes the ID, description and price in the
' debugger.
Imports System.ComponentModel
Imports Newtonsoft.Json

<System.Diagnostics.DebuggerDisplay("{DebuggerDisplay,nq}")>
Public Class WooCommerceProductVariation

    Public Sub New()

        MyBase.New()

        ' Attributes and MetaData are read-only, so their lists must exist from construction.
        _Attributes = New List(Of WooCommerceProductVariationAttribute)
        _MetaData = New List(Of WooCommerceProductMetaData)

    End Sub

#Region " Properties "

    <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ID As Integer?

    <JsonProperty("parent_id", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ParentID As Integer

    <JsonProperty("sku")>
    Public Property Code As String

    <JsonProperty("description")>
    Public Property Description As String

    ''' <summary>
    ''' Unlike the product's RegularPrice, this one is non-nullable, so an unset value reads 0.
    ''' </summary>
    <JsonProperty("regular_price")>
    <JsonConverter(GetType(StringDecimalConverter))>
    Public Property RegularPrice As Decimal

    <JsonProperty("weight")>
    <JsonConverter(GetType(StringDecimalConverter))>
    Public Property Weight As Decimal?

    <JsonProperty("status")>
    Public Property Status As String = "publish"

    <JsonProperty("purchasable")>
    Public Property Purchasable As Boolean = True

    <JsonProperty("image")>
    Public Property Image As WooCommerceProductVariationImage

    <JsonProperty("attributes")>
    Public ReadOnly Property Attributes As List(Of WooCommerceProductVariationAttribute)

    <JsonProperty("meta_data")>
    <TypeConverter(GetType(ExpandableTypeConverter))>
    Public ReadOnly Property MetaData As List(Of WooCommerceProductMetaData)

    <JsonIgnore>
    Default Public Property MetaDataValue(key As String) As Object
        Get
            For Each m In MetaData
                If m.Key = key Then
                    Return m.Value
                End If
            Next
            Return Nothing
        End Get
        Set(value As Object)
            If value Is Nothing Then
                ' Nothing removes every entry with the key; otherwise all matching entries are
                ' overwritten, and a new one is added only when none matched.
                MetaData.RemoveAll(Function(m) m.Key = key)
            Else
                Dim _match As Boolean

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

    Private ReadOnly Property DebuggerDisplay As String
        Get
            ' A missing ID or Description shows as <NULL>, a set description is quoted, and the
            ' price uses the current culture's currency format with two decimals; for example, ID
            ' 7 with no description and price 3 gives 7: <NULL> @ $3.00 under en-US.
            Return String.Format("{0}: {1} @ {2:c2}", If(ID?.ToString(), "<NULL>"), If(Description Is Nothing, "<NULL>", """" & Description & """"), RegularPrice)
        End Get
    End Property

#End Region

End Class
