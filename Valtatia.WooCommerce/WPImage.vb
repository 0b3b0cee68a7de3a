' Maps the JSON fields id, slug, mime_type and source_url onto properties, with id renamed to
' MediaID.
Imports Newtonsoft.Json
Public Class WPImage
    <JsonProperty("id")> _
    Public Property MediaID As Integer
    <JsonProperty("slug")> _
    Public Property Slug As String
    <JsonProperty("mime_type")> _
    Public Property MimeType As String
    <JsonProperty("source_url")> _
    Public Property SourceUrl As String
End Class
