''' <summary>
''' A single order line. ProductID, Quantity, UnitOfMeasure and Notes mark the line dirty. Prices,
''' line totals, Taxable and WeightBased only raise PropertyChanged.
''' </summary>
Public Class Client_OrderItem
    Inherits BaseDataClass

#Region "Constructors"

    ''' <summary>
    ''' The field initialisers set these defaults without passing through any setter, so they raise
    ''' no PropertyChanged and set no IsDirty from this class.
    ''' </summary>
    Public Sub New()

        MyBase.New()

    End Sub

#End Region

#Region "Member Variables"

    Private m_intProductID As Integer
    Private m_decQuantity As Decimal
    ''' <summary>
    ''' Starting at String.Empty keeps the never-Nothing rule of UnitOfMeasure true before anything
    ''' is assigned.
    ''' </summary>
    Private m_strUnitOfMeasure As String = String.Empty
    Private m_strNotes As String = String.Empty
    Private m_decPriceItemExTax As Decimal
    Private m_decPriceItemTax As Decimal
    Private m_decPriceItemIncTax As Decimal
    Private m_decLineTotalExTax As Decimal
    Private m_decLineTotalTax As Decimal
    Private m_decLineTotalIncTax As Decimal
    Private m_blnTaxable As Boolean
    Private m_blnWeightBased As Boolean

#End Region

#Region "Properties"

    Public Property ProductID() As Integer
        Get
            Return m_intProductID
        End Get
        Set
            ' Object.Equals compares the boxed values, so assigning the current ProductID again,
            ' for example 5 over 5, returns with no event and IsDirty left as it was.
            If Object.Equals(m_intProductID, Value) = False Then
                m_intProductID = Value
                ' The event is raised before IsDirty is set, so a handler that OnPropertyChanged
                ' calls synchronously still sees the earlier IsDirty value.
                OnPropertyChanged("ProductID")
                ' This class only ever sets IsDirty to True; nothing here clears it, so the flag
                ' stays set after a change is reversed.
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Quantity() As Decimal
        Get
            Return m_decQuantity
        End Get
        Set
            ' Decimal equality ignores scale, so changing 1.0 to 1.00 is not a change and raises
            ' nothing.
            If Object.Equals(m_decQuantity, Value) = False Then
                m_decQuantity = Value
                OnPropertyChanged("Quantity")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property UnitOfMeasure() As String
        Get
            Return m_strUnitOfMeasure
        End Get
        Set
            ' Nothing is stored as an empty string, so UnitOfMeasure never returns Nothing.
            If Value Is Nothing Then Value = String.Empty

            ' String equality here is ordinal and case-sensitive, so changing "kg" to "KG" counts
            ' as a change and marks the line dirty.
            If Object.Equals(m_strUnitOfMeasure, Value) = False Then
                m_strUnitOfMeasure = Value
                OnPropertyChanged("UnitOfMeasure")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_strNotes
        End Get
        Set
            ' Nothing is stored as an empty string, so Notes never returns Nothing.
            If Value Is Nothing Then Value = String.Empty

            ' Because Nothing was turned into an empty string above, assigning Nothing while Notes
            ' is already empty is not a change.
            If Object.Equals(m_strNotes, Value) = False Then
                m_strNotes = Value
                OnPropertyChanged("Notes")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property PriceItemExTax() As Decimal
        Get
            Return m_decPriceItemExTax
        End Get
        Set
            ' Prices and line totals are not derived from Quantity here; each holds only what is
            ' assigned. Setting them leaves IsDirty unchanged.
            If Object.Equals(m_decPriceItemExTax, Value) = False Then
                ' For example, with Quantity 2 and PriceItemExTax set to 5, LineTotalExTax keeps
                ' its old value until a caller assigns 10 to it.
                m_decPriceItemExTax = Value
                OnPropertyChanged("PriceItemExTax")
            End If
        End Set
    End Property

    Public Property PriceItemTax() As Decimal
        Get
            Return m_decPriceItemTax
        End Get
        Set
            ' The ex-tax, tax and inc-tax prices are never checked against each other, so they
            ' hold whatever mix of values is assigned.
            If Object.Equals(m_decPriceItemTax, Value) = False Then
                m_decPriceItemTax = Value
                OnPropertyChanged("PriceItemTax")
            End If
        End Set
    End Property

    Public Property PriceItemIncTax() As Decimal
        Get
            Return m_decPriceItemIncTax
        End Get
        Set
            If Object.Equals(m_decPriceItemIncTax, Value) = False Then
                m_decPriceItemIncTax = Value
                OnPropertyChanged("PriceItemIncTax")
            End If
        End Set
    End Property

    Public Property LineTotalExTax() As Decimal
        Get
            Return m_decLineTotalExTax
        End Get
        Set
            ' Changing Quantity does not update this total, so a caller that changes Quantity must
            ' set the line totals again to keep them consistent.
            If Object.Equals(m_decLineTotalExTax, Value) = False Then
                m_decLineTotalExTax = Value
                OnPropertyChanged("LineTotalExTax")
            End If
        End Set
    End Property

    Public Property LineTotalTax() As Decimal
        Get
            Return m_decLineTotalTax
        End Get
        Set
            If Object.Equals(m_decLineTotalTax, Value) = False Then
                m_decLineTotalTax = Value
                OnPropertyChanged("LineTotalTax")
            End If
        End Set
    End Property

    Public Property LineTotalIncTax() As Decimal
        Get
            Return m_decLineTotalIncTax
        End Get
        Set
            If Object.Equals(m_decLineTotalIncTax, Value) = False Then
                m_decLineTotalIncTax = Value
                OnPropertyChanged("LineTotalIncTax")
            End If
        End Set
    End Property

    Public Property Taxable() As Boolean
        Get
            Return m_blnTaxable
        End Get
        Set
            ' Taxable and WeightBased change without marking the line dirty.
            If Object.Equals(m_blnTaxable, Value) = False Then
                ' Taxable is stored only as a flag; no tax amount in this class is recalculated
                ' when it changes.
                m_blnTaxable = Value
                OnPropertyChanged("Taxable")
            End If
        End Set
    End Property

    Public Property WeightBased() As Boolean
        Get
            Return m_blnWeightBased
        End Get
        Set
            ' WeightBased does not change how Quantity or its decimal places are handled here; the
            ' flag is stored and announced without any other effect.
            If Object.Equals(m_blnWeightBased, Value) = False Then
                m_blnWeightBased = Value
                OnPropertyChanged("WeightBased")
            End If
        End Set
    End Property

#End Region

End Class
