' Describes a supplier for the client: its identity, name and web address, four display colours, a
' time zone string, delivery days and a delivery cutoff, and whether pricing is shown. Every
' setter passes the backing field, the new value and the property name to the inherited SetValue,
' so change detection is left to BaseDataClass. System.Drawing is imported for the Color type of
' the four colour properties.
Imports System.Drawing

Public Class Client_Supplier

    Inherits Domain.BaseDataClass

#Region " Private Class Members "

    ''' <summary>
    ''' -1 marks a supplier that has not been given an ID yet. The other fields start at their type
    ''' defaults, such as Color.Empty for the colours, a zero TimeSpan for the cutoff and False for
    ''' ShowPricing.
    ''' </summary>
    Private m_intSupplierID As Integer = -1
    Private m_strName As String = String.Empty
    Private m_strUrl As String = String.Empty
    Private m_cBackgroundColor As Color
    Private m_cBarColor As Color
    Private m_cBarTextColor As Color
    Private m_cListColor As Color
    Private m_strTimeZone As String = String.Empty
    Private m_dowfDeliveryDays As Domain.DayOfWeekFlags
    Private m_tsDeliveryCutoff As TimeSpan
    Private m_blnShowPricing As Boolean

#End Region

#Region " Public Properties "

    Public Property SupplierID() As Integer
        Get
            Return m_intSupplierID
        End Get
        Set(ByVal value As Integer)
            SetValue(Of Integer)(m_intSupplierID, value, "SupplierID")
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal value As String)
            ' If(value, String.Empty) swaps Nothing for an empty string before SetValue sees it,
            ' so Name, Url and TimeZone never hold Nothing.
            SetValue(Of String)(m_strName, If(value, String.Empty), "Name")
        End Set
    End Property

    Public Property Url() As String
        Get
            Return m_strUrl
        End Get
        Set(ByVal value As String)
            SetValue(Of String)(m_strUrl, If(value, String.Empty), "Url")
        End Set
    End Property

    Public Property BackgroundColor() As Color
        Get
            Return m_cBackgroundColor
        End Get
        Set(ByVal value As Color)
            SetValue(Of Color)(m_cBackgroundColor, value, "BackgroundColor")
        End Set
    End Property

    Public Property BarColor() As Color
        Get
            Return m_cBarColor
        End Get
        Set(ByVal value As Color)
            SetValue(Of Color)(m_cBarColor, value, "BarColor")
        End Set
    End Property

    Public Property BarTextColor() As Color
        Get
            Return m_cBarTextColor
        End Get
        Set(ByVal value As Color)
            SetValue(Of Color)(m_cBarTextColor, value, "BarTextColor")
        End Set
    End Property

    Public Property ListColor() As Color
        Get
            Return m_cListColor
        End Get
        Set(ByVal value As Color)
            SetValue(Of Color)(m_cListColor, value, "ListColor")
        End Set
    End Property

    Public Property TimeZone() As String
        Get
            Return m_strTimeZone
        End Get
        Set(ByVal value As String)
            SetValue(Of String)(m_strTimeZone, If(value, String.Empty), "TimeZone")
        End Set
    End Property

    Public Property DeliveryDays() As Domain.DayOfWeekFlags
        Get
            Return m_dowfDeliveryDays
        End Get
        Set(ByVal value As Domain.DayOfWeekFlags)
            SetValue(Of Domain.DayOfWeekFlags)(m_dowfDeliveryDays, value, "DeliveryDays")
        End Set
    End Property

    Public Property DeliveryCutoff() As TimeSpan
        Get
            Return m_tsDeliveryCutoff
        End Get
        Set(ByVal value As TimeSpan)
            ' Held as a TimeSpan rather than a time of day. Nothing here limits it to under 24
            ' hours or ties it to TimeZone, so callers decide how it is read.
            SetValue(Of TimeSpan)(m_tsDeliveryCutoff, value, "DeliveryCutoff")
        End Set
    End Property

    Public Property ShowPricing() As Boolean
        Get
            Return m_blnShowPricing
        End Get
        Set(ByVal value As Boolean)
            SetValue(Of Boolean)(m_blnShowPricing, value, "ShowPricing")
        End Set
    End Property

#End Region

End Class
