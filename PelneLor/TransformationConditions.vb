' Designer support for editing and displaying list properties: a collection editor for string
' lists, and two type converters that show a list as a count summary. Values that are not the
' expected list type fall through to the base TypeConverter.
Imports System.ComponentModel
Public Class StringListEditor
    Inherits System.ComponentModel.Design.CollectionEditor

    Public Sub New()
        MyBase.New(GetType(List(Of String)))
    End Sub

    ''' <summary>
    ''' New entries added through the editor start as an empty string instead of being built from
    ''' itemType.
    ''' </summary>
    Protected Overrides Function CreateInstance(ByVal itemType As Type) As Object
        Return String.Empty
    End Function
End Class

Public Class ProductFilterListTypeConverter
    Inherits TypeConverter
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext,
        ByVal culture As System.Globalization.CultureInfo,
        ByVal value As Object,
        ByVal destinationType As Type) As Object
        Dim lst As List(Of ProductFilter) = TryCast(value, List(Of ProductFilter))


        If Not lst Is Nothing Then
            ' Only a count of exactly one takes the singular, so 1 gives "1 filter" while 0 or 3
            ' give "0 filters" and "3 filters".
            Return If(lst.Count = 1, lst.Count & " filter", lst.Count & " filters")
        End If

        ' Nothing or any other type reaches the standard conversion.
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class

Public Class StringListTypeConverter
    Inherits TypeConverter
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext,
        ByVal culture As System.Globalization.CultureInfo,
        ByVal value As Object,
        ByVal destinationType As Type) As Object
        Dim lst As List(Of String) = TryCast(value, List(Of String))


        If Not lst Is Nothing Then
            ' Same wording rule as the filter converter: 1 gives "1 value", 4 gives "4 values".
            Return If(lst.Count = 1, lst.Count & " value", lst.Count & " values")
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
