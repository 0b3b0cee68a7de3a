' Represents one product as a JSON object, with each property written and read under the field
' name in its JsonProperty attribute by Newtonsoft.Json. A product owns two child collections:
' variants of type ShopifyProductVariant and images of type ShopifyProductImage. Both lists are
' created in the constructor and have no setter, so callers add items to the existing lists rather
' than replacing them. Images are left out of the serialized JSON when the list is empty, while
' variants are always written.
Imports Newtonsoft.Json, System.Collections.Generic

Namespace ApiVersion2020_01

    'Product management
    Public Class ShopifyProduct

        Private _ID As Long
        Private _Title As String
        Private _BodyHtml As String
        Private _Vendor As String
        Private _Category As String
        Private _Tags As String
        Private _Variants As List(Of ShopifyProductVariant)
        Private _Images As List(Of ShopifyProductImage)

        ''' <summary>
        ''' Creating both lists here means Variants and Images are never Nothing on a new instance.
        ''' Because neither property has a setter, deserialization must fill these existing lists.
        ''' </summary>
        Public Sub New()
            _Variants = New List(Of ShopifyProductVariant)
            _Images = New List(Of ShopifyProductImage)
        End Sub

        <JsonProperty("id")>
        Public Property ID As Long
            Get
                Return _ID
            End Get
            Set(value As Long)
                _ID = value
            End Set
        End Property

        <JsonProperty("title")>
        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
            End Set
        End Property

        <JsonProperty("body_html")>
        Public Property BodyHtml As String
            Get
                Return _BodyHtml
            End Get
            Set(value As String)
                _BodyHtml = value
            End Set
        End Property

        <JsonProperty("vendor")>
        Public Property Vendor As String
            Get
                Return _Vendor
            End Get
            Set(value As String)
                _Vendor = value
            End Set
        End Property

        ''' <summary>
        ''' The property name differs from its JSON field, so any code that reads the raw JSON must
        ''' look for product_type.
        ''' </summary>
        <JsonProperty("product_type")>
        Public Property Category As String
            Get
                Return _Category
            End Get
            Set(value As String)
                _Category = value
            End Set
        End Property

        <JsonProperty("tags")>
        Public Property Tags As String
            Get
                Return _Tags
            End Get
            Set(value As String)
                _Tags = value
            End Set
        End Property


        ''' <summary>
        ''' This property is always serialized, so a product with no variants is written with an
        ''' empty array.
        ''' </summary>
        <JsonProperty("variants")>
        Public ReadOnly Property Variants As List(Of ShopifyProductVariant)
            Get
                Return _Variants
            End Get
        End Property

        <JsonProperty("images")>
        Public ReadOnly Property Images As List(Of ShopifyProductImage)
            Get
                Return _Images
            End Get
        End Property

        ''' <summary>
        ''' Json.NET finds this method by its ShouldSerialize prefix plus property name and calls it
        ''' before writing Images. When it returns False, the images key is left out completely
        ''' rather than written as an empty array.
        ''' </summary>
        Public Function ShouldSerializeImages() As Boolean
            Return Me.Images IsNot Nothing AndAlso Me.Images.Count > 0
        End Function

        ''' <summary>
        ''' For example, Title "Mug" with two variants gives "Mug (2 variants)". A Title of Nothing
        ''' concatenates as empty text, giving " (2 variants)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Title & " (" & Me.Variants.Count & " variants)"
        End Function

    End Class

End Namespace
