Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

''' <summary>
''' Maps one row of the OrdersDetails table to an object that reports property changes and tracks
''' whether it is new or dirty. Reading builds a SELECT with CreateSelect and turns each row into a
''' record through the reader constructor, which reads columns by position. Saving and deleting both
''' go through a session temp table named #Source: it is created, filled by SqlBulkCopy from a
''' DataTable built from the records, joined against OrdersDetails by a MERGE or DELETE, and then
''' dropped. The MERGE output is read back so that inserted records receive their generated
''' OrderDetailsID. The column order of the SELECT, the reader constructor, SetRowMerge,
''' CreateBulkMergeTable and the #Source schema has to stay the same in all five places, and a
''' connection can hold only one #Source at a time.
''' </summary>
Public Class DbSmsOrderDetail
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' A record made here starts as new, so Save always sends it even if no property is set; its
    ''' OrderDetailsID stays 0 until ProcessMerge writes back the key the database produced.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns 0, 1, 2, 4, 8, 10 and 11 are converted without a DBNull check, so a NULL in any
        ' of them makes CInt, CDec or CBool throw InvalidCastException and the whole load fails.
        m_intOrderDetailsID = CInt(drReader(0))
        m_intOrderID = CInt(drReader(1))
        m_intProductID = CInt(drReader(2))
        ' The NULL branch yields Nothing and CStr keeps it as Nothing rather than an empty string,
        ' so SetRowMerge can send it back as DBNull.
        m_strOrderItemType = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))
        m_decItemUnitPrice = CDec(drReader(4))
        ' The explicit New Decimal? gives both branches of If the type Decimal?; with a bare
        ' Decimal in the second branch, If would infer Decimal and turn the NULL branch into 0
        ' instead of Nothing.
        m_decItemQuantity = If(drReader.IsDBNull(5), Nothing, New Decimal?(CDec(drReader(5))))
        m_decOrderItemWeight = If(drReader.IsDBNull(6), Nothing, New Decimal?(CDec(drReader(6))))
        m_decOrderItemQuantity = If(drReader.IsDBNull(7), Nothing, New Decimal?(CDec(drReader(7))))
        m_blnProductPick = CBool(drReader(8))
        m_strPriceChangeReason = CStr(If(drReader.IsDBNull(9), Nothing, drReader(9)))
        m_blnOrderItemWeightBased = CBool(drReader(10))
        m_blnInPickingList = CBool(drReader(11))
        m_strOrderItemNote = CStr(If(drReader.IsDBNull(12), Nothing, drReader(12)))
        m_strOrderItemPickInfo = CStr(If(drReader.IsDBNull(13), Nothing, drReader(13)))
        m_decOrderItemCost = If(drReader.IsDBNull(14), Nothing, New Decimal?(CDec(drReader(14))))
        m_intOrderItemStatusCode = If(drReader.IsDBNull(15), Nothing, New Integer?(CInt(drReader(15))))
        m_blnOrderItemReady = If(drReader.IsDBNull(16), Nothing, New Boolean?(CBool(drReader(16))))
        m_blnOrderItemIsProduced = If(drReader.IsDBNull(17), Nothing, New Boolean?(CBool(drReader(17))))
        m_dOrdersDetailMinBBD = If(drReader.IsDBNull(18), Nothing, New Date?(CDate(drReader(18))))
        m_dOrdersDetailMaxBBD = If(drReader.IsDBNull(19), Nothing, New Date?(CDate(drReader(19))))
        m_strOrdersDetailBatchNo = CStr(If(drReader.IsDBNull(20), Nothing, drReader(20)))
        m_blnOrdersDetailLock = If(drReader.IsDBNull(21), Nothing, New Boolean?(CBool(drReader(21))))
        m_dOrdersDetailLockDate = If(drReader.IsDBNull(22), Nothing, New Date?(CDate(drReader(22))))
        m_strOrdersDetailLockMachine = CStr(If(drReader.IsDBNull(23), Nothing, drReader(23)))
        m_blnOrdersDetailLevelUpdated = If(drReader.IsDBNull(24), Nothing, New Boolean?(CBool(drReader(24))))
        m_intOrdersDetailCartonCount = If(drReader.IsDBNull(25), Nothing, New Integer?(CInt(drReader(25))))
        m_intOrdersDetailCartonPicked = If(drReader.IsDBNull(26), Nothing, New Integer?(CInt(drReader(26))))
        m_lngOrdersDetailOnlineLineID = If(drReader.IsDBNull(27), Nothing, New Long?(CLng(drReader(27))))
        m_strOrdersDetailLotNo = CStr(If(drReader.IsDBNull(28), Nothing, drReader(28)))
    End Sub

    ''' <summary>
    ''' Raised only from the property setters, after the field already holds the new value, so
    ''' handlers that read the property see the change.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Assigned to CommandTimeout, which SqlCommand counts in seconds, so each command may run for
    ''' 30000 s, about 8.3 hours. SqlBulkCopy in UploadToTemp does not use it and keeps its own
    ''' default timeout.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Bit column present in both the DataTable and #Source; the update branch of the MERGE changes
    ''' a matched row only when this column is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    Private m_intOrderDetailsID As Integer
    Private m_intOrderID As Integer
    Private m_intProductID As Integer
    Private m_strOrderItemType As String
    Private m_decItemUnitPrice As Decimal
    Private m_decItemQuantity As Decimal?
    Private m_decOrderItemWeight As Decimal?
    Private m_decOrderItemQuantity As Decimal?
    Private m_blnProductPick As Boolean
    Private m_strPriceChangeReason As String
    Private m_blnOrderItemWeightBased As Boolean
    Private m_blnInPickingList As Boolean
    Private m_strOrderItemNote As String
    Private m_strOrderItemPickInfo As String
    Private m_decOrderItemCost As Decimal?
    Private m_intOrderItemStatusCode As Integer?
    Private m_blnOrderItemReady As Boolean?
    Private m_blnOrderItemIsProduced As Boolean?
    Private m_dOrdersDetailMinBBD As Date?
    Private m_dOrdersDetailMaxBBD As Date?
    Private m_strOrdersDetailBatchNo As String
    Private m_blnOrdersDetailLock As Boolean?
    Private m_dOrdersDetailLockDate As Date?
    Private m_strOrdersDetailLockMachine As String
    Private m_blnOrdersDetailLevelUpdated As Boolean?
    Private m_intOrdersDetailCartonCount As Integer?
    Private m_intOrdersDetailCartonPicked As Integer?
    Private m_lngOrdersDetailOnlineLineID As Long?
    Private m_strOrdersDetailLotNo As String
    ''' <summary>
    ''' Cleared by BulkMerge only after a successful merge; Save picks up a record when this or
    ''' m_blnIsDirty is set.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except OrderDetailsID, and only when the value actually changes; it is
    ''' also sent as the modified flag in column 29 of the merge row.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Its setter raises PropertyChanged but does not mark the record dirty, so ProcessMerge can
    ''' write back a generated key without making a freshly saved record look changed again.
    ''' </summary>
    Public Property OrderDetailsID As Integer
        Get
            Return m_intOrderDetailsID
        End Get
        Set(value As Integer)
            ' Object.Equals boxes both values and compares them by value, so assigning the current
            ' value raises no event.
            If Not Object.Equals(m_intOrderDetailsID, value) Then
                m_intOrderDetailsID = value
                RaisePropertyChanged("OrderDetailsID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The remaining setters follow one pattern: compare, store, mark dirty, then raise the event.
    ''' Assigning an equal value leaves the record out of the next Save.
    ''' </summary>
    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intProductID, value) Then
                m_intProductID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' String comparison is by value, but Nothing and "" are different, so replacing Nothing with
    ''' "" marks the record dirty and the column is saved as an empty string, not NULL.
    ''' </summary>
    Public Property OrderItemType As String
        Get
            Return m_strOrderItemType
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderItemType, value) Then
                m_strOrderItemType = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal equality ignores scale: setting 1.00 when the field holds 1.0 counts as no change,
    ''' so the record stays clean and keeps its stored scale.
    ''' </summary>
    Public Property ItemUnitPrice As Decimal
        Get
            Return m_decItemUnitPrice
        End Get
        Set(value As Decimal)
            If Not Object.Equals(m_decItemUnitPrice, value) Then
                m_decItemUnitPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("ItemUnitPrice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' For Decimal?, two Nothing values are equal, while Nothing and 0 are not; switching between
    ''' them marks the record dirty and raises the event.
    ''' </summary>
    Public Property ItemQuantity As Decimal?
        Get
            Return m_decItemQuantity
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decItemQuantity, value) Then
                m_decItemQuantity = value
                m_blnIsDirty = True
                RaisePropertyChanged("ItemQuantity")
            End If
        End Set
    End Property

    Public Property OrderItemWeight As Decimal?
        Get
            Return m_decOrderItemWeight
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderItemWeight, value) Then
                m_decOrderItemWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemWeight")
            End If
        End Set
    End Property

    Public Property OrderItemQuantity As Decimal?
        Get
            Return m_decOrderItemQuantity
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderItemQuantity, value) Then
                m_decOrderItemQuantity = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemQuantity")
            End If
        End Set
    End Property

    Public Property ProductPick As Boolean
        Get
            Return m_blnProductPick
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnProductPick, value) Then
                m_blnProductPick = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPick")
            End If
        End Set
    End Property

    Public Property PriceChangeReason As String
        Get
            Return m_strPriceChangeReason
        End Get
        Set(value As String)
            If Not Object.Equals(m_strPriceChangeReason, value) Then
                m_strPriceChangeReason = value
                m_blnIsDirty = True
                RaisePropertyChanged("PriceChangeReason")
            End If
        End Set
    End Property

    Public Property OrderItemWeightBased As Boolean
        Get
            Return m_blnOrderItemWeightBased
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderItemWeightBased, value) Then
                m_blnOrderItemWeightBased = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemWeightBased")
            End If
        End Set
    End Property

    Public Property InPickingList As Boolean
        Get
            Return m_blnInPickingList
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnInPickingList, value) Then
                m_blnInPickingList = value
                m_blnIsDirty = True
                RaisePropertyChanged("InPickingList")
            End If
        End Set
    End Property

    Public Property OrderItemNote As String
        Get
            Return m_strOrderItemNote
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderItemNote, value) Then
                m_strOrderItemNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemNote")
            End If
        End Set
    End Property

    Public Property OrderItemPickInfo As String
        Get
            Return m_strOrderItemPickInfo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderItemPickInfo, value) Then
                m_strOrderItemPickInfo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemPickInfo")
            End If
        End Set
    End Property

    Public Property OrderItemCost As Decimal?
        Get
            Return m_decOrderItemCost
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderItemCost, value) Then
                m_decOrderItemCost = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemCost")
            End If
        End Set
    End Property

    Public Property OrderItemStatusCode As Integer?
        Get
            Return m_intOrderItemStatusCode
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrderItemStatusCode, value) Then
                m_intOrderItemStatusCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemStatusCode")
            End If
        End Set
    End Property

    Public Property OrderItemReady As Boolean?
        Get
            Return m_blnOrderItemReady
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnOrderItemReady, value) Then
                m_blnOrderItemReady = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemReady")
            End If
        End Set
    End Property

    Public Property OrderItemIsProduced As Boolean?
        Get
            Return m_blnOrderItemIsProduced
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnOrderItemIsProduced, value) Then
                m_blnOrderItemIsProduced = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemIsProduced")
            End If
        End Set
    End Property

    Public Property OrdersDetailMinBBD As Date?
        Get
            Return m_dOrdersDetailMinBBD
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dOrdersDetailMinBBD, value) Then
                m_dOrdersDetailMinBBD = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailMinBBD")
            End If
        End Set
    End Property

    Public Property OrdersDetailMaxBBD As Date?
        Get
            Return m_dOrdersDetailMaxBBD
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dOrdersDetailMaxBBD, value) Then
                m_dOrdersDetailMaxBBD = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailMaxBBD")
            End If
        End Set
    End Property

    Public Property OrdersDetailBatchNo As String
        Get
            Return m_strOrdersDetailBatchNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrdersDetailBatchNo, value) Then
                m_strOrdersDetailBatchNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailBatchNo")
            End If
        End Set
    End Property

    Public Property OrdersDetailLock As Boolean?
        Get
            Return m_blnOrdersDetailLock
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnOrdersDetailLock, value) Then
                m_blnOrdersDetailLock = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailLock")
            End If
        End Set
    End Property

    Public Property OrdersDetailLockDate As Date?
        Get
            Return m_dOrdersDetailLockDate
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dOrdersDetailLockDate, value) Then
                m_dOrdersDetailLockDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailLockDate")
            End If
        End Set
    End Property

    Public Property OrdersDetailLockMachine As String
        Get
            Return m_strOrdersDetailLockMachine
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrdersDetailLockMachine, value) Then
                m_strOrdersDetailLockMachine = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailLockMachine")
            End If
        End Set
    End Property

    Public Property OrdersDetailLevelUpdated As Boolean?
        Get
            Return m_blnOrdersDetailLevelUpdated
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnOrdersDetailLevelUpdated, value) Then
                m_blnOrdersDetailLevelUpdated = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailLevelUpdated")
            End If
        End Set
    End Property

    Public Property OrdersDetailCartonCount As Integer?
        Get
            Return m_intOrdersDetailCartonCount
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrdersDetailCartonCount, value) Then
                m_intOrdersDetailCartonCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailCartonCount")
            End If
        End Set
    End Property

    Public Property OrdersDetailCartonPicked As Integer?
        Get
            Return m_intOrdersDetailCartonPicked
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrdersDetailCartonPicked, value) Then
                m_intOrdersDetailCartonPicked = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailCartonPicked")
            End If
        End Set
    End Property

    Public Property OrdersDetailOnlineLineID As Long?
        Get
            Return m_lngOrdersDetailOnlineLineID
        End Get
        Set(value As Long?)
            If Not Object.Equals(m_lngOrdersDetailOnlineLineID, value) Then
                m_lngOrdersDetailOnlineLineID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailOnlineLineID")
            End If
        End Set
    End Property

    Public Property OrdersDetailLotNo As String
        Get
            Return m_strOrdersDetailLotNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrdersDetailLotNo, value) Then
                m_strOrdersDetailLotNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersDetailLotNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Total is summed once in the constructor. Because the fields are public, changing Inserted,
    ''' Updated or Deleted afterwards does not change Total. For example, New Changes(2, 3, 0) has
    ''' Total 5.
    ''' </summary>
    Public Structure Changes
        Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer
    End Structure ' Changes

    ''' <summary>
    ''' The order id travels as an Int parameter and no sort is passed, so rows come back in
    ''' whatever order the server returns them; an order with no lines gives an empty list.
    ''' </summary>
    Public Shared Function LoadByOrderID(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsOrderDetail)
        Using scCommand As SqlCommand = CreateSelect({"[OrderID] = @OrderID"}, {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Returns exactly what LoadByOrderID returns for the same arguments.
    ''' </summary>
    Public Shared Function LoadAllByOrderID(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsOrderDetail)
        Return LoadByOrderID(intOrderID, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Only records that are new or dirty reach the database; clean ones are skipped, so their
    ''' flags and keys stay as they are. Delete is passed as False, which means rows in the table
    ''' that are missing from the list are kept. Even when nothing is dirty, the temp table is still
    ''' created and the merge still runs, returning all-zero counts.
    ''' </summary>
    Public Shared Function Save(lstRecords As Generic.List(Of DbSmsOrderDetail), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim llstDirtyRecords As New Generic.LinkedList(Of DbSmsOrderDetail), dbRecord As DbSmsOrderDetail
        For Each dbRecord In lstRecords
            ' The array built from this list fixes each record's position, and that position
            ' becomes its __RecordIndex__ in #Source.
            If dbRecord.m_blnIsNew OrElse dbRecord.m_blnIsDirty Then llstDirtyRecords.AddLast(dbRecord)
        Next dbRecord
        Return BulkMerge(llstDirtyRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes every record given, whatever its flags, matching only on OrderDetailsID. It returns
    ''' the number of rows the DELETE affected and leaves the records' new and dirty flags
    ''' unchanged.
    ''' </summary>
    Public Shared Function Delete(lstRecords As Generic.List(Of DbSmsOrderDetail), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Writes by column position, so the positions must line up with the column order of
    ''' CreateBulkMergeTable. Position 29 carries m_blnIsDirty, so a new record that was never
    ''' edited is sent with flag 0. It is still inserted, because the insert branch ignores the
    ''' flag, but a matched row is updated only when the flag is 1.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow.Item(0) = m_intOrderDetailsID
        drRow.Item(1) = m_intOrderID
        drRow.Item(2) = m_intProductID
        ' The binary If returns the field when it is not Nothing and DBNull.Value otherwise; for
        ' the nullable structures below it yields either the boxed value or DBNull, both of which
        ' the DataRow accepts.
        drRow.Item(3) = If(m_strOrderItemType, DBNull.Value)
        drRow.Item(4) = m_decItemUnitPrice
        drRow.Item(5) = If(m_decItemQuantity, DBNull.Value)
        drRow.Item(6) = If(m_decOrderItemWeight, DBNull.Value)
        drRow.Item(7) = If(m_decOrderItemQuantity, DBNull.Value)
        drRow.Item(8) = m_blnProductPick
        drRow.Item(9) = If(m_strPriceChangeReason, DBNull.Value)
        drRow.Item(10) = m_blnOrderItemWeightBased
        drRow.Item(11) = m_blnInPickingList
        drRow.Item(12) = If(m_strOrderItemNote, DBNull.Value)
        drRow.Item(13) = If(m_strOrderItemPickInfo, DBNull.Value)
        drRow.Item(14) = If(m_decOrderItemCost, DBNull.Value)
        drRow.Item(15) = If(m_intOrderItemStatusCode, DBNull.Value)
        drRow.Item(16) = If(m_blnOrderItemReady, DBNull.Value)
        drRow.Item(17) = If(m_blnOrderItemIsProduced, DBNull.Value)
        drRow.Item(18) = If(m_dOrdersDetailMinBBD, DBNull.Value)
        drRow.Item(19) = If(m_dOrdersDetailMaxBBD, DBNull.Value)
        drRow.Item(20) = If(m_strOrdersDetailBatchNo, DBNull.Value)
        drRow.Item(21) = If(m_blnOrdersDetailLock, DBNull.Value)
        drRow.Item(22) = If(m_dOrdersDetailLockDate, DBNull.Value)
        drRow.Item(23) = If(m_strOrdersDetailLockMachine, DBNull.Value)
        drRow.Item(24) = If(m_blnOrdersDetailLevelUpdated, DBNull.Value)
        drRow.Item(25) = If(m_intOrdersDetailCartonCount, DBNull.Value)
        drRow.Item(26) = If(m_intOrdersDetailCartonPicked, DBNull.Value)
        drRow.Item(27) = If(m_lngOrdersDetailOnlineLineID, DBNull.Value)
        drRow.Item(28) = If(m_strOrdersDetailLotNo, DBNull.Value)
        drRow.Item(29) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Only the key is needed, because BulkDelete joins on OrderDetailsID alone.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow.Item(0) = m_intOrderDetailsID
    End Sub

    ''' <summary>
    ''' Runs create temp, upload, merge and read output in that order, then drops #Source. On any
    ''' failure the exception is caught, the drop is decided, and the exception is rethrown from
    ''' here, so the records' flags are cleared only when every step succeeded.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords() As DbSmsOrderDetail, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim oChanges As Changes
        Dim exError As Exception = Nothing
        ' The names here must equal the DataTable column names, because UploadToTemp maps by name.
        ' __RecordIndex__ has no DataTable column, so the server numbers uploaded rows 0, 1, 2 and
        ' so on as they arrive. This call sits outside the Try, so if creation fails, for example
        ' because #Source already exists on this session, there is nothing to drop.
        CreateSourceTempTable("[OrderDetailsID] INT, [OrderID] INT, [ProductID] INT, [OrderItemType] NVARCHAR(MAX), [ItemUnitPrice] MONEY, [ItemQuantity] DECIMAL(29,9), [OrderItemWeight] DECIMAL(29,9), [OrderItemQuantity] DECIMAL(29,9), [ProductPick] BIT, [PriceChangeReason] NVARCHAR(MAX), [OrderItemWeightBased] BIT, [InPickingList] BIT, [OrderItemNote] NVARCHAR(MAX), [OrderItemPickInfo] NVARCHAR(MAX), [OrderItemCost] MONEY, [OrderItemStatusCode] INT, [OrderItemReady] BIT, [OrderItemIsProduced] BIT, [OrdersDetailMinBBD] DATETIME, [OrdersDetailMaxBBD] DATETIME, [OrdersDetailBatchNo] NVARCHAR(MAX), [OrdersDetailLock] BIT, [OrdersDetailLockDate] DATETIME, [OrdersDetailLockMachine] NVARCHAR(MAX), [OrdersDetailLevelUpdated] BIT, [OrdersDetailCartonCount] INT, [OrdersDetailCartonPicked] INT, [OrdersDetailOnlineLineID] BIGINT, [OrdersDetailLotNo] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL", scConnection, stTransaction)
        Try
            ' The lambda lets the shared upload routine call the protected instance method of each
            ' record.
            UploadToTemp(CreateBulkMergeTable(), atRecords, Sub(dbRecord, drRow) dbRecord.SetRowMerge(drRow), scConnection, stTransaction)
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, scConnection, stTransaction)
                oChanges = ProcessMerge(atRecords, scMerge)
            End Using 'scMerge
        Catch ex As Exception
            ' Captured instead of thrown at once so that the Finally block can decide whether to
            ' drop #Source before the error leaves.
            exError = ex
        Finally
            ' On failure inside a caller's transaction no further command is sent.
            If exError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If exError IsNot Nothing Then Throw exError
        ' Every record in the array is marked clean, including any that the MERGE left unchanged
        ' because its row matched with flag 0.
        For Each dbRecord In atRecords
            dbRecord.m_blnIsNew = False
            dbRecord.m_blnIsDirty = False
        Next dbRecord
        Return oChanges
    End Function

    ''' <summary>
    ''' Follows the same create, upload, run and drop sequence as BulkMerge, with the same rule for
    ''' dropping on failure, but #Source holds only the key.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords() As DbSmsOrderDetail, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        Dim exError As Exception = Nothing
        Dim intRecordsAffected As Integer
        CreateSourceTempTable("[OrderDetailsID] INT", scConnection, stTransaction)
        Try
            ' The single column name must equal the #Source column so that the name-based bulk
            ' copy mapping finds it.
            Dim dtBulkDelete As New DataTable("OrdersDetails")
            dtBulkDelete.Columns.Add("OrderDetailsID", GetType(Integer))
            UploadToTemp(dtBulkDelete, atRecords, Sub(dbRecord, drRow) dbRecord.SetRowDelete(drRow), scConnection, stTransaction)
            ' Records always carry an Integer key, so the source side is never NULL and only the
            ' equality arm matches. A record never saved carries 0 and deletes a row only if one
            ' has key 0.
            Using scDelete As New SqlCommand("DELETE d" & vbNewLine & "FROM [OrdersDetails] d" & vbNewLine & "INNER JOIN [#Source] s ON (((d.[OrderDetailsID] IS NOT NULL AND s.[OrderDetailsID] IS NOT NULL AND d.[OrderDetailsID] = s.[OrderDetailsID]) OR (d.[OrderDetailsID] IS NULL AND s.[OrderDetailsID] IS NULL)))", scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
                intRecordsAffected = scDelete.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            exError = ex
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If exError IsNot Nothing Then Throw exError
        Return intRecordsAffected
    End Function

    ''' <summary>
    ''' Each output row holds the inserted key in column 0, the action in column 1 and the source
    ''' record index in column 2. For example, a record at array position 2 that was inserted and
    ''' given key 57 gets OrderDetailsID = 57. Update rows write back the same key, which the setter
    ''' ignores as no change.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords() As DbSmsOrderDetail, scMerge As SqlCommand) As Changes
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read
                    ' Rows deleted through NOT MATCHED BY SOURCE have no source row, so their
                    ' index is NULL and no record is touched; they are only counted.
                    If Not drReader.IsDBNull(2) Then atRecords(CInt(drReader(2))).OrderDetailsID = CInt(drReader(0))
                    ' MERGE reports $action as INSERT, UPDATE or DELETE; lowering the case lets
                    ' these match the lowercase labels, and any other text is not counted.
                    Select Case (CStr(drReader(1))).ToLower
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Column names equal the #Source column names, as the bulk copy maps columns by name.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        ' Column order must follow SetRowMerge's positions, and the names must follow the #Source
        ' schema. DataColumn allows DBNull by default, which lets the nullable fields go through
        ' as NULL.
        Dim dtMerge As New DataTable("OrdersDetails")
        dtMerge.Columns.Add("OrderDetailsID", GetType(Integer))
        dtMerge.Columns.Add("OrderID", GetType(Integer))
        dtMerge.Columns.Add("ProductID", GetType(Integer))
        dtMerge.Columns.Add("OrderItemType", GetType(String))
        dtMerge.Columns.Add("ItemUnitPrice", GetType(Decimal))
        dtMerge.Columns.Add("ItemQuantity", GetType(Decimal))
        dtMerge.Columns.Add("OrderItemWeight", GetType(Decimal))
        dtMerge.Columns.Add("OrderItemQuantity", GetType(Decimal))
        dtMerge.Columns.Add("ProductPick", GetType(Boolean))
        dtMerge.Columns.Add("PriceChangeReason", GetType(String))
        dtMerge.Columns.Add("OrderItemWeightBased", GetType(Boolean))
        dtMerge.Columns.Add("InPickingList", GetType(Boolean))
        dtMerge.Columns.Add("OrderItemNote", GetType(String))
        dtMerge.Columns.Add("OrderItemPickInfo", GetType(String))
        dtMerge.Columns.Add("OrderItemCost", GetType(Decimal))
        dtMerge.Columns.Add("OrderItemStatusCode", GetType(Integer))
        dtMerge.Columns.Add("OrderItemReady", GetType(Boolean))
        dtMerge.Columns.Add("OrderItemIsProduced", GetType(Boolean))
        dtMerge.Columns.Add("OrdersDetailMinBBD", GetType(Date))
        dtMerge.Columns.Add("OrdersDetailMaxBBD", GetType(Date))
        dtMerge.Columns.Add("OrdersDetailBatchNo", GetType(String))
        dtMerge.Columns.Add("OrdersDetailLock", GetType(Boolean))
        dtMerge.Columns.Add("OrdersDetailLockDate", GetType(Date))
        dtMerge.Columns.Add("OrdersDetailLockMachine", GetType(String))
        dtMerge.Columns.Add("OrdersDetailLevelUpdated", GetType(Boolean))
        dtMerge.Columns.Add("OrdersDetailCartonCount", GetType(Integer))
        dtMerge.Columns.Add("OrdersDetailCartonPicked", GetType(Integer))
        dtMerge.Columns.Add("OrdersDetailOnlineLineID", GetType(Long))
        dtMerge.Columns.Add("OrdersDetailLotNo", GetType(String))
        ' Added last so that it sits at position 29, where SetRowMerge writes the dirty flag.
        dtMerge.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtMerge
    End Function

    ''' <summary>
    ''' Builds a single batch: a MERGE from #Source into OrdersDetails whose clauses depend on the
    ''' three flags, followed by a SELECT of the captured output. The ON predicate matches equal
    ''' keys, and also pairs NULL keys with each other.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "DECLARE @Output TABLE([OrderDetailsID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
            "MERGE INTO [OrdersDetails] AS d" & vbNewLine &
            "USING [#Source] AS s" & vbNewLine &
            "ON (((d.[OrderDetailsID] IS NOT NULL AND s.[OrderDetailsID] IS NOT NULL AND d.[OrderDetailsID] = s.[OrderDetailsID]) OR (d.[OrderDetailsID] IS NULL AND s.[OrderDetailsID] IS NULL)))" & vbNewLine
        ' The insert column list leaves out OrderDetailsID, so the table supplies the key; that
        ' key is returned through INSERTED and written back by ProcessMerge.
        If blnInsert Then
            sql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            sql &= "    THEN INSERT ([OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [OrderItemQuantity], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote], [OrderItemPickInfo], [OrderItemCost], [OrderItemStatusCode], [OrderItemReady], [OrderItemIsProduced], [OrdersDetailMinBBD], [OrdersDetailMaxBBD], [OrdersDetailBatchNo], [OrdersDetailLock], [OrdersDetailLockDate], [OrdersDetailLockMachine], [OrdersDetailLevelUpdated], [OrdersDetailCartonCount], [OrdersDetailCartonPicked], [OrdersDetailOnlineLineID], [OrdersDetailLotNo])" & vbNewLine
            sql &= "    VALUES (s.[OrderID], s.[ProductID], s.[OrderItemType], s.[ItemUnitPrice], s.[ItemQuantity], s.[OrderItemWeight], s.[OrderItemQuantity], s.[ProductPick], s.[PriceChangeReason], s.[OrderItemWeightBased], s.[InPickingList], s.[OrderItemNote], s.[OrderItemPickInfo], s.[OrderItemCost], s.[OrderItemStatusCode], s.[OrderItemReady], s.[OrderItemIsProduced], s.[OrdersDetailMinBBD], s.[OrdersDetailMaxBBD], s.[OrdersDetailBatchNo], s.[OrdersDetailLock], s.[OrdersDetailLockDate], s.[OrdersDetailLockMachine], s.[OrdersDetailLevelUpdated], s.[OrdersDetailCartonCount], s.[OrdersDetailCartonPicked], s.[OrdersDetailOnlineLineID], s.[OrdersDetailLotNo])" & vbNewLine
        End If
        ' When enabled, this deletes every row of OrdersDetails that has no matching #Source row,
        ' across all orders and not only the order being saved. Save passes False.
        If blnDelete Then sql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine & "    THEN DELETE" & vbNewLine
        If blnUpdate Then
            ' Matched rows whose flag is 0 are left alone and produce no output row, so they are
            ' not counted as updates.
            sql &= "WHEN MATCHED AND [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] = 1" & vbNewLine
            sql &= "    THEN UPDATE SET d.[OrderID] = s.[OrderID], d.[ProductID] = s.[ProductID], d.[OrderItemType] = s.[OrderItemType], d.[ItemUnitPrice] = s.[ItemUnitPrice], d.[ItemQuantity] = s.[ItemQuantity], d.[OrderItemWeight] = s.[OrderItemWeight], d.[OrderItemQuantity] = s.[OrderItemQuantity], d.[ProductPick] = s.[ProductPick], d.[PriceChangeReason] = s.[PriceChangeReason], d.[OrderItemWeightBased] = s.[OrderItemWeightBased], d.[InPickingList] = s.[InPickingList], d.[OrderItemNote] = s.[OrderItemNote], d.[OrderItemPickInfo] = s.[OrderItemPickInfo], d.[OrderItemCost] = s.[OrderItemCost], d.[OrderItemStatusCode] = s.[OrderItemStatusCode], d.[OrderItemReady] = s.[OrderItemReady], d.[OrderItemIsProduced] = s.[OrderItemIsProduced], d.[OrdersDetailMinBBD] = s.[OrdersDetailMinBBD], d.[OrdersDetailMaxBBD] = s.[OrdersDetailMaxBBD], d.[OrdersDetailBatchNo] = s.[OrdersDetailBatchNo], d.[OrdersDetailLock] = s.[OrdersDetailLock], d.[OrdersDetailLockDate] = s.[OrdersDetailLockDate], d.[OrdersDetailLockMachine] = s.[OrdersDetailLockMachine], d.[OrdersDetailLevelUpdated] = s.[OrdersDetailLevelUpdated], d.[OrdersDetailCartonCount] = s.[OrdersDetailCartonCount], d.[OrdersDetailCartonPicked] = s.[OrdersDetailCartonPicked], d.[OrdersDetailOnlineLineID] = s.[OrdersDetailOnlineLineID], d.[OrdersDetailLotNo] = s.[OrdersDetailLotNo]" & vbNewLine
        End If
        ' The semicolon ends the MERGE, which SQL Server requires. Sending OUTPUT into @Output and
        ' selecting from it keeps the statement valid even when the target has enabled triggers,
        ' where a bare OUTPUT clause to the client is rejected. The column order here is what
        ' ProcessMerge reads by position.
        sql &= "OUTPUT INSERTED.[OrderDetailsID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        sql &= "SELECT * FROM @Output"
        Return New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' A # table belongs to the session and lasts until it is dropped or the connection closes, so
    ''' a second create on the same open connection fails until the first table is dropped.
    ''' </summary>
    Protected Shared Sub CreateSourceTempTable(strColumns As String, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using scCreateTemp As New SqlCommand("CREATE TABLE [#Source] (" & strColumns & ")", scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
            scCreateTemp.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Fills the table in array order, so row i is record i, then bulk copies it into #Source,
    ''' inside the transaction when one is given. With default options the server generates
    ''' __RecordIndex__ instead of taking it from the client. The DataTable is disposed here, so
    ''' callers must not use it afterwards.
    ''' </summary>
    Protected Shared Sub UploadToTemp(dtSource As DataTable, atRecords() As DbSmsOrderDetail, SetRow As Action(Of DbSmsOrderDetail, DataRow), scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using dtSource
            For Each dbRecord In atRecords
                Dim drRow As DataRow = dtSource.NewRow
                SetRow(dbRecord, drRow)
                dtSource.Rows.Add(drRow)
            Next dbRecord
            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtSource.Columns
                    ' Mapping each column to the same name lets #Source's extra __RecordIndex__
                    ' column stay unmapped and be filled by its identity.
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next dcColumn
                sbcCopy.WriteToServer(dtSource)
            End Using 'sbcCopy
        End Using 'dtSource
    End Sub

    ''' <summary>
    ''' Called on success, and also on failure when there is no caller transaction; after a failure
    ''' inside a transaction, #Source stays on the session.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using scDropTemp As New SqlCommand("DROP TABLE [#Source]", scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
            scDropTemp.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds one record per row through the positional reader constructor, so each one starts
    ''' neither new nor dirty; an empty result gives an empty list.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsOrderDetail)
        Dim lstRecords As New Generic.List(Of DbSmsOrderDetail)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsOrderDetail(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Sets the type explicitly so that the server sees the declared SqlDbType instead of one
    ''' inferred from the value.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Each where clause is raw SQL text wrapped in parentheses and joined with AND; for example,
    ''' {"a", "b"} gives WHERE (a) AND (b). Values belong in aspParams, not in the clause text. The
    ''' select list order is what the reader constructor depends on.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [OrderDetailsID], [OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [OrderItemQuantity], [ProductPick], [PriceChangeReason], [OrderItemWeightBased], [InPickingList], [OrderItemNote], [OrderItemPickInfo], [OrderItemCost], [OrderItemStatusCode], [OrderItemReady], [OrderItemIsProduced], [OrdersDetailMinBBD], [OrdersDetailMaxBBD], [OrdersDetailBatchNo], [OrdersDetailLock], [OrdersDetailLockDate], [OrdersDetailLockMachine], [OrdersDetailLevelUpdated], [OrdersDetailCartonCount], [OrdersDetailCartonPicked], [OrdersDetailOnlineLineID], [OrdersDetailLotNo]" & vbNewLine & "FROM [OrdersDetails]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort terms are joined with commas as given, so each must already be valid ORDER BY text
        ' such as "[ProductID] DESC".
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' A SqlParameter can belong to only one command's collection, so passing the same
        ' instances to a second command that is still alive throws ArgumentException.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsOrderDetail

End Namespace
