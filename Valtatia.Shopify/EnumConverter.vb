Imports System.Reflection
Imports Newtonsoft.Json

''' <summary>
''' Reads and writes enum members as their JsonEnumValue text, else their lower-case name. JSON null
''' reads as the default member and None writes as null. Unknown text reads as the fallback given
''' to the constructor, or fails when there is none.
''' </summary>
Friend Class EnumConverter
    Inherits JsonConverter

    Private ReadOnly m_objFallback As [Enum]

    Public Sub New()
    End Sub

    Public Sub New(objFallback As [Enum])
        m_objFallback = objFallback
    End Sub

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return If(Nullable.GetUnderlyingType(objectType), objectType).IsEnum
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Dim tEnum = If(Nullable.GetUnderlyingType(objectType), objectType)

        If reader.TokenType = JsonToken.Null Then Return If(tEnum Is objectType, Activator.CreateInstance(tEnum), Nothing)

        Dim strText = Convert.ToString(reader.Value, Globalization.CultureInfo.InvariantCulture)

        For Each fiMember In tEnum.GetFields(BindingFlags.Public Or BindingFlags.Static)
            Dim jevValue = fiMember.GetCustomAttribute(Of JsonEnumValueAttribute)()
            If String.Equals(strText, jevValue?.Value, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(strText, fiMember.Name, StringComparison.OrdinalIgnoreCase) Then Return fiMember.GetValue(Nothing)
        Next

        If m_objFallback IsNot Nothing Then Return m_objFallback
        Throw New JsonSerializationException("Unknown " & tEnum.Name & " value '" & strText & "' at " & reader.Path)
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        Dim strName = [Enum].GetName(value.GetType, value)
        Dim jevValue = If(strName Is Nothing, Nothing, value.GetType.GetField(strName).GetCustomAttribute(Of JsonEnumValueAttribute)())

        If jevValue IsNot Nothing Then
            writer.WriteValue(jevValue.Value)
        ElseIf strName Is Nothing OrElse strName = "None" Then
            writer.WriteNull()
        Else
            writer.WriteValue(strName.ToLowerInvariant)
        End If
    End Sub

End Class

Namespace Utilities

    ''' <summary>
    ''' The same converter under the name some models use.
    ''' </summary>
    Friend Class EnumConverter
        Inherits Shopify.EnumConverter

        Public Sub New()
        End Sub

        Public Sub New(objFallback As [Enum])
            MyBase.New(objFallback)
        End Sub

    End Class

End Namespace
