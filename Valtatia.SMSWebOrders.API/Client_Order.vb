''' <summary>
''' Holds one order: its company, delivery date, text fields, status, tax-split totals and freight,
''' plus a child list of order items. Each setter stores a value only when it differs from the
''' current one, then raises a property-changed notice. The editable fields CompanyID, DeliveryDate,
''' PONumber, Instructions and Notes also set IsDirty. OrderID, CreateTimeStampUTC, Submitted,
''' Status, the totals and the freight amounts only notify, so filling them in leaves the order
''' clean. Any addition to or change in OrderItems marks the order dirty through the two event
''' handlers at the end.
''' </summary>
Public Class Client_Order
    Inherits BaseDataClass

#Region "Constructors"

    ''' <summary>
    ''' Only calls the BaseDataClass constructor. The item list field is set up by its initializer,
    ''' which runs right after this base call.
    ''' </summary>
    Public Sub New()

        MyBase.New()

    End Sub

#End Region

#Region "Member Variables"

    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive this list's AddingNew and ListChanged
    ''' events. The owning order is passed in as Me.
    ''' </summary>
    Private WithEvents m_sdsOrderItems As New SMSDataSource(Of Client_OrderItem)(Me)

    ''' <summary>
    ''' Has no sentinel default, so a fresh order has OrderID 0, unlike the -1 used by the company
    ''' and template classes.
    ''' </summary>
    Private m_intOrderID As Integer
    Private m_intCompanyID As Integer
    Private m_dtDeliveryDate As Date
    ''' <summary>
    ''' The string fields start empty, and their setters turn Nothing into empty, so these
    ''' properties never return Nothing.
    ''' </summary>
    Private m_strPONumber As String = String.Empty
    Private m_strInstructions As String = String.Empty
    Private m_strNotes As String = String.Empty
    Private m_dtCreateTimeStampUTC As Date
    Private m_blnSubmitted As Boolean
    Private m_osStatus As OrderStatus
    Private m_decTotalExTax As Decimal
    Private m_decTotalTax As Decimal
    Private m_decTotalIncTax As Decimal
    Private m_decFreightExTax As Decimal
    Private m_decFreightTax As Decimal
    Private m_decFreightIncTax As Decimal

#End Region

#Region "Properties"

    Public Property OrderID() As Integer
        Get
            Return m_intOrderID
        End Get
        Set
            ' Changing OrderID notifies but does not set IsDirty, so assigning an ID does not by
            ' itself mark the order as changed.
            If Object.Equals(m_intOrderID, Value) = False Then
                m_intOrderID = Value
                OnPropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            Return m_intCompanyID
        End Get
        Set
            If Object.Equals(m_intCompanyID, Value) = False Then
                m_intCompanyID = Value
                OnPropertyChanged("CompanyID")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property DeliveryDate() As Date
        Get
            Return m_dtDeliveryDate
        End Get
        Set
            ' Object.Equals boxes both dates and compares them by value, so setting the same date
            ' again raises nothing and leaves IsDirty alone.
            If Object.Equals(m_dtDeliveryDate, Value) = False Then
                m_dtDeliveryDate = Value
                OnPropertyChanged("DeliveryDate")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property PONumber() As String
        Get
            Return m_strPONumber
        End Get
        Set
            ' Nothing becomes empty first, so setting Nothing on an empty PONumber is no change
            ' and fires no notice.
            If Value Is Nothing Then Value = String.Empty

            If Object.Equals(m_strPONumber, Value) = False Then
                m_strPONumber = Value
                OnPropertyChanged("PONumber")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Instructions() As String
        Get
            Return m_strInstructions
        End Get
        Set
            If Value Is Nothing Then Value = String.Empty

            If Object.Equals(m_strInstructions, Value) = False Then
                m_strInstructions = Value
                OnPropertyChanged("Instructions")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_strNotes
        End Get
        Set
            If Value Is Nothing Then Value = String.Empty

            If Object.Equals(m_strNotes, Value) = False Then
                m_strNotes = Value
                OnPropertyChanged("Notes")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property CreateTimeStampUTC() As Date
        Get
            Return m_dtCreateTimeStampUTC
        End Get
        Set
            ' Like OrderID, the creation timestamp only notifies and never marks the order dirty.
            If Object.Equals(m_dtCreateTimeStampUTC, Value) = False Then
                m_dtCreateTimeStampUTC = Value
                OnPropertyChanged("CreateTimeStampUTC")
            End If
        End Set
    End Property

    Public Property Submitted() As Boolean
        Get
            Return m_blnSubmitted
        End Get
        Set
            ' Submitted is notify-only, so flipping it does not make the order dirty.
            If Object.Equals(m_blnSubmitted, Value) = False Then
                m_blnSubmitted = Value
                OnPropertyChanged("Submitted")
            End If
        End Set
    End Property

    Public Property Status() As OrderStatus
        Get
            Return m_osStatus
        End Get
        Set
            ' The enum values are boxed and compared by value, so setting the current status again
            ' raises nothing.
            If Object.Equals(m_osStatus, Value) = False Then
                m_osStatus = Value
                OnPropertyChanged("Status")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The totals and freight amounts notify without marking the order dirty. Nothing here computes
    ''' them, and TotalIncTax is not derived from TotalExTax and TotalTax.
    ''' </summary>
    Public Property TotalExTax() As Decimal
        Get
            Return m_decTotalExTax
        End Get
        Set
            ' Decimal equality ignores scale: going from 1.0 to 1.00 counts as equal, so no notice
            ' is raised.
            If Object.Equals(m_decTotalExTax, Value) = False Then
                m_decTotalExTax = Value
                OnPropertyChanged("TotalExTax")
            End If
        End Set
    End Property

    Public Property TotalTax() As Decimal
        Get
            Return m_decTotalTax
        End Get
        Set
            If Object.Equals(m_decTotalTax, Value) = False Then
                m_decTotalTax = Value
                OnPropertyChanged("TotalTax")
            End If
        End Set
    End Property

    Public Property TotalIncTax() As Decimal
        Get
            Return m_decTotalIncTax
        End Get
        Set
            If Object.Equals(m_decTotalIncTax, Value) = False Then
                m_decTotalIncTax = Value
                OnPropertyChanged("TotalIncTax")
            End If
        End Set
    End Property

    Public Property FreightExTax() As Decimal
        Get
            Return m_decFreightExTax
        End Get
        Set
            If Object.Equals(m_decFreightExTax, Value) = False Then
                m_decFreightExTax = Value
                OnPropertyChanged("FreightExTax")
            End If
        End Set
    End Property

    Public Property FreightTax() As Decimal
        Get
            Return m_decFreightTax
        End Get
        Set
            If Object.Equals(m_decFreightTax, Value) = False Then
                m_decFreightTax = Value
                OnPropertyChanged("FreightTax")
            End If
        End Set
    End Property

    Public Property FreightIncTax() As Decimal
        Get
            Return m_decFreightIncTax
        End Get
        Set
            If Object.Equals(m_decFreightIncTax, Value) = False Then
                m_decFreightIncTax = Value
                OnPropertyChanged("FreightIncTax")
            End If
        End Set
    End Property

#End Region

#Region "Child Object Property Getters"

	''' <summary>
	''' Returns the same list instance every time and has no setter. Callers change items in place,
	''' which raises the events handled below.
	''' </summary>
	Public ReadOnly Property OrderItems As SMSDataSource(Of Client_OrderItem)
		Get
			Return m_sdsOrderItems
		End Get
	End Property

#End Region

#Region "Collection Updated Event Handlers"

    ''' <summary>
    ''' Marks the order dirty as soon as the item list raises AddingNew.
    ''' </summary>
    Private Sub m_sdsOrderItems_AddingNew(sender As Object, e As System.ComponentModel.AddingNewEventArgs) Handles m_sdsOrderItems.AddingNew
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Any ListChanged from the item list, whatever its ListChangedType, marks the order dirty.
    ''' Nothing in this class sets IsDirty back to False.
    ''' </summary>
    Private Sub m_sdsOrderItems_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles m_sdsOrderItems.ListChanged
        Me.IsDirty = True
    End Sub

#End Region

End Class
