' Holds one supplier order's header values and its collection of lines, and reports each change
' through OnPropertyChanged and the IsDirty flag inherited from BaseDataClass. Every header setter
' follows the same steps. It compares the stored value with the new one using Object.Equals, and
' only when they differ does it store the value, raise the notification under the property's name
' and mark the order dirty. The line collection is created with the order as its owner and wired
' through WithEvents, so its AddingNew and ListChanged events also mark the order dirty. Inside
' the class, assigning a backing field directly skips both the notification and the dirty flag.
Imports Newtonsoft.Json

Public Class Supplier_Order
    Inherits BaseDataClass

#Region " Private Fields "

    Dim m_intOrderID As Integer
    Dim m_intCompanyID As Integer
    Dim m_dtDeliveryDate As Date
    ''' <summary>
    ''' Text fields start as String.Empty, and their setters turn Nothing into an empty string, so
    ''' PONumber, Instructions and Notes never return Nothing.
    ''' </summary>
    Dim m_strPONumber As String = String.Empty
    Dim m_strInstructions As String = String.Empty
    Dim m_strNotes As String = String.Empty
    Dim m_decTotalExTax As Decimal
    Dim m_decTotalTax As Decimal
    Dim m_decTotalIncTax As Decimal
    Dim m_decFreightExTax As Decimal
    Dim m_decFreightTax As Decimal
    Dim m_decFreightIncTax As Decimal
    Dim m_dtCreateTimeStampUTC As Date
    Dim m_blnPaid As Boolean
    Dim m_decPaidAmount As Decimal
    ''' <summary>
    ''' Unlike the other text fields, this one has no initializer and its setter does not normalize,
    ''' so PaymentReference can return Nothing.
    ''' </summary>
    Dim m_strPaymentReference As String
    ''' <summary>
    ''' The collection is created once, with this order passed as its owner. Because the field is
    ''' assigned only here and OrderItems is read-only, the WithEvents handlers below stay attached
    ''' to the same instance for the order's lifetime.
    ''' </summary>
    Private WithEvents m_sdsOrderItems As New SMSDataSource(Of Supplier_OrderItem)(Me)

#End Region

#Region " Public Properties "

    Public Property OrderID() As Integer
        Get
            Return m_intOrderID
        End Get
        Set(ByVal value As Integer)
            ' Object.Equals on the boxed integers compares values, so assigning the current ID
            ' again raises no notification and leaves IsDirty as it was.
            If Not [Object].Equals(m_intOrderID, value) Then
                m_intOrderID = value
                OnPropertyChanged("OrderID")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal value As Integer)
            If Not [Object].Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                OnPropertyChanged("CompanyID")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property DeliveryDate() As Date
        Get
            Return m_dtDeliveryDate
        End Get
        Set(ByVal value As Date)
            ' DateTime equality compares ticks only, so a value with the same ticks but a
            ' different Kind counts as unchanged and is not stored.
            If Not [Object].Equals(m_dtDeliveryDate, value) Then
                m_dtDeliveryDate = value
                OnPropertyChanged("DeliveryDate")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property PONumber() As String
        Get
            Return m_strPONumber
        End Get
        Set(ByVal value As String)

            ' Nothing becomes an empty string before the comparison, so setting Nothing while the
            ' value is already empty counts as no change: no event and no dirty flag.
            If value Is Nothing Then value = String.Empty

            If Not [Object].Equals(m_strPONumber, value) Then
                m_strPONumber = value
                OnPropertyChanged("PONumber")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property Instructions() As String
        Get
            Return m_strInstructions
        End Get
        Set(ByVal value As String)

            If value Is Nothing Then value = String.Empty

            If Not [Object].Equals(m_strInstructions, value) Then
                m_strInstructions = value
                OnPropertyChanged("Instructions")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_strNotes
        End Get
        Set(ByVal value As String)

            If value Is Nothing Then value = String.Empty
            If Not [Object].Equals(m_strNotes, value) Then
                m_strNotes = value
                OnPropertyChanged("Notes")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property TotalExTax() As Decimal
        Get
            Return m_decTotalExTax
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality ignores trailing zeros, so replacing 10.5 with 10.50 counts as
            ' unchanged and the stored scale stays 10.5. Ex-tax, tax and inc-tax totals are set
            ' independently, and nothing here keeps TotalIncTax equal to TotalExTax plus TotalTax.
            If Not [Object].Equals(m_decTotalExTax, value) Then
                m_decTotalExTax = value
                OnPropertyChanged("TotalExTax")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property TotalTax() As Decimal
        Get
            Return m_decTotalTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decTotalTax, value) Then
                m_decTotalTax = value
                OnPropertyChanged("TotalTax")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property TotalIncTax() As Decimal
        Get
            Return m_decTotalIncTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decTotalIncTax, value) Then
                m_decTotalIncTax = value
                OnPropertyChanged("TotalIncTax")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property FreightExTax() As Decimal
        Get
            Return m_decFreightExTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decFreightExTax, value) Then
                m_decFreightExTax = value
                OnPropertyChanged("FreightExTax")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property FreightTax() As Decimal
        Get
            Return m_decFreightTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decFreightTax, value) Then
                m_decFreightTax = value
                OnPropertyChanged("FreightTax")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property FreightIncTax() As Decimal
        Get
            Return m_decFreightIncTax
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decFreightIncTax, value) Then
                m_decFreightIncTax = value
                OnPropertyChanged("FreightIncTax")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property CreateTimeStampUTC() As Date
        Get
            Return m_dtCreateTimeStampUTC
        End Get
        Set(ByVal value As Date)
            ' The Date is stored exactly as assigned, with no conversion to UTC and no check of
            ' its Kind.
            If Not [Object].Equals(m_dtCreateTimeStampUTC, value) Then
                m_dtCreateTimeStampUTC = value
                OnPropertyChanged("CreateTimeStampUTC")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property Paid() As Boolean
        Get
            Return m_blnPaid
        End Get
        Set(ByVal value As Boolean)
            If Not [Object].Equals(m_blnPaid, value) Then
                m_blnPaid = value
                OnPropertyChanged("Paid")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property PaidAmount() As Decimal
        Get
            Return m_decPaidAmount
        End Get
        Set(ByVal value As Decimal)
            If Not [Object].Equals(m_decPaidAmount, value) Then
                m_decPaidAmount = value
                OnPropertyChanged("PaidAmount")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property PaymentReference() As String
        Get
            Return m_strPaymentReference
        End Get
        Set(ByVal value As String)
            ' Object.Equals returns True for Nothing against Nothing, so assigning Nothing while
            ' the field is still Nothing raises nothing. Assigning an empty string at that point
            ' does count as a change.
            If Not [Object].Equals(m_strPaymentReference, value) Then
                m_strPaymentReference = value
                OnPropertyChanged("PaymentReference")
                IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property OrderItems() As SMSDataSource(Of Supplier_OrderItem)
        Get
            Return m_sdsOrderItems
        End Get
    End Property

#End Region

#Region " SMSDataSource<Supplier_OrderItem> Events "

    ''' <summary>
    ''' Any AddingNew from the line collection marks the whole order dirty. The event arguments are
    ''' ignored, so no new line object is supplied here.
    ''' </summary>
    Private Sub m_sdsOrderItems_AddingNew( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.AddingNewEventArgs) _
        Handles m_sdsOrderItems.AddingNew

        IsDirty = True
    End Sub

    ''' <summary>
    ''' ListChangedType is not checked, so every list change marks the order dirty. Edits to lines
    ''' therefore count as edits to the order even though none of the order's setters ran.
    ''' </summary>
    Private Sub m_sdsOrderItems_ListChanged( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.ListChangedEventArgs) _
        Handles m_sdsOrderItems.ListChanged

        IsDirty = True
    End Sub

#End Region

    ''' <summary>
    ''' This is an auto-property, so unlike the properties above it raises no notification and
    ''' leaves IsDirty alone when set.
    ''' </summary>
    Public Property EmployeeEmailAddress As String
End Class
