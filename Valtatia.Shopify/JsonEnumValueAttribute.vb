''' <summary>
''' Allows an enumeration property field to be serialized as the string 
''' value provided.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Friend Class JsonEnumValueAttribute
    Inherits Attribute

    Dim _Value As String
    Public ReadOnly Property Value As String
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>
    ''' Because of the Field target, this attribute goes on enumeration members, and Value is
    ''' their JSON text.
    ''' </summary>
    Public Sub New(strValue As String)
        _Value = strValue
    End Sub

End Class
