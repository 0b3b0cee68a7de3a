''' <summary>
''' Carries a product as the client sees it: identity, catalogue text, three price amounts, two
''' flags, an image address, an EAN number and lists of barcodes and units of measure. Its setters
''' raise OnPropertyChanged only when Object.Equals reports a new value, but none of them sets
''' IsDirty, so changes are announced without marking the object dirty. Every string setter except
''' ImageUrl replaces Nothing with an empty string. Both lists are created with the object and
''' exposed read-only, so callers fill them in place.
''' </summary>
Public Class Client_Product
    Inherits Valtatia.SMSWebOrders.Domain.BaseDataClass

#Region " Private Class Members "

    ''' <summary>
    ''' Starts at -1 rather than 0, so a new product reports -1 until ProductID is assigned.
    ''' </summary>
    Private m_intProductID As Integer = -1
    Private m_strCategory As String = String.Empty
    Private m_strCode As String = String.Empty
    Private m_strName As String = String.Empty
    Private m_strUom As String = String.Empty
    Private m_decPriceExTax As Decimal
    Private m_decPriceTax As Decimal
    Private m_decPriceIncTax As Decimal
    Private m_blnWeightBased As Boolean
    Private m_blnTaxable As Boolean
    ''' <summary>
    ''' Has no initializer, and its setter does not coalesce. Unlike the other strings, ImageUrl can
    ''' therefore return Nothing, both on a new object and after Nothing is assigned.
    ''' </summary>
    Private m_strImageUrl As String
    ''' <summary>
    ''' Held as a Long, so leading zeros of a printed code are not kept; 0012345 is stored as 12345.
    ''' </summary>
    Private _EANBarcode As Long
    Private _Barcodes As New List(Of Client_Barcode)
    Private _UOMs As New List(Of Client_ProductUom)

#End Region

#Region " Public Properties "

    Public Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intProductID, value) Then
                m_intProductID = value
                OnPropertyChanged("ProductID")
            End If
        End Set
    End Property

    Public Property Category As String
        Get
            Return m_strCategory
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not Object.Equals(m_strCategory, value) Then
                m_strCategory = value
                OnPropertyChanged("Category")
            End If
        End Set
    End Property

    Public Property Code As String
        Get
            Return m_strCode
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not Object.Equals(m_strCode, value) Then
                m_strCode = value
                OnPropertyChanged("Code")
            End If
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_strName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not Object.Equals(m_strName, value) Then
                m_strName = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    Public Property Uom As String
        Get
            Return m_strUom
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not Object.Equals(m_strUom, value) Then
                m_strUom = value
                OnPropertyChanged("Uom")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three price amounts are stored independently: setting PriceExTax to 10 leaves PriceTax
    ''' and PriceIncTax as they were, so whoever fills the object keeps them consistent.
    ''' </summary>
    Public Property PriceExTax As Decimal
        Get
            Return m_decPriceExTax
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(m_decPriceExTax, value) Then
                m_decPriceExTax = value
                OnPropertyChanged("PriceExTax")
            End If
        End Set
    End Property

    Public Property PriceTax As Decimal
        Get
            Return m_decPriceTax
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(m_decPriceTax, value) Then
                m_decPriceTax = value
                OnPropertyChanged("PriceTax")
            End If
        End Set
    End Property

    Public Property PriceIncTax As Decimal
        Get
            Return m_decPriceIncTax
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(m_decPriceIncTax, value) Then
                m_decPriceIncTax = value
                OnPropertyChanged("PriceIncTax")
            End If
        End Set
    End Property

    Public Property WeightBased As Boolean
        Get
            Return m_blnWeightBased
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(m_blnWeightBased, value) Then
                m_blnWeightBased = value
                OnPropertyChanged("WeightBased")
            End If
        End Set
    End Property

    Public Property Taxable As Boolean
        Get
            Return m_blnTaxable
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(m_blnTaxable, value) Then
                m_blnTaxable = value
                OnPropertyChanged("Taxable")
            End If
        End Set
    End Property

    Public Property ImageUrl As String
        Get
            Return m_strImageUrl
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strImageUrl, value) Then
                m_strImageUrl = value
                OnPropertyChanged("ImageUrl")
            End If
        End Set
    End Property

    Public Property EANBarcode As Long
        Get
            Return _EANBarcode
        End Get
        Set(value As Long)
            ' Plain assignment with no equality check and no OnPropertyChanged, so bindings are
            ' not told when EANBarcode changes.
            _EANBarcode = value
        End Set
    End Property

    ''' <summary>
    ''' ReadOnly only fixes the reference. Callers add and remove Client_Barcode items on the
    ''' returned list directly, and a List raises no change notification when they do.
    ''' </summary>
    Public ReadOnly Property Barcodes As List(Of Valtatia.SMSWebOrders.API.Client_Barcode)
        Get
            Return _Barcodes
        End Get
    End Property

    ''' <summary>
    ''' As with Barcodes, the list instance is fixed for the object's life, and its
    ''' Client_ProductUom contents are edited in place without notification.
    ''' </summary>
    Public ReadOnly Property UOMs As List(Of Valtatia.SMSWebOrders.API.Client_ProductUom)
        Get
            Return _UOMs
        End Get
    End Property

#End Region

End Class
