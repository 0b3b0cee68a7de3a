' Holds one key/value meta entry from WooCommerce JSON; the value is an untyped Object so it can
' carry whatever the JSON value holds, and ID is omitted when Nothing.
Imports Newtonsoft.Json

<System.Diagnostics.DebuggerDisplay("{ID}: {Key}")>
Public Class WooCommerceProductMetaData

#Region " Constructor "

    Sub New()

        MyBase.New()

    End Sub

    Sub New(key As String, value As Object)

        MyBase.New()

        Me.Key = key
        Me.Value = value

    End Sub

#End Region

#Region " Overriden methods "

    Public Overrides Function ToString() As String

        ' A null Value prints as "<null>", so the key color with no value gives "color = <null>".
        Return Key & " = " & If(Value, "<null>")

    End Function

#End Region

#Region " Properties "

    <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ID As Integer?

    <JsonProperty("key")>
    Public Property Key As String

    <JsonProperty("value")>
    Public Property Value As Object

#End Region

End Class
