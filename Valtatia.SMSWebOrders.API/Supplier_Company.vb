''' <summary>
''' Holds a customer company as the supplier manages it: identity and contact fields, a payment
''' method, optional links to a price list, a company group, extra delivery days and a status. It
''' also has two SMSDataSource collections for product IDs and company-specific prices. Each scalar
''' setter stores a value only when Object.Equals reports a difference, then raises
''' OnPropertyChanged and sets IsDirty. Both collections are built with the company passed to their
''' constructor and are exposed read-only, so one instance of each lives as long as the company.
''' </summary>
Public Class Supplier_Company
    Inherits Valtatia.SMSWebOrders.Domain.BaseDataClass

#Region " Private Class Members "

    Private m_intCompanyID As Integer = -1
    Private m_strName As String = String.Empty
    ''' <summary>
    ''' Email starts as Nothing, and unlike Name and Code its setter does not coalesce, so callers
    ''' must allow for Nothing here.
    ''' </summary>
    Private m_strEmail As String = Nothing
    ''' <summary>
    ''' Nullable, so an absent link is Nothing rather than a number. Object.Equals treats two
    ''' Nothing values as equal: assigning Nothing again raises no event, while changing Nothing to
    ''' 5 does.
    ''' </summary>
    Private m_intPriceListID As Integer?
    ''' <summary>
    ''' A new company reports Stripe as its payment method until another value is assigned.
    ''' </summary>
    Private m_pmePaymentMethod As PaymentMethodEnum = PaymentMethodEnum.Stripe
    Private m_intCompanyGroupID As Integer?
    Private m_intExtraDeliveryDays As Integer?
    ''' <summary>
    ''' Me here is the company under construction. Each source is created once per company and never
    ''' replaced, because its property has no setter.
    ''' </summary>
    Private m_sdsProductIDs As New Domain.SMSDataSource(Of Integer)(Me)
    Private m_sdsCompanyPrices As New Domain.SMSDataSource(Of Supplier_CompanyPrice)(Me)
    Private m_strCode As String = String.Empty
    Private m_intCompanyStatus As Integer?

#End Region

#Region " Public Properties "

    Public Property CompanyID As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                OnPropertyChanged("CompanyID")
                Me.IsDirty = True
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
                Me.IsDirty = True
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
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Email As String
        Get
            Return m_strEmail
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strEmail, value) Then
                m_strEmail = value
                OnPropertyChanged("Email")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property PriceListID As Integer?
        Get
            Return m_intPriceListID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intPriceListID, value) Then
                m_intPriceListID = value
                OnPropertyChanged("PriceListID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property PaymentMethod As PaymentMethodEnum
        Get
            Return m_pmePaymentMethod
        End Get
        Set(ByVal value As PaymentMethodEnum)
            If Not Object.Equals(m_pmePaymentMethod, value) Then
                m_pmePaymentMethod = value
                OnPropertyChanged("PaymentMethod")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property CompanyGroupID As Integer?
        Get
            Return m_intCompanyGroupID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intCompanyGroupID, value) Then
                m_intCompanyGroupID = value
                OnPropertyChanged("CompanyGroupID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property ExtraDeliveryDays As Integer?
        Get
            Return m_intExtraDeliveryDays
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intExtraDeliveryDays, value) Then
                m_intExtraDeliveryDays = value
                OnPropertyChanged("ExtraDeliveryDays")
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any whole number or Nothing is accepted, and no range is checked here.
    ''' </summary>
    Public Property CompanyStatus As Integer?
        Get
            Return m_intCompanyStatus
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intCompanyStatus, value) Then
                m_intCompanyStatus = value
                OnPropertyChanged("CompanyStatus")
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the one instance made with the company; changes to its contents go through
    ''' SMSDataSource, not through any setter of this class.
    ''' </summary>
    Public ReadOnly Property ProductIDs As Domain.SMSDataSource(Of Integer)
        Get
            Return m_sdsProductIDs
        End Get
    End Property

    Public ReadOnly Property CompanyPrices As Domain.SMSDataSource(Of Supplier_CompanyPrice)
        Get
            Return m_sdsCompanyPrices
        End Get
    End Property

#End Region

End Class
