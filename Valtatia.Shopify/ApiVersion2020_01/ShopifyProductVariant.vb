' Describes one variant of a product: its code, price, option value, weight and tax flag. Each
' property is mapped to a JSON field by its JsonProperty attribute. Several property names differ
' from their fields: Code is written as sku and Title as option1.
Imports Newtonsoft.Json

Namespace ApiVersion2020_01

    Public Class ShopifyProductVariant

        Private _Code As String
        ''' <summary>
        ''' This is a Decimal and has no default beyond zero, so a variant whose price is never set
        ''' is serialized with a price of 0.
        ''' </summary>
        Private _Price As Decimal
        Private _Title As String
        ''' <summary>
        ''' Weight is kept in two forms: whole grams here, and Weight with WeightUnt below. All
        ''' three are serialized independently, and nothing here keeps them consistent with each
        ''' other.
        ''' </summary>
        Private _WeightGrams As Integer
        Private _Weight As Decimal
        Private _WeightUnt As String
        Private _Taxable As Boolean

        <JsonProperty("sku")>
        Public Property Code As String
            Get
                Return _Code
            End Get
            Set(value As String)
                _Code = value
            End Set
        End Property

        <JsonProperty("price")>
        Public Property Price As Decimal
            Get
                Return _Price
            End Get
            Set(value As Decimal)
                _Price = value
            End Set
        End Property

        <JsonProperty("option1")>
        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
            End Set
        End Property

        <JsonProperty("grams")>
        Public Property WeightGrams As Integer
            Get
                Return _WeightGrams
            End Get
            Set(value As Integer)
                _WeightGrams = value
            End Set
        End Property

        <JsonProperty("weight")>
        Public Property Weight As Decimal
            Get
                Return _Weight
            End Get
            Set(value As Decimal)
                _Weight = value
            End Set
        End Property

        <JsonProperty("weight_unit")>
        Public Property WeightUnt As String
            Get
                Return _WeightUnt
            End Get
            Set(value As String)
                _WeightUnt = value
            End Set
        End Property

        ''' <summary>
        ''' Value-type fields such as this one are always written, so an unset variant sends taxable
        ''' as false.
        ''' </summary>
        <JsonProperty("taxable")>
        Public Property Taxable As Boolean
            Get
                Return _Taxable
            End Get
            Set(value As Boolean)
                _Taxable = value
            End Set
        End Property

        ''' <summary>
        ''' For example, Code "A1", Weight 1.5, WeightUnt "kg" and Price 9.99 give "A1: 1.5 kg @
        ''' 9.99". VB converts the decimals using the current culture, so the decimal separator can
        ''' vary.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Code & ": " & Me.Weight & " " & Me.WeightUnt & " @ " & Me.Price
        End Function

    End Class

End Namespace
