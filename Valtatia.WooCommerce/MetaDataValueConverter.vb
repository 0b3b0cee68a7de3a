Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads a meta data value as a String when it is a plain value, and as the JSON token when it is
''' an object or an array; writes either back as it came.
''' </summary>
Public Class MetaDataValueConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
        Return objectType = GetType(Object)
    End Function

    Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
        If TypeOf value Is JToken Then
            CType(value, JToken).WriteTo(writer)
        Else
            serializer.Serialize(writer, value)
        End If
    End Sub

    Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
        Dim token As JToken = JToken.Load(reader)

        Select Case token.Type
            Case JTokenType.Null, JTokenType.Undefined
                Return Nothing
            Case JTokenType.Object, JTokenType.Array
                Return token
            Case JTokenType.String
                Return token.Value(Of String)()
            Case Else
                Return token.ToString(Formatting.None)
        End Select
    End Function

End Class
