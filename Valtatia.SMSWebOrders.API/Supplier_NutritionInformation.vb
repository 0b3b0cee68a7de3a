''' <summary>
''' A plain container of nutrition values as Decimals and descriptive text as Strings. It has no
''' BaseDataClass base, so there are no change events or dirty tracking, and unset strings are
''' Nothing.
''' </summary>
Public Class Supplier_NutritionInformation

    Public Property Serves As Decimal
    Public Property Size As Decimal
    Public Property Energy As Decimal
    Public Property Protein As Decimal
    Public Property Fat As Decimal
    Public Property CarbTotal As Decimal
    Public Property Sugar As Decimal
    Public Property Sodium As Decimal
    Public Property Potassium As Decimal
    Public Property FatTotal As Decimal

    Public Property Ingredients As String
    Public Property Allergens As String
    Public Property CountryOfOrigin As String
    Public Property CountryOfOriginPercentAustralian As String

End Class
