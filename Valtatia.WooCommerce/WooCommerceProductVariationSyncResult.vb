' Collects the variations listed under the JSON keys create, update and delete. Each list starts
' empty, so a missing key leaves an empty list rather than Nothing.
Imports Newtonsoft.Json

Public Class WooCommerceProductVariationSyncResult
    ''' <summary>
    ''' With no setter, Newtonsoft.Json adds deserialized items into the existing list instead of
    ''' replacing it.
    ''' </summary>
    <JsonProperty("create")> _
    Public ReadOnly Property Created() As List(Of WooCommerceProductVariation)
        Get
            Return _Created
        End Get
    End Property
    Private _Created As New List(Of WooCommerceProductVariation)

    <JsonProperty("update")> _
    Public ReadOnly Property Updated() As List(Of WooCommerceProductVariation)
        Get
            Return _Updated
        End Get
    End Property
    Private _Updated As New List(Of WooCommerceProductVariation)

    <JsonProperty("delete")> _
    Public ReadOnly Property Deleted() As List(Of WooCommerceProductVariation)
        Get
            Return _Deleted
        End Get
    End Property
    Private _Deleted As New List(Of WooCommerceProductVariation)
End Class
