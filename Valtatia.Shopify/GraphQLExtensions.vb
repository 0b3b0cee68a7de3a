' Converts a JObject to an ExpandoObject for late-bound member access, giving Nothing when the
' token is not an Object.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq

Module GraphQLExtensions

    <Extension()>
    Public Function AsContextedEntity(jEntity As JObject) As System.Dynamic.ExpandoObject
        Return If(jEntity.Type <> JTokenType.Object, Nothing, jEntity.ToObject(Of System.Dynamic.ExpandoObject))
    End Function

End Module
