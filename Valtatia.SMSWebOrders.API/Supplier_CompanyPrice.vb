''' <summary>
''' Records a price for one product over an optional date range, with the ex-tax, tax and inc-tax
''' amounts held separately. It is the element type of Supplier_Company's CompanyPrices. Each setter
''' stores a value only when Object.Equals sees a difference, then raises OnPropertyChanged and sets
''' IsDirty.
''' </summary>
Public Class Supplier_CompanyPrice

    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    Private m_intProductID As Integer = -1
    ''' <summary>
    ''' Both dates are nullable, so either end of the range can be left open as Nothing. The setters
    ''' do not relate StartDate to EndDate.
    ''' </summary>
    Private m_dStartDate As Date?
    Private m_dEndDate As Date?
    Private m_decPriceExTax As Decimal
    Private m_decPriceTax As Decimal
    Private m_decPriceIncTax As Decimal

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
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property StartDate As Date?
        Get
            Return m_dStartDate
        End Get
        Set(ByVal value As Date?)
            ' Object.Equals on nullable Dates compares the values, so reassigning the same date,
            ' or Nothing over Nothing, raises nothing, while any change in the time of day counts
            ' as a change.
            If Not Object.Equals(m_dStartDate, value) Then
                m_dStartDate = value
                OnPropertyChanged("StartDate")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property EndDate As Date?
        Get
            Return m_dEndDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dEndDate, value) Then
                m_dEndDate = value
                OnPropertyChanged("EndDate")
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' No amount is derived from the others. Setting PriceExTax to 10 with PriceTax at 1 leaves
    ''' PriceIncTax at whatever it held, so the caller sets all three.
    ''' </summary>
    Public Property PriceExTax As Decimal
        Get
            Return m_decPriceExTax
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(m_decPriceExTax, value) Then
                m_decPriceExTax = value
                OnPropertyChanged("PriceExTax")
                Me.IsDirty = True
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
                Me.IsDirty = True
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
                Me.IsDirty = True
            End If
        End Set
    End Property

#End Region

End Class
