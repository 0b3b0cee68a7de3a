''' <summary>
''' A special offer: a dated list of products at special prices.
''' </summary>
Public Class Supplier_Special
    Inherits Domain.BaseDataClass

    ''' <summary>
    ''' WithEvents lets m_sdsProducts_ListChanged below handle this list's ListChanged events; the
    ''' list is created with the special itself passed to it.
    ''' </summary>
    Private WithEvents m_sdsProducts As New SMSDataSource(Of Supplier_SpecialProduct)(Me)
    ''' <summary>
    ''' A new special reports SpecialID -1 until an ID is set.
    ''' </summary>
    Private m_intSpecialID As Integer = -1
    Private m_strName As String = String.Empty
    Private m_dtStartDate As Date
    Private m_dtEndDate As Date

    Public Property SpecialID As Integer
        Get
            Return m_intSpecialID
        End Get
        Set(value As Integer)
            SetValue(m_intSpecialID, value, "SpecialID")
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_strName
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so Name never returns Nothing.
            SetValue(m_strName, If(value, String.Empty), "Name")
        End Set
    End Property

    Public Property StartDate As Date
        Get
            Return m_dtStartDate
        End Get
        Set(value As Date)
            SetValue(m_dtStartDate, value, "StartDate")
        End Set
    End Property

    Public Property EndDate As Date
        Get
            Return m_dtEndDate
        End Get
        Set(value As Date)
            SetValue(m_dtEndDate, value, "EndDate")
        End Set
    End Property

    ''' <summary>
    ''' Read-only, so callers change the list's contents but cannot swap in another list that would
    ''' lack the ListChanged handler.
    ''' </summary>
    Public ReadOnly Property Products As SMSDataSource(Of Supplier_SpecialProduct)
        Get
            Return m_sdsProducts
        End Get
    End Property

    ''' <summary>
    ''' Any list change, such as adding or removing a product, marks the special itself dirty even
    ''' when none of its own fields changed.
    ''' </summary>
    Private Sub m_sdsProducts_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles m_sdsProducts.ListChanged
        IsDirty = True
    End Sub
End Class

Public Class Supplier_SpecialProduct
    Inherits Domain.BaseDataClass

    ''' <summary>
    ''' Like SpecialID, ProductID starts at -1 on a new instance.
    ''' </summary>
    Private m_intProductID As Integer = -1
    ''' <summary>
    ''' Each price setter passes only its own field to SetValue, so the three prices are kept
    ''' separately and their sum is not checked here.
    ''' </summary>
    Private m_decPriceExTax As Decimal
    Private m_decPriceTax As Decimal
    Private m_decPriceIncTax As Decimal

    Public Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
        Set(value As Integer)
            SetValue(m_intProductID, value, "ProductID")
        End Set
    End Property

    Public Property PriceExTax As Decimal
        Get
            Return m_decPriceExTax
        End Get
        Set(value As Decimal)
            SetValue(m_decPriceExTax, value, "PriceExTax")
        End Set
    End Property

    Public Property PriceTax As Decimal
        Get
            Return m_decPriceTax
        End Get
        Set(value As Decimal)
            SetValue(m_decPriceTax, value, "PriceTax")
        End Set
    End Property

    Public Property PriceIncTax As Decimal
        Get
            Return m_decPriceIncTax
        End Get
        Set(value As Decimal)
            SetValue(m_decPriceIncTax, value, "PriceIncTax")
        End Set
    End Property
End Class
