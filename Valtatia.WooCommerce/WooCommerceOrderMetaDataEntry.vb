' Holds one key/value pair from an order's meta_data list, the pairs that the order's default
' indexer reads and edits.
Imports Newtonsoft.Json

<DebuggerDisplay("{ID}: {Key}")>
Public Class WooCommerceOrderMetaDataEntry
    Public Sub New()
    End Sub

    Public Sub New(key As String, value As Object)
        Me.Key = key
        Me.Value = value
    End Sub


    ''' <summary>
    ''' Nullable and skipped when null, so entries created with only a key and a value are
    ''' serialized without an id.
    ''' </summary>
    <JsonProperty("id", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ID As Integer?

    <JsonProperty("key")>
    Public Property Key As String

    <JsonProperty("value")>
    <JsonConverter(GetType(MetaDataValueConverter))>
    Public Property Value As Object

    Public Overrides Function ToString() As String
        ' A null Value shows as "<null>", so an entry with no value prints its key followed by " =
        ' <null>".
        Return Key & " = " & If(Value, "<null>")
    End Function

End Class
