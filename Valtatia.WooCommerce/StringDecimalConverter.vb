' Lets Json.NET read decimal amounts sent as JSON integers, floats or numeric strings, and writes
' them back as invariant-culture strings. Classes opt in through a JsonConverter attribute on each
' property, as the fee update amounts do.
Imports Newtonsoft.Json

Public Class StringDecimalConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
        Return objectType = GetType(Decimal) Or objectType = GetType(Decimal?)
    End Function

    Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
        If TypeOf value Is Decimal Then
            ' Invariant culture keeps the dot as the decimal separator whatever the thread culture
            ' is, so 12.5D is written as the JSON string "12.5".
            writer.WriteValue(CType(value, Decimal).ToString(System.Globalization.CultureInfo.InvariantCulture))
        ElseIf TypeOf value Is Decimal? Then
            If CType(value, Decimal?).HasValue Then
                writer.WriteValue(CType(value, Decimal?).Value.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        End If
    End Sub

    Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
        Dim hourMinute As Decimal = Nothing

        If reader.TokenType = JsonToken.Integer Then
            Return Convert.ToDecimal(reader.Value)
        ElseIf reader.TokenType = JsonToken.String AndAlso Decimal.TryParse(CStr(reader.Value), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, hourMinute) Then
            Return hourMinute
        ElseIf reader.TokenType = JsonToken.Float Then
            'allow conversion from float as the result of other JSON processing
            Return Convert.ToDecimal(reader.Value)
        End If

        ' Null tokens, strings that do not parse and any other token type fall through and return
        ' existingValue unchanged.
        Return existingValue
    End Function

End Class
