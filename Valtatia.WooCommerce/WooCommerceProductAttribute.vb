' Describes one product attribute in WooCommerce JSON, with its options held as a list of strings;
' ID and Slug are left out of the serialized JSON when they are Nothing.
Imports Newtonsoft.Json

<System.Diagnostics.DebuggerDisplay("{ID}: {Name}")>
Public Class WooCommerceProductAttribute

    Sub New()

        MyBase.New

        ' Options is read-only, so the list is created here and is never Nothing on a new
        ' instance.
        _Options = New List(Of String)

    End Sub

    <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ID As Integer?

    <JsonProperty("slug", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Slug As String

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("position")>
    Public Property Position As Integer

    <JsonProperty("visible")>
    Public Property Visible As Boolean

    <JsonProperty("variation")>
    Public Property Variation As Boolean

    <JsonProperty("options")>
    Public ReadOnly Property Options As List(Of String)

End Class
