' Holds one order line: product, quantity, unit of measure, per-item and line-total prices, flags
' and notes, with a change notification for each property. Most setters hand the backing field,
' the new value and the property name to the inherited SetValue. The six price and line-total
' setters instead compare with Object.Equals and call OnPropertyChanged themselves, without
' assigning IsDirty. Line totals are stored as given; nothing here multiplies Quantity by a price
' or applies UnitOfMeasureMultiplier. A Supplier_Order holds these lines in its OrderItems
' collection.
Imports Newtonsoft.Json

Public Class Supplier_OrderItem
    Inherits BaseDataClass

#Region " Private Fields "

    Private m_intProductID As Integer
    Private m_decQuantity As Decimal
    ''' <summary>
    ''' Text fields start empty, and their setters coalesce Nothing with If(value, String.Empty), so
    ''' UnitOfMeasure, Notes and PriceOverrideReason never return Nothing.
    ''' </summary>
    Private m_strUnitOfMeasure As String = String.Empty
    Private m_decPriceItemExTax As Decimal
    Private m_decPriceItemTax As Decimal
    Private m_decPriceItemIncTax As Decimal
    Private m_decLineTotalExTax As Decimal
    Private m_decLineTotalTax As Decimal
    Private m_decLineTotalIncTax As Decimal
    Private m_blnTaxable As Boolean
    Private m_blnWeightBased As Boolean
    Private m_strNotes As String = String.Empty
    ''' <summary>
    ''' Starts at 1D rather than the Decimal default of 0. The setter accepts any value, including 0
    ''' or a negative number.
    ''' </summary>
    Private m_decUnitOfMeasureMultiplier As Decimal = 1D
    Private m_strPriceOverrideReason As String = String.Empty
    ''' <summary>
    ''' Backs SortOrder despite the plural field name.
    ''' </summary>
    Private m_intSortOrders As Integer

#End Region

#Region " Public Properties "

    Public Property ProductID() As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(m_intProductID, value, "ProductID")
        End Set
    End Property

    Public Property Quantity() As Decimal
        Get
            Return m_decQuantity
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decQuantity, value, "Quantity")
        End Set
    End Property

    Public Property UnitOfMeasure() As String
        Get
            Return m_strUnitOfMeasure
        End Get
        Set(ByVal value As String)
            ' If(value, String.Empty) replaces Nothing before SetValue sees it, so assigning
            ' Nothing to an empty UnitOfMeasure compares an empty string with an empty string.
            Me.SetValue(m_strUnitOfMeasure, If(value, String.Empty), "UnitOfMeasure")
        End Set
    End Property

    Public Property PriceItemExTax() As Decimal
        Get
            Return m_decPriceItemExTax
        End Get
        Set(ByVal value As Decimal)
            ' Here the comparison, store and notification are written out inline, and IsDirty is
            ' not assigned, unlike the setters of Supplier_Order. Decimal equality ignores scale,
            ' so 2.50 replacing 2.5 raises nothing.
            If Not [Object].Equals(m_decPriceItemExTax, value) Then
                m_decPriceItemExTax = value
                OnPropertyChanged("PriceItemExTax")
            End If
        End Set
    End Property

    Public Property PriceItemTax() As Decimal
        Get
            Return m_decPriceItemTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decPriceItemTax, value) Then
                m_decPriceItemTax = value
                OnPropertyChanged("PriceItemTax")
            End If
        End Set
    End Property

    Public Property PriceItemIncTax() As Decimal
        Get
            Return m_decPriceItemIncTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decPriceItemIncTax, value) Then
                m_decPriceItemIncTax = value
                OnPropertyChanged("PriceItemIncTax")
            End If
        End Set
    End Property

    Public Property LineTotalExTax() As Decimal
        Get
            Return m_decLineTotalExTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decLineTotalExTax, value) Then
                m_decLineTotalExTax = value
                OnPropertyChanged("LineTotalExTax")
            End If
        End Set
    End Property

    Public Property LineTotalTax() As Decimal
        Get
            Return m_decLineTotalTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decLineTotalTax, value) Then
                m_decLineTotalTax = value
                OnPropertyChanged("LineTotalTax")
            End If
        End Set
    End Property

    Public Property LineTotalIncTax() As Decimal
        Get
            Return m_decLineTotalIncTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decLineTotalIncTax, value) Then
                m_decLineTotalIncTax = value
                OnPropertyChanged("LineTotalIncTax")
            End If
        End Set
    End Property

    Public Property Taxable() As Boolean
        Get
            Return m_blnTaxable
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(m_blnTaxable, value, "Taxable")
        End Set
    End Property

    Public Property WeightBased() As Boolean
        Get
            Return m_blnWeightBased
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(m_blnWeightBased, value, "WeightBased")
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_strNotes
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strNotes, If(value, String.Empty), "Notes")
        End Set
    End Property

    Public Property UnitOfMeasureMultiplier() As Decimal
        Get
            Return m_decUnitOfMeasureMultiplier
        End Get
        Set(ByVal value As Decimal)
            Me.SetValue(m_decUnitOfMeasureMultiplier, value, "UnitOfMeasureMultiplier")
        End Set
    End Property

    Public Property PriceOverrideReason() As String
        Get
            Return m_strPriceOverrideReason
        End Get
        Set(ByVal value As String)
            Me.SetValue(m_strPriceOverrideReason, If(value, String.Empty), "PriceOverrideReason")
        End Set
    End Property

    Public Property SortOrder() As Integer
        Get
            Return m_intSortOrders
        End Get
        Set(ByVal value As Integer)
            ' SortOrder is a plain integer; nothing here keeps sort orders unique or contiguous
            ' across the lines of an order.
            Me.SetValue(m_intSortOrders, value, "SortOrder")
        End Set
    End Property

#End Region

End Class
