Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

''' <summary>
''' Maps rows of the [Orders] table to change-notifying records and writes them back. Loads go
''' through CreateSelect with optional conditions: by OrderID, by OrderAccountID, two upload lists
''' filtered by supplier through [CaterCareProcessedFile], and Search, which adds one condition per
''' given criterion. LoadFromCommand and LoadFromCommandList build records by column position. Save
''' inserts a new record and reads back the generated OrderID, or updates a dirty one. Because both
''' paths fill parameters by index, CreateSelect's column list, the reader constructor, the Add
''' calls and the SetParams methods must stay in step. ToSmsOrder turns a loaded record and its
''' detail rows into the import model.
''' </summary>
Public Class DbSmsOrder
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' OrderID keeps its default until Save assigns the value the insert returns.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns read without an IsDBNull check are taken to be non-null; a NULL in any of them
        ' makes the conversion throw and aborts the whole load.
        m_intOrderID = CInt(drReader(0))
        ' The explicit New Integer? matters: If(..., Nothing, CInt(...)) would be typed Integer
        ' and turn a NULL into 0, while this form keeps it as no value.
        m_intCompanyID = If(drReader.IsDBNull(1), Nothing, New Integer?(CInt(drReader(1))))
        m_intEmployeeID = CInt(drReader(2))
        ' String columns need no wrapper, because Nothing is already a valid String; a NULL simply
        ' becomes Nothing.
        m_strOrderNo = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))
        m_strOrderAccountID = CStr(If(drReader.IsDBNull(4), Nothing, drReader(4)))
        m_dOrderedDate = CDate(drReader(5))
        m_dOrderCheckoutDate = CDate(drReader(6))
        m_blnOrderInactive = CBool(drReader(7))
        m_strOrderInstructions = CStr(If(drReader.IsDBNull(8), Nothing, drReader(8)))
        m_blnOrderPackaged = CBool(drReader(9))
        m_blnOrderPickup = CBool(drReader(10))
        m_blnOrderHalfPackaged = CBool(drReader(11))
        m_strOrderNote = CStr(If(drReader.IsDBNull(12), Nothing, drReader(12)))
        m_blnOrderDelivery = CBool(drReader(13))
        m_blnOrderReady = CBool(drReader(14))
        m_blnOrderExported = CBool(drReader(15))
        m_intOrderHookCount = CInt(drReader(16))
        m_intOrderCartonCount = CInt(drReader(17))
        m_blnOrderSlip = CBool(drReader(18))
        ' Same nullable pattern for dates, so a NULL lock time stays Nothing rather than becoming
        ' Date's default value.
        m_dOrderLockDateTime = If(drReader.IsDBNull(19), Nothing, New Date?(CDate(drReader(19))))
        m_blnOrderLocked = CBool(drReader(20))
        ' OrderUploaded may be NULL here, which both upload queries treat the same as 0.
        m_blnOrderUploaded = If(drReader.IsDBNull(21), Nothing, New Boolean?(CBool(drReader(21))))
        m_dOrderUpdatePackedDate = If(drReader.IsDBNull(22), Nothing, New Date?(CDate(drReader(22))))
        m_intOrderItemsOrdered = CInt(drReader(23))
        m_intOrderItemsPicked = CInt(drReader(24))
        ' Money columns arrive as Decimal and are kept as Decimal?, so NULL stays distinct from
        ' zero.
        m_decOrderTotal = If(drReader.IsDBNull(25), Nothing, New Decimal?(CDec(drReader(25))))
        m_strCreditInvoiceNum = CStr(If(drReader.IsDBNull(26), Nothing, drReader(26)))
        m_strCreditNote = CStr(If(drReader.IsDBNull(27), Nothing, drReader(27)))
        m_intCreditReasonID = If(drReader.IsDBNull(28), Nothing, New Integer?(CInt(drReader(28))))
        m_intSalesRepID = If(drReader.IsDBNull(29), Nothing, New Integer?(CInt(drReader(29))))
        m_intFreightCompanyID = If(drReader.IsDBNull(30), Nothing, New Integer?(CInt(drReader(30))))
        m_decOrderDiscount = If(drReader.IsDBNull(31), Nothing, New Decimal?(CDec(drReader(31))))
        m_intOrdersLocationID = If(drReader.IsDBNull(32), Nothing, New Integer?(CInt(drReader(32))))
        m_blnOrderPrinted = CBool(drReader(33))
        m_dOrderExportedDate = If(drReader.IsDBNull(34), Nothing, New Date?(CDate(drReader(34))))
        m_strOrderSource = CStr(If(drReader.IsDBNull(35), Nothing, drReader(35)))
        m_decOrderTotalInc = If(drReader.IsDBNull(36), Nothing, New Decimal?(CDec(drReader(36))))
        m_intOrderCreditID = If(drReader.IsDBNull(37), Nothing, New Integer?(CInt(drReader(37))))
        m_intOrderFreshCarton = If(drReader.IsDBNull(38), Nothing, New Integer?(CInt(drReader(38))))
        m_intOrderFrozenCarton = If(drReader.IsDBNull(39), Nothing, New Integer?(CInt(drReader(39))))
        m_intOrderPalletCount = If(drReader.IsDBNull(40), Nothing, New Integer?(CInt(drReader(40))))
        m_blnOrderIsFromStore = CBool(drReader(41))
        m_strOrderCreatedSource = CStr(If(drReader.IsDBNull(42), Nothing, drReader(42)))
        ' Column 43 is the last of the 44 columns CreateSelect lists. Adding a column means
        ' extending that list, this constructor, both Add sequences and both SetParams methods at
        ' the same positions.
        m_blnOrderIsSync = If(drReader.IsDBNull(43), Nothing, New Boolean?(CBool(drReader(43))))
    End Sub

    ''' <summary>
    ''' Each setter raises this synchronously after the field and dirty flag are updated, so
    ''' handlers already see the new value.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' CommandTimeout counts seconds, so each command here may run up to 30000 seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' The database assigns this key; the insert never sends it, and the update uses it only in its
    ''' WHERE clause.
    ''' </summary>
    Private m_intOrderID As Integer
    ''' <summary>
    ''' Nullable fields here and the String fields map columns that may be NULL; the plain
    ''' value-type fields come from columns the reader converts without a NULL check.
    ''' </summary>
    Private m_intCompanyID As Integer?
    Private m_intEmployeeID As Integer
    Private m_strOrderNo As String
    Private m_strOrderAccountID As String
    Private m_dOrderedDate As Date
    Private m_dOrderCheckoutDate As Date
    Private m_blnOrderInactive As Boolean
    Private m_strOrderInstructions As String
    Private m_blnOrderPackaged As Boolean
    Private m_blnOrderPickup As Boolean
    Private m_blnOrderHalfPackaged As Boolean
    Private m_strOrderNote As String
    Private m_blnOrderDelivery As Boolean
    Private m_blnOrderReady As Boolean
    Private m_blnOrderExported As Boolean
    Private m_intOrderHookCount As Integer
    Private m_intOrderCartonCount As Integer
    Private m_blnOrderSlip As Boolean
    Private m_dOrderLockDateTime As Date?
    Private m_blnOrderLocked As Boolean
    Private m_blnOrderUploaded As Boolean?
    Private m_dOrderUpdatePackedDate As Date?
    Private m_intOrderItemsOrdered As Integer
    Private m_intOrderItemsPicked As Integer
    Private m_decOrderTotal As Decimal?
    Private m_strCreditInvoiceNum As String
    Private m_strCreditNote As String
    Private m_intCreditReasonID As Integer?
    Private m_intSalesRepID As Integer?
    Private m_intFreightCompanyID As Integer?
    Private m_decOrderDiscount As Decimal?
    Private m_intOrdersLocationID As Integer?
    Private m_blnOrderPrinted As Boolean
    Private m_dOrderExportedDate As Date?
    Private m_strOrderSource As String
    Private m_decOrderTotalInc As Decimal?
    Private m_intOrderCreditID As Integer?
    Private m_intOrderFreshCarton As Integer?
    Private m_intOrderFrozenCarton As Integer?
    Private m_intOrderPalletCount As Integer?
    Private m_blnOrderIsFromStore As Boolean
    Private m_strOrderCreatedSource As String
    Private m_blnOrderIsSync As Boolean?
    ''' <summary>
    ''' Set only by the public constructor and cleared by Save, this flag decides between insert and
    ''' update.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Every setter except OrderID's sets this when its value really changes; a loaded record with
    ''' the flag clear is skipped by Save.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer)
            ' Changing the ID raises the event but does not set the dirty flag; Save also assigns
            ' the ID this way after an insert.
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property CompanyID As Integer?
        Get
            Return m_intCompanyID
        End Get
        Set(value As Integer?)
            ' Object.Equals compares the boxed nullables, so Nothing to Nothing counts as no
            ' change, while 5 to Nothing is a change and marks the record dirty.
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    Public Property EmployeeID As Integer
        Get
            Return m_intEmployeeID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intEmployeeID, value) Then
                m_intEmployeeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("EmployeeID")
            End If
        End Set
    End Property

    Public Property OrderNo As String
        Get
            Return m_strOrderNo
        End Get
        Set(value As String)
            ' ToSmsOrder passes this on as OrderNumber.
            If Not Object.Equals(m_strOrderNo, value) Then
                m_strOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderNo")
            End If
        End Set
    End Property

    Public Property OrderAccountID As String
        Get
            Return m_strOrderAccountID
        End Get
        Set(value As String)
            ' LoadByOrderAccountID matches this value and ToSmsOrder passes it on as
            ' InvoiceNumber. A credit note whose CreditInvoiceNum equals it is what
            ' LoadCreditNotesReadyForUpload looks for.
            If Not Object.Equals(m_strOrderAccountID, value) Then
                m_strOrderAccountID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderAccountID")
            End If
        End Set
    End Property

    Public Property OrderedDate As Date
        Get
            Return m_dOrderedDate
        End Get
        Set(value As Date)
            ' ToSmsOrder passes this on as OrderDate, and Search matches it against a whole day.
            If Not Object.Equals(m_dOrderedDate, value) Then
                m_dOrderedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderedDate")
            End If
        End Set
    End Property

    Public Property OrderCheckoutDate As Date
        Get
            Return m_dOrderCheckoutDate
        End Get
        Set(value As Date)
            ' ToSmsOrder passes this on as DespatchDate, and Search matches it against a whole
            ' day.
            If Not Object.Equals(m_dOrderCheckoutDate, value) Then
                m_dOrderCheckoutDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCheckoutDate")
            End If
        End Set
    End Property

    Public Property OrderInactive As Boolean
        Get
            Return m_blnOrderInactive
        End Get
        Set(value As Boolean)
            ' Both upload queries require this flag to be set, and ToSmsOrder reports its negation
            ' as Active.
            If Not Object.Equals(m_blnOrderInactive, value) Then
                m_blnOrderInactive = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderInactive")
            End If
        End Set
    End Property

    Public Property OrderInstructions As String
        Get
            Return m_strOrderInstructions
        End Get
        Set(value As String)
            ' ToSmsOrder passes this on as DeliveryInstructions.
            If Not Object.Equals(m_strOrderInstructions, value) Then
                m_strOrderInstructions = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderInstructions")
            End If
        End Set
    End Property

    Public Property OrderPackaged As Boolean
        Get
            Return m_blnOrderPackaged
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderPackaged, value) Then
                m_blnOrderPackaged = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPackaged")
            End If
        End Set
    End Property

    Public Property OrderPickup As Boolean
        Get
            Return m_blnOrderPickup
        End Get
        Set(value As Boolean)
            ' ToSmsOrder passes this on as IsPickup.
            If Not Object.Equals(m_blnOrderPickup, value) Then
                m_blnOrderPickup = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickup")
            End If
        End Set
    End Property

    Public Property OrderHalfPackaged As Boolean
        Get
            Return m_blnOrderHalfPackaged
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderHalfPackaged, value) Then
                m_blnOrderHalfPackaged = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderHalfPackaged")
            End If
        End Set
    End Property

    Public Property OrderNote As String
        Get
            Return m_strOrderNote
        End Get
        Set(value As String)
            ' Search compares this column for exact equality, so a partial note finds nothing.
            If Not Object.Equals(m_strOrderNote, value) Then
                m_strOrderNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderNote")
            End If
        End Set
    End Property

    Public Property OrderDelivery As Boolean
        Get
            Return m_blnOrderDelivery
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderDelivery, value) Then
                m_blnOrderDelivery = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDelivery")
            End If
        End Set
    End Property

    Public Property OrderReady As Boolean
        Get
            Return m_blnOrderReady
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderReady, value) Then
                m_blnOrderReady = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderReady")
            End If
        End Set
    End Property

    Public Property OrderExported As Boolean
        Get
            Return m_blnOrderExported
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderExported, value) Then
                m_blnOrderExported = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExported")
            End If
        End Set
    End Property

    Public Property OrderHookCount As Integer
        Get
            Return m_intOrderHookCount
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderHookCount, value) Then
                m_intOrderHookCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderHookCount")
            End If
        End Set
    End Property

    Public Property OrderCartonCount As Integer
        Get
            Return m_intOrderCartonCount
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderCartonCount, value) Then
                m_intOrderCartonCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCartonCount")
            End If
        End Set
    End Property

    Public Property OrderSlip As Boolean
        Get
            Return m_blnOrderSlip
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderSlip, value) Then
                m_blnOrderSlip = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderSlip")
            End If
        End Set
    End Property

    Public Property OrderLockDateTime As Date?
        Get
            Return m_dOrderLockDateTime
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dOrderLockDateTime, value) Then
                m_dOrderLockDateTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLockDateTime")
            End If
        End Set
    End Property

    Public Property OrderLocked As Boolean
        Get
            Return m_blnOrderLocked
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderLocked, value) Then
                m_blnOrderLocked = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLocked")
            End If
        End Set
    End Property

    Public Property OrderUploaded As Boolean?
        Get
            Return m_blnOrderUploaded
        End Get
        Set(value As Boolean?)
            ' Only orders with this False or Nothing qualify for the two upload lists, so saving
            ' it as True removes an order from both.
            If Not Object.Equals(m_blnOrderUploaded, value) Then
                m_blnOrderUploaded = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUploaded")
            End If
        End Set
    End Property

    Public Property OrderUpdatePackedDate As Date?
        Get
            Return m_dOrderUpdatePackedDate
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dOrderUpdatePackedDate, value) Then
                m_dOrderUpdatePackedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUpdatePackedDate")
            End If
        End Set
    End Property

    Public Property OrderItemsOrdered As Integer
        Get
            Return m_intOrderItemsOrdered
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderItemsOrdered, value) Then
                m_intOrderItemsOrdered = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemsOrdered")
            End If
        End Set
    End Property

    Public Property OrderItemsPicked As Integer
        Get
            Return m_intOrderItemsPicked
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderItemsPicked, value) Then
                m_intOrderItemsPicked = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemsPicked")
            End If
        End Set
    End Property

    Public Property OrderTotal As Decimal?
        Get
            Return m_decOrderTotal
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderTotal, value) Then
                m_decOrderTotal = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTotal")
            End If
        End Set
    End Property

    Public Property CreditInvoiceNum As String
        Get
            Return m_strCreditInvoiceNum
        End Get
        Set(value As String)
            ' Left Nothing or empty, the order can appear in LoadOrdersReadyForUpload. Set to
            ' another order's OrderAccountID, it can appear in LoadCreditNotesReadyForUpload
            ' instead.
            If Not Object.Equals(m_strCreditInvoiceNum, value) Then
                m_strCreditInvoiceNum = value
                m_blnIsDirty = True
                RaisePropertyChanged("CreditInvoiceNum")
            End If
        End Set
    End Property

    Public Property CreditNote As String
        Get
            Return m_strCreditNote
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCreditNote, value) Then
                m_strCreditNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CreditNote")
            End If
        End Set
    End Property

    Public Property CreditReasonID As Integer?
        Get
            Return m_intCreditReasonID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intCreditReasonID, value) Then
                m_intCreditReasonID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CreditReasonID")
            End If
        End Set
    End Property

    Public Property SalesRepID As Integer?
        Get
            Return m_intSalesRepID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intSalesRepID, value) Then
                ' ToSmsOrder passes this on without unwrapping, so Nothing reaches the import
                ' model as no value.
                m_intSalesRepID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SalesRepID")
            End If
        End Set
    End Property

    Public Property FreightCompanyID As Integer?
        Get
            Return m_intFreightCompanyID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intFreightCompanyID, value) Then
                m_intFreightCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("FreightCompanyID")
            End If
        End Set
    End Property

    Public Property OrderDiscount As Decimal?
        Get
            Return m_decOrderDiscount
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderDiscount, value) Then
                m_decOrderDiscount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDiscount")
            End If
        End Set
    End Property

    Public Property OrdersLocationID As Integer?
        Get
            Return m_intOrdersLocationID
        End Get
        Set(value As Integer?)
            ' ToSmsOrder passes this on as OrderLocationID, still nullable.
            If Not Object.Equals(m_intOrdersLocationID, value) Then
                m_intOrdersLocationID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersLocationID")
            End If
        End Set
    End Property

    Public Property OrderPrinted As Boolean
        Get
            Return m_blnOrderPrinted
        End Get
        Set(value As Boolean)
            ' LoadOrdersReadyForUpload requires this flag; the credit-note query ignores it.
            If Not Object.Equals(m_blnOrderPrinted, value) Then
                m_blnOrderPrinted = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPrinted")
            End If
        End Set
    End Property

    Public Property OrderExportedDate As Date?
        Get
            Return m_dOrderExportedDate
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dOrderExportedDate, value) Then
                m_dOrderExportedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedDate")
            End If
        End Set
    End Property

    Public Property OrderSource As String
        Get
            Return m_strOrderSource
        End Get
        Set(value As String)
            ' Search matches this exactly and ToSmsOrder passes it on as OrderSource.
            If Not Object.Equals(m_strOrderSource, value) Then
                m_strOrderSource = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderSource")
            End If
        End Set
    End Property

    Public Property OrderTotalInc As Decimal?
        Get
            Return m_decOrderTotalInc
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderTotalInc, value) Then
                m_decOrderTotalInc = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTotalInc")
            End If
        End Set
    End Property

    Public Property OrderCreditID As Integer?
        Get
            Return m_intOrderCreditID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrderCreditID, value) Then
                m_intOrderCreditID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCreditID")
            End If
        End Set
    End Property

    Public Property OrderFreshCarton As Integer?
        Get
            Return m_intOrderFreshCarton
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrderFreshCarton, value) Then
                m_intOrderFreshCarton = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderFreshCarton")
            End If
        End Set
    End Property

    Public Property OrderFrozenCarton As Integer?
        Get
            Return m_intOrderFrozenCarton
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrderFrozenCarton, value) Then
                m_intOrderFrozenCarton = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderFrozenCarton")
            End If
        End Set
    End Property

    Public Property OrderPalletCount As Integer?
        Get
            Return m_intOrderPalletCount
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrderPalletCount, value) Then
                m_intOrderPalletCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPalletCount")
            End If
        End Set
    End Property

    Public Property OrderIsFromStore As Boolean
        Get
            Return m_blnOrderIsFromStore
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderIsFromStore, value) Then
                m_blnOrderIsFromStore = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderIsFromStore")
            End If
        End Set
    End Property

    Public Property OrderCreatedSource As String
        Get
            Return m_strOrderCreatedSource
        End Get
        Set(value As String)
            ' Search's creation-source criterion compares against this, and ToSmsOrder passes it
            ' on as OrderCreationSource.
            If Not Object.Equals(m_strOrderCreatedSource, value) Then
                m_strOrderCreatedSource = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCreatedSource")
            End If
        End Set
    End Property

    Public Property OrderIsSync As Boolean?
        Get
            Return m_blnOrderIsSync
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnOrderIsSync, value) Then
                m_blnOrderIsSync = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderIsSync")
            End If
        End Set
    End Property

    Public Shared Function LoadByID(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsOrder
        ' The ID is sent as an Int parameter; no match gives Nothing.
        Using scCommand As SqlCommand = CreateSelect({"[OrderID] = @OrderID"}, {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadByOrderAccountID(strOrderAccountID As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsOrder
        ' If several rows share the value, LoadFromCommand keeps whichever row the server returns
        ' first, since no sort is given.
        Using scCommand As SqlCommand = CreateSelect({"[OrderAccountID] = @OrderAccountID"}, {CreateParam("@OrderAccountID", SqlDbType.NVarChar, strOrderAccountID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadOrdersReadyForUpload(intSupplier As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsOrder)
        ' CreateSelect puts each string in its own parentheses joined by AND, which keeps the two
        ' OR conditions from mixing with the rest. A row qualifies when its OrderID has a
        ' [CaterCareProcessedFile] row for the supplier, it is inactive and printed, it is not yet
        ' uploaded (0 or NULL), and its CreditInvoiceNum is NULL or empty.
        Using scCommand As SqlCommand = CreateSelect({"[OrderID] IN (SELECT [OrderID] FROM [CaterCareProcessedFile] WHERE [Supplier] = @Supplier)", "[OrderInactive] = 1", "[OrderPrinted] = 1", "[OrderUploaded] = 0 OR [OrderUploaded] IS NULL", "[CreditInvoiceNum] IS NULL OR [CreditInvoiceNum] = ''"}, {CreateParam("@Supplier", SqlDbType.Int, intSupplier)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadCreditNotesReadyForUpload(intSupplier As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsOrder)
        ' A credit note is found through the order it refers to: its CreditInvoiceNum must equal
        ' the OrderAccountID of an order with a [CaterCareProcessedFile] row for the supplier. The
        ' note must also be inactive and not yet uploaded, with no printed requirement. An IN
        ' subquery that yields the same value twice still returns each note once.
        Using scCommand As SqlCommand = CreateSelect({"[CreditInvoiceNum] IN (SELECT o.[OrderAccountID] FROM [Orders] o INNER JOIN [CaterCareProcessedFile] f ON f.[OrderID] = o.[OrderID] WHERE f.[Supplier] = @Supplier)", "[OrderInactive] = 1", "[OrderUploaded] = 0 OR [OrderUploaded] IS NULL"}, {CreateParam("@Supplier", SqlDbType.Int, intSupplier)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Each criterion given narrows the search; Nothing leaves it out. Dates match the whole day.
    ''' </summary>
    Public Shared Function Search(dOrderedDate As Date?, dCheckoutDate As Date?, intCustomerID As Integer?, strNotes As String, strSource As String, strCreationSource As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsOrder)
        ' Conditions and parameters grow in step. With no criterion given, both stay empty,
        ' CreateSelect leaves out the WHERE clause, and every order is returned.
        Dim lstWhere As New Generic.List(Of String), lstParams As New Generic.List(Of SqlParameter)
        If dOrderedDate.HasValue Then
            lstWhere.Add("[OrderedDate] >= @OrderedDate AND [OrderedDate] < @OrderedDateEnd")
            ' Truncating to the date and adding one day gives a half-open range. A value at 14:30
            ' becomes midnight of that day up to, but not including, midnight of the next, so any
            ' time on that day matches.
            lstParams.Add(CreateParam("@OrderedDate", SqlDbType.DateTime, dOrderedDate.Value.Date))
            lstParams.Add(CreateParam("@OrderedDateEnd", SqlDbType.DateTime, dOrderedDate.Value.Date.AddDays(1)))
        End If
        If dCheckoutDate.HasValue Then
            ' Same whole-day range for the checkout date, with its own parameter names so both
            ' date criteria can be combined in one query.
            lstWhere.Add("[OrderCheckoutDate] >= @OrderCheckoutDate AND [OrderCheckoutDate] < @OrderCheckoutDateEnd")
            lstParams.Add(CreateParam("@OrderCheckoutDate", SqlDbType.DateTime, dCheckoutDate.Value.Date))
            lstParams.Add(CreateParam("@OrderCheckoutDateEnd", SqlDbType.DateTime, dCheckoutDate.Value.Date.AddDays(1)))
        End If
        If intCustomerID.HasValue Then
            ' The argument is named for a customer but is matched against [CompanyID].
            lstWhere.Add("[CompanyID] = @CompanyID")
            lstParams.Add(CreateParam("@CompanyID", SqlDbType.Int, intCustomerID.Value))
        End If
        ' Nothing leaves this criterion out; any other value must match the column exactly, not as
        ' a pattern.
        If strNotes IsNot Nothing Then
            lstWhere.Add("[OrderNote] = @OrderNote")
            lstParams.Add(CreateParam("@OrderNote", SqlDbType.NVarChar, strNotes))
        End If
        If strSource IsNot Nothing Then
            lstWhere.Add("[OrderSource] = @OrderSource")
            lstParams.Add(CreateParam("@OrderSource", SqlDbType.NVarChar, strSource))
        End If
        If strCreationSource IsNot Nothing Then
            lstWhere.Add("[OrderCreatedSource] = @OrderCreatedSource")
            lstParams.Add(CreateParam("@OrderCreatedSource", SqlDbType.NVarChar, strCreationSource))
        End If
        ' All collected conditions are ANDed, so each added criterion can only narrow the result.
        Using scCommand As SqlCommand = CreateSelect(lstWhere.ToArray, lstParams.ToArray, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' The order as the import model holds it, with the given detail rows as its lines. The delivery is not read here.
    ''' </summary>
    Public Function ToSmsOrder(lstDetails As Generic.List(Of DbSmsOrderDetail)) As Data.SMSOrder
        ' A NULL CompanyID becomes CustomerID 0 through GetValueOrDefault, while SalesRepID and
        ' OrderLocationID stay nullable. The account ID is passed on as InvoiceNumber and the
        ' inactive flag is inverted into Active.
        Dim soOrder As New Data.SMSOrder With {.OrderID = m_intOrderID, .EmployeeID = m_intEmployeeID, .CustomerID = m_intCompanyID.GetValueOrDefault,
            .SalesRepID = m_intSalesRepID, .OrderLocationID = m_intOrdersLocationID, .OrderDate = m_dOrderedDate, .DespatchDate = m_dOrderCheckoutDate,
            .OrderNumber = m_strOrderNo, .OrderNote = m_strOrderNote, .DeliveryInstructions = m_strOrderInstructions, .OrderSource = m_strOrderSource,
            .OrderCreationSource = m_strOrderCreatedSource, .InvoiceNumber = m_strOrderAccountID, .Active = Not m_blnOrderInactive, .IsPickup = m_blnOrderPickup}
        ' Details are added in list order. Passing Nothing makes the For Each throw, and an empty
        ' list gives an order with no items.
        For Each dbDetail As DbSmsOrderDetail In lstDetails
            ' A NULL ItemQuantity becomes Qty 0 and the other detail values are assigned directly;
            ' OrderItemQuantity feeds PickedCount, separate from Qty.
            soOrder.OrderItems.Add(New Data.SMSOrderItem With {.ProductID = dbDetail.ProductID, .ItemType = dbDetail.OrderItemType,
                .Qty = dbDetail.ItemQuantity.GetValueOrDefault, .Price = dbDetail.ItemUnitPrice, .ItemNotes = dbDetail.OrderItemNote,
                .WeightBased = dbDetail.OrderItemWeightBased, .PickedWeight = dbDetail.OrderItemWeight, .PickedCount = dbDetail.OrderItemQuantity,
                .HasBeenPicked = dbDetail.ProductPick})
        Next dbDetail
        Return soOrder
    End Function

    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' A new record is inserted whatever its dirty flag, a loaded record is updated only after
        ' a change, and a clean loaded record sends nothing.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                ' The insert batch returns the generated OrderID as a one-row result, so it is run
                ' with ExecuteReader rather than ExecuteNonQuery.
                Using drReader As SqlDataReader = scCommand.ExecuteReader
                    Try
                        If drReader.Read Then
                            ' Assigning through the property raises PropertyChanged for OrderID
                            ' without setting the dirty flag; if no row comes back, OrderID keeps
                            ' its previous value.
                            OrderID = CInt(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using 'drReader
                ' These resets run only if the command finished without an exception, so a failed
                ' insert leaves the record new and Save can be retried.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                ' The returned row count is ignored, so an OrderID that matches no row passes
                ' silently.
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        End If
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' Indexes follow CreateInsert's Add order, which has no OrderID, so index 0 is CompanyID.
        ' Nullable and string fields go through If(..., DBNull.Value) because a parameter whose
        ' Value is Nothing counts as not supplied.
        scCommand.Parameters(0).Value = If(m_intCompanyID, DBNull.Value)
        ' Plain value-type fields can never be Nothing and are assigned as they are.
        scCommand.Parameters(1).Value = m_intEmployeeID
        scCommand.Parameters(2).Value = If(m_strOrderNo, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_strOrderAccountID, DBNull.Value)
        scCommand.Parameters(4).Value = m_dOrderedDate
        scCommand.Parameters(5).Value = m_dOrderCheckoutDate
        scCommand.Parameters(6).Value = m_blnOrderInactive
        scCommand.Parameters(7).Value = If(m_strOrderInstructions, DBNull.Value)
        scCommand.Parameters(8).Value = m_blnOrderPackaged
        scCommand.Parameters(9).Value = m_blnOrderPickup
        scCommand.Parameters(10).Value = m_blnOrderHalfPackaged
        scCommand.Parameters(11).Value = If(m_strOrderNote, DBNull.Value)
        scCommand.Parameters(12).Value = m_blnOrderDelivery
        scCommand.Parameters(13).Value = m_blnOrderReady
        scCommand.Parameters(14).Value = m_blnOrderExported
        scCommand.Parameters(15).Value = m_intOrderHookCount
        scCommand.Parameters(16).Value = m_intOrderCartonCount
        scCommand.Parameters(17).Value = m_blnOrderSlip
        scCommand.Parameters(18).Value = If(m_dOrderLockDateTime, DBNull.Value)
        scCommand.Parameters(19).Value = m_blnOrderLocked
        scCommand.Parameters(20).Value = If(m_blnOrderUploaded, DBNull.Value)
        scCommand.Parameters(21).Value = If(m_dOrderUpdatePackedDate, DBNull.Value)
        scCommand.Parameters(22).Value = m_intOrderItemsOrdered
        scCommand.Parameters(23).Value = m_intOrderItemsPicked
        scCommand.Parameters(24).Value = If(m_decOrderTotal, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_strCreditInvoiceNum, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_strCreditNote, DBNull.Value)
        scCommand.Parameters(27).Value = If(m_intCreditReasonID, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_intSalesRepID, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_intFreightCompanyID, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_decOrderDiscount, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_intOrdersLocationID, DBNull.Value)
        scCommand.Parameters(32).Value = m_blnOrderPrinted
        scCommand.Parameters(33).Value = If(m_dOrderExportedDate, DBNull.Value)
        scCommand.Parameters(34).Value = If(m_strOrderSource, DBNull.Value)
        scCommand.Parameters(35).Value = If(m_decOrderTotalInc, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_intOrderCreditID, DBNull.Value)
        scCommand.Parameters(37).Value = If(m_intOrderFreshCarton, DBNull.Value)
        scCommand.Parameters(38).Value = If(m_intOrderFrozenCarton, DBNull.Value)
        scCommand.Parameters(39).Value = If(m_intOrderPalletCount, DBNull.Value)
        scCommand.Parameters(40).Value = m_blnOrderIsFromStore
        scCommand.Parameters(41).Value = If(m_strOrderCreatedSource, DBNull.Value)
        ' Index 42 is the last insert parameter, matching the 43 Add calls in CreateInsert.
        scCommand.Parameters(42).Value = If(m_blnOrderIsSync, DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' Unlike the insert, index 0 here is OrderID, the key in the update's WHERE clause. Every
        ' other index is therefore one higher than in SetParamsInsert: CompanyID is 1, and
        ' OrderIsSync is 43.
        scCommand.Parameters(0).Value = m_intOrderID
        scCommand.Parameters(1).Value = If(m_intCompanyID, DBNull.Value)
        scCommand.Parameters(2).Value = m_intEmployeeID
        scCommand.Parameters(3).Value = If(m_strOrderNo, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_strOrderAccountID, DBNull.Value)
        scCommand.Parameters(5).Value = m_dOrderedDate
        scCommand.Parameters(6).Value = m_dOrderCheckoutDate
        scCommand.Parameters(7).Value = m_blnOrderInactive
        scCommand.Parameters(8).Value = If(m_strOrderInstructions, DBNull.Value)
        scCommand.Parameters(9).Value = m_blnOrderPackaged
        scCommand.Parameters(10).Value = m_blnOrderPickup
        scCommand.Parameters(11).Value = m_blnOrderHalfPackaged
        scCommand.Parameters(12).Value = If(m_strOrderNote, DBNull.Value)
        scCommand.Parameters(13).Value = m_blnOrderDelivery
        scCommand.Parameters(14).Value = m_blnOrderReady
        scCommand.Parameters(15).Value = m_blnOrderExported
        scCommand.Parameters(16).Value = m_intOrderHookCount
        scCommand.Parameters(17).Value = m_intOrderCartonCount
        scCommand.Parameters(18).Value = m_blnOrderSlip
        scCommand.Parameters(19).Value = If(m_dOrderLockDateTime, DBNull.Value)
        scCommand.Parameters(20).Value = m_blnOrderLocked
        scCommand.Parameters(21).Value = If(m_blnOrderUploaded, DBNull.Value)
        scCommand.Parameters(22).Value = If(m_dOrderUpdatePackedDate, DBNull.Value)
        scCommand.Parameters(23).Value = m_intOrderItemsOrdered
        scCommand.Parameters(24).Value = m_intOrderItemsPicked
        scCommand.Parameters(25).Value = If(m_decOrderTotal, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_strCreditInvoiceNum, DBNull.Value)
        scCommand.Parameters(27).Value = If(m_strCreditNote, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_intCreditReasonID, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_intSalesRepID, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_intFreightCompanyID, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_decOrderDiscount, DBNull.Value)
        scCommand.Parameters(32).Value = If(m_intOrdersLocationID, DBNull.Value)
        scCommand.Parameters(33).Value = m_blnOrderPrinted
        scCommand.Parameters(34).Value = If(m_dOrderExportedDate, DBNull.Value)
        scCommand.Parameters(35).Value = If(m_strOrderSource, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_decOrderTotalInc, DBNull.Value)
        scCommand.Parameters(37).Value = If(m_intOrderCreditID, DBNull.Value)
        scCommand.Parameters(38).Value = If(m_intOrderFreshCarton, DBNull.Value)
        scCommand.Parameters(39).Value = If(m_intOrderFrozenCarton, DBNull.Value)
        scCommand.Parameters(40).Value = If(m_intOrderPalletCount, DBNull.Value)
        scCommand.Parameters(41).Value = m_blnOrderIsFromStore
        scCommand.Parameters(42).Value = If(m_strOrderCreatedSource, DBNull.Value)
        scCommand.Parameters(43).Value = If(m_blnOrderIsSync, DBNull.Value)
    End Sub

    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsOrder
        Dim dbRecord As DbSmsOrder = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Only the first row becomes a record; no row gives Nothing, and closing in
                ' Finally discards any further rows.
                If drReader.Read Then dbRecord = New DbSmsOrder(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsOrder)
        Dim lstRecords As New Generic.List(Of DbSmsOrder)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    ' Each row becomes a separate record that starts neither new nor dirty, so it
                    ' can be changed and saved as an update.
                    lstRecords.Add(New DbSmsOrder(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' No size is set, so for NVarChar the provider sizes the parameter from the value.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' This column list fixes the positions the reader constructor reads from 0 to 43;
        ' conditions and sort only narrow or order the rows.
        Dim sql As String = "SELECT [OrderID], [CompanyID], [EmployeeID], [OrderNo], [OrderAccountID], [OrderedDate], [OrderCheckoutDate], [OrderInactive], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderHalfPackaged], [OrderNote], [OrderDelivery], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrdersLocationID], [OrderPrinted], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderCreatedSource], [OrderIsSync]" & vbNewLine & "FROM [Orders]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition gets its own parentheses and the conditions are joined with AND, so
            ' {"a", "b OR c"} yields WHERE (a) AND (b OR c).
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' None of the loaders in this class pass a sort, so result order is left to the server.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' The OUTPUT clause writes the new OrderID into the table variable @Output, and the
        ' closing SELECT returns it as the batch's only result set, which Save reads.
        Dim sql As String = "DECLARE @Output TABLE([OrderID] INT);" & vbNewLine &
            "INSERT INTO [Orders] ([CompanyID], [EmployeeID], [OrderNo], [OrderAccountID], [OrderedDate], [OrderCheckoutDate], [OrderInactive], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderHalfPackaged], [OrderNote], [OrderDelivery], [OrderReady], [OrderExported], [OrderHookCount], [OrderCartonCount], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrdersLocationID], [OrderPrinted], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderCreatedSource], [OrderIsSync])" & vbNewLine &
            "OUTPUT INSERTED.[OrderID] INTO @Output" & vbNewLine &
            "VALUES (@CompanyID, @EmployeeID, @OrderNo, @OrderAccountID, @OrderedDate, @OrderCheckoutDate, @OrderInactive, @OrderInstructions, @OrderPackaged, @OrderPickup, @OrderHalfPackaged, @OrderNote, @OrderDelivery, @OrderReady, @OrderExported, @OrderHookCount, @OrderCartonCount, @OrderSlip, @OrderLockDateTime, @OrderLocked, @OrderUploaded, @OrderUpdatePackedDate, @OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @CreditInvoiceNum, @CreditNote, @CreditReasonID, @SalesRepID, @FreightCompanyID, @OrderDiscount, @OrdersLocationID, @OrderPrinted, @OrderExportedDate, @OrderSource, @OrderTotalInc, @OrderCreditID, @OrderFreshCarton, @OrderFrozenCarton, @OrderPalletCount, @OrderIsFromStore, @OrderCreatedSource, @OrderIsSync);" & vbNewLine &
            "SELECT * FROM @Output"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Added in VALUES order without @OrderID, so that SetParamsInsert's index 0 is CompanyID.
        scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderInactive", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderInstructions", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPackaged", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderPickup", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderDelivery", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderReady", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExported", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderHookCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderCartonCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderSlip", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderLocked", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderUploaded", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderItemsOrdered", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderItemsPicked", SqlDbType.Int)
        ' Money parameters take the Decimal? fields, and SQL Server's money type keeps four
        ' decimal places, so finer values are rounded on the way in.
        scCommand.Parameters.Add("@OrderTotal", SqlDbType.Money)
        scCommand.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@CreditNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@CreditReasonID", SqlDbType.Int)
        scCommand.Parameters.Add("@SalesRepID", SqlDbType.Int)
        scCommand.Parameters.Add("@FreightCompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderDiscount", SqlDbType.Money)
        scCommand.Parameters.Add("@OrdersLocationID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderPrinted", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderSource", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderTotalInc", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderCreditID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderFreshCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderFrozenCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderPalletCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderIsFromStore", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderCreatedSource", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderIsSync", SqlDbType.Bit)
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "UPDATE [Orders]" & vbNewLine &
            "SET [CompanyID] = @CompanyID, [EmployeeID] = @EmployeeID, [OrderNo] = @OrderNo, [OrderAccountID] = @OrderAccountID, [OrderedDate] = @OrderedDate, [OrderCheckoutDate] = @OrderCheckoutDate, [OrderInactive] = @OrderInactive, [OrderInstructions] = @OrderInstructions, [OrderPackaged] = @OrderPackaged, [OrderPickup] = @OrderPickup, [OrderHalfPackaged] = @OrderHalfPackaged, [OrderNote] = @OrderNote, [OrderDelivery] = @OrderDelivery, [OrderReady] = @OrderReady, [OrderExported] = @OrderExported, [OrderHookCount] = @OrderHookCount, [OrderCartonCount] = @OrderCartonCount, [OrderSlip] = @OrderSlip, [OrderLockDateTime] = @OrderLockDateTime, [OrderLocked] = @OrderLocked, [OrderUploaded] = @OrderUploaded, [OrderUpdatePackedDate] = @OrderUpdatePackedDate, [OrderItemsOrdered] = @OrderItemsOrdered, [OrderItemsPicked] = @OrderItemsPicked, [OrderTotal] = @OrderTotal, [CreditInvoiceNum] = @CreditInvoiceNum, [CreditNote] = @CreditNote, [CreditReasonID] = @CreditReasonID, [SalesRepID] = @SalesRepID, [FreightCompanyID] = @FreightCompanyID, [OrderDiscount] = @OrderDiscount, [OrdersLocationID] = @OrdersLocationID, [OrderPrinted] = @OrderPrinted, [OrderExportedDate] = @OrderExportedDate, [OrderSource] = @OrderSource, [OrderTotalInc] = @OrderTotalInc, [OrderCreditID] = @OrderCreditID, [OrderFreshCarton] = @OrderFreshCarton, [OrderFrozenCarton] = @OrderFrozenCarton, [OrderPalletCount] = @OrderPalletCount, [OrderIsFromStore] = @OrderIsFromStore, [OrderCreatedSource] = @OrderCreatedSource, [OrderIsSync] = @OrderIsSync" & vbNewLine &
            "WHERE ([OrderID] = @OrderID)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' @OrderID is added first so that it matches SetParamsUpdate's index 0.
        scCommand.Parameters.Add("@OrderID", SqlDbType.Int)
        scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@EmployeeID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderInactive", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderInstructions", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPackaged", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderPickup", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderDelivery", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderReady", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExported", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderHookCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderCartonCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderSlip", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderLocked", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderUploaded", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderItemsOrdered", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderItemsPicked", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderTotal", SqlDbType.Money)
        scCommand.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@CreditNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@CreditReasonID", SqlDbType.Int)
        scCommand.Parameters.Add("@SalesRepID", SqlDbType.Int)
        scCommand.Parameters.Add("@FreightCompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderDiscount", SqlDbType.Money)
        scCommand.Parameters.Add("@OrdersLocationID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderPrinted", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderSource", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderTotalInc", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderCreditID", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderFreshCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderFrozenCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderPalletCount", SqlDbType.Int)
        scCommand.Parameters.Add("@OrderIsFromStore", SqlDbType.Bit)
        scCommand.Parameters.Add("@OrderCreatedSource", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderIsSync", SqlDbType.Bit)
        Return scCommand
    End Function

End Class ' DbSmsOrder

End Namespace
