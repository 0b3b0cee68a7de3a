' Maps rows of the OrdersDelivery SQL Server table to objects and writes them back, either one
' record at a time or in bulk. Single-record Save and Delete choose INSERT, UPDATE or DELETE from
' two flags: a new flag, set True only by the public constructor, and a dirty flag, set by the
' property setters. Both flags are cleared once the command has run. Bulk Save, Sync and Delete
' stage records into a session temp table named #Source with SqlBulkCopy, run one MERGE or joined
' DELETE against it, then drop it. Reading, parameter binding, staging rows and the MERGE text all
' rely on one fixed column order, which the Ordinals class also records. Every command built here
' shares the caller's connection and optional transaction, and the async methods follow the same
' steps as the sync ones.
Imports System.Data.SqlClient
Imports System.ComponentModel

Namespace Global.Valtatia.SMSOrders
Partial Public Class DbSmsOrderDelivery : Implements INotifyPropertyChanged

   ''' <summary>
   ''' Assigned to each command's CommandTimeout, which ADO.NET measures in seconds, so a command
   ''' may run up to 30000 seconds before the client stops waiting. The SqlBulkCopy uploads do not
   ''' use it and keep the bulk copy's own default timeout.
   ''' </summary>
   Public Const SQLTIMEOUT As Int32 = 30000 'Timeout value for all SQL commands


   ''' <summary>
   ''' Raised by the setters only when a value actually changes, with the property name as the
   ''' argument. Assigning the value a property already holds therefore refreshes no binding.
   ''' </summary>
   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

   'Data Field(s)
   Private m_gOrderDeliveryID As Guid
   Private m_intOrderID As Integer
   ''' <summary>
   ''' Nullable fields here and below stand for columns that may hold NULL. The reader constructor
   ''' turns DBNull into an empty Nullable, and the parameter and staging-row writers turn an empty
   ''' Nullable back into DBNull.Value.
   ''' </summary>
   Private m_lngOnlineOrderID As System.Nullable(Of Int64)
   Private m_strOrderDeliveryEmail As String
   Private m_strOrderDeliveryCompanyName As String
   Private m_strOrderDeliveryFirstName As String
   Private m_strOrderDeliveryLastName As String
   Private m_strOrderDeliveryAddress1 As String
   Private m_strOrderDeliveryAddress2 As String
   Private m_strOrderDeliveryCity As String
   Private m_strOrderDeliveryState As String
   Private m_strOrderDeliveryCountry As String
   Private m_strOrderDeliveryPostcode As String
   Private m_strOrderDeliveryPhone As String
   Private m_blnOrderDeliveryAllowMarketing As Boolean
   Private m_blnOrderDeliveryCompleted As System.Nullable(Of Boolean)
   Private m_blnOrderDeliveryPaid As System.Nullable(Of Boolean)
   Private m_strOrderDeliveryPaymentReference As String
   Private m_decOrderDeliveryPaymentAmount As System.Nullable(Of Decimal)

   'Record Status
   Private m_blnIsNew As Boolean
   ''' <summary>
   ''' Together with m_blnIsNew this flag drives Save: new means insert, dirty but not new means
   ''' update, and neither means no database call. A record built from a reader starts with both
   ''' flags False, since that constructor sets neither.
   ''' </summary>
   Private m_blnIsDirty As Boolean

   ''' <summary>
   ''' Primary key used by every WHERE, by the MERGE ON clause and by the bulk delete join in this
   ''' class. Unlike every other setter, this one raises PropertyChanged without setting the dirty
   ''' flag. On a loaded record, a change to this key alone therefore does not make Save issue an
   ''' UPDATE.
   ''' </summary>
   Public Property [OrderDeliveryID] As Guid
      Get
         Return m_gOrderDeliveryID
      End Get
      Set(ByVal value As Guid)
         ' Object.Equals boxes both sides and compares them by value. Assigning the current value
         ' is a no-op: no dirty flag and no event.
         If Not Object.Equals(m_gOrderDeliveryID, value) Then
            m_gOrderDeliveryID = value
            RaisePropertyChanged("OrderDeliveryID")
         End If
      End Set
   End Property

   Public Property [OrderID] As Integer
      Get
         Return m_intOrderID
      End Get
      Set(ByVal value As Integer)
         If Not Object.Equals(m_intOrderID, value) Then
            m_intOrderID = value
            ' Any real change marks the record dirty. Save on an already stored record then runs a
            ' full UPDATE of all nineteen columns, not just the one that changed.
            m_blnIsDirty = True
            RaisePropertyChanged("OrderID")
         End If
      End Set
   End Property

   Public Property [OnlineOrderID] As System.Nullable(Of Int64)
      Get
         Return m_lngOnlineOrderID
      End Get
      Set(ByVal value As System.Nullable(Of Int64))
         ' Object.Equals on two boxed Nullable values treats two empty values as equal and an
         ' empty value as unequal to any number. Switching between Nothing and 0 therefore counts
         ' as a change and sets the dirty flag.
         If Not Object.Equals(m_lngOnlineOrderID, value) Then
            m_lngOnlineOrderID = value
            m_blnIsDirty = True
            RaisePropertyChanged("OnlineOrderID")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryEmail] As String
      Get
         Return m_strOrderDeliveryEmail
      End Get
      Set(ByVal value As String)
         ' String comparison here is ordinal and case-sensitive, so a change only in letter case
         ' marks the record dirty. The bulk MERGE instead compares strings under the database
         ' collation.
         If Not Object.Equals(m_strOrderDeliveryEmail, value) Then
            m_strOrderDeliveryEmail = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryEmail")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryCompanyName] As String
      Get
         Return m_strOrderDeliveryCompanyName
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryCompanyName, value) Then
            m_strOrderDeliveryCompanyName = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryCompanyName")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryFirstName] As String
      Get
         Return m_strOrderDeliveryFirstName
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryFirstName, value) Then
            m_strOrderDeliveryFirstName = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryFirstName")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryLastName] As String
      Get
         Return m_strOrderDeliveryLastName
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryLastName, value) Then
            m_strOrderDeliveryLastName = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryLastName")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryAddress1] As String
      Get
         Return m_strOrderDeliveryAddress1
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryAddress1, value) Then
            m_strOrderDeliveryAddress1 = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryAddress1")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryAddress2] As String
      Get
         Return m_strOrderDeliveryAddress2
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryAddress2, value) Then
            m_strOrderDeliveryAddress2 = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryAddress2")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryCity] As String
      Get
         Return m_strOrderDeliveryCity
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryCity, value) Then
            m_strOrderDeliveryCity = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryCity")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryState] As String
      Get
         Return m_strOrderDeliveryState
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryState, value) Then
            m_strOrderDeliveryState = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryState")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryCountry] As String
      Get
         Return m_strOrderDeliveryCountry
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryCountry, value) Then
            m_strOrderDeliveryCountry = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryCountry")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryPostcode] As String
      Get
         Return m_strOrderDeliveryPostcode
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryPostcode, value) Then
            m_strOrderDeliveryPostcode = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryPostcode")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryPhone] As String
      Get
         Return m_strOrderDeliveryPhone
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryPhone, value) Then
            m_strOrderDeliveryPhone = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryPhone")
         End If
      End Set
   End Property

   ''' <summary>
   ''' Non-nullable, so a new record holds False until set, and the insert, update and merge paths
   ''' always send a definite bit for it.
   ''' </summary>
   Public Property [OrderDeliveryAllowMarketing] As Boolean
      Get
         Return m_blnOrderDeliveryAllowMarketing
      End Get
      Set(ByVal value As Boolean)
         If Not Object.Equals(m_blnOrderDeliveryAllowMarketing, value) Then
            m_blnOrderDeliveryAllowMarketing = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryAllowMarketing")
         End If
      End Set
   End Property

   ''' <summary>
   ''' A Nullable Boolean, so this property has three states: True, False and empty. Empty is
   ''' written to the database as NULL rather than False.
   ''' </summary>
   Public Property [OrderDeliveryCompleted] As System.Nullable(Of Boolean)
      Get
         Return m_blnOrderDeliveryCompleted
      End Get
      Set(ByVal value As System.Nullable(Of Boolean))
         If Not Object.Equals(m_blnOrderDeliveryCompleted, value) Then
            m_blnOrderDeliveryCompleted = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryCompleted")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryPaid] As System.Nullable(Of Boolean)
      Get
         Return m_blnOrderDeliveryPaid
      End Get
      Set(ByVal value As System.Nullable(Of Boolean))
         If Not Object.Equals(m_blnOrderDeliveryPaid, value) Then
            m_blnOrderDeliveryPaid = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryPaid")
         End If
      End Set
   End Property

   ''' <summary>
   ''' The one string property whose Nothing value is written as NULL. The other strings are passed
   ''' to the database as they are held.
   ''' </summary>
   Public Property [OrderDeliveryPaymentReference] As String
      Get
         Return m_strOrderDeliveryPaymentReference
      End Get
      Set(ByVal value As String)
         If Not Object.Equals(m_strOrderDeliveryPaymentReference, value) Then
            m_strOrderDeliveryPaymentReference = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryPaymentReference")
         End If
      End Set
   End Property

   Public Property [OrderDeliveryPaymentAmount] As System.Nullable(Of Decimal)
      Get
         Return m_decOrderDeliveryPaymentAmount
      End Get
      Set(ByVal value As System.Nullable(Of Decimal))
         ' Decimal equality compares numeric value, not scale. Setting 1.00 when the field holds
         ' 1.0 is therefore no change and leaves the dirty flag alone.
         If Not Object.Equals(m_decOrderDeliveryPaymentAmount, value) Then
            m_decOrderDeliveryPaymentAmount = value
            m_blnIsDirty = True
            RaisePropertyChanged("OrderDeliveryPaymentAmount")
         End If
      End Set
   End Property


   ''' <summary>
   ''' The only way to get a record with the new flag set. The first Save of such a record always
   ''' runs an INSERT, even if no property was assigned. A Delete called before that Save sends
   ''' nothing to the database.
   ''' </summary>
   Public Sub New()
      'Used to construct a new object
      m_blnIsNew = True
   End Sub

   ''' <summary>
   ''' Copies one row of a reader positioned on a result shaped like CreateSelect's column list,
   ''' reading each column by its Ordinals position. The columns read without an IsDBNull check
   ''' (order ID, email, company, names, address parts, phone and the marketing flag) must hold
   ''' non-NULL values, since converting DBNull to Int32, String or Boolean fails. Both status flags
   ''' keep their False defaults, so the object counts as stored and unchanged.
   ''' </summary>
   Protected Sub New(drReader As SqlDataReader)
      'Used to create a class from a data reader

      'Hydrate object
      Me.m_gOrderDeliveryID = If(drReader(Ordinals.OrderDeliveryID) Is Nothing, Nothing, CType(drReader(Ordinals.OrderDeliveryID), Guid))
      Me.m_intOrderID = CType(drReader(Ordinals.OrderID), Int32)
      ' Nullable columns are tested with IsDBNull first and mapped to an empty Nullable. A NULL
      ' OnlineOrderID therefore reads back as Nothing instead of failing the Int64 cast.
      Me.m_lngOnlineOrderID = If(drReader.IsDBNull(Ordinals.OnlineOrderID), New System.Nullable(Of Int64), CType(drReader(Ordinals.OnlineOrderID), Int64))
      Me.m_strOrderDeliveryEmail = CType(drReader(Ordinals.OrderDeliveryEmail), String)
      Me.m_strOrderDeliveryCompanyName = CType(drReader(Ordinals.OrderDeliveryCompanyName), String)
      Me.m_strOrderDeliveryFirstName = CType(drReader(Ordinals.OrderDeliveryFirstName), String)
      Me.m_strOrderDeliveryLastName = CType(drReader(Ordinals.OrderDeliveryLastName), String)
      Me.m_strOrderDeliveryAddress1 = CType(drReader(Ordinals.OrderDeliveryAddress1), String)
      Me.m_strOrderDeliveryAddress2 = CType(drReader(Ordinals.OrderDeliveryAddress2), String)
      Me.m_strOrderDeliveryCity = CType(drReader(Ordinals.OrderDeliveryCity), String)
      Me.m_strOrderDeliveryState = CType(drReader(Ordinals.OrderDeliveryState), String)
      Me.m_strOrderDeliveryCountry = CType(drReader(Ordinals.OrderDeliveryCountry), String)
      Me.m_strOrderDeliveryPostcode = CType(drReader(Ordinals.OrderDeliveryPostcode), String)
      Me.m_strOrderDeliveryPhone = CType(drReader(Ordinals.OrderDeliveryPhone), String)
      Me.m_blnOrderDeliveryAllowMarketing = CType(drReader(Ordinals.OrderDeliveryAllowMarketing), Boolean)
      ' The completed and paid bits follow the same pattern, so NULL, False and True stay distinct
      ' after loading.
      Me.m_blnOrderDeliveryCompleted = If(drReader.IsDBNull(Ordinals.OrderDeliveryCompleted), New System.Nullable(Of Boolean), CType(drReader(Ordinals.OrderDeliveryCompleted), Boolean))
      Me.m_blnOrderDeliveryPaid = If(drReader.IsDBNull(Ordinals.OrderDeliveryPaid), New System.Nullable(Of Boolean), CType(drReader(Ordinals.OrderDeliveryPaid), Boolean))
      ' DBNull becomes Nothing before the String conversion. SetParamsInsert, SetParamsUpdate and
      ' SetRowMerge map Nothing back to DBNull.Value, so NULL survives a load and save round trip.
      Me.m_strOrderDeliveryPaymentReference = CType(If(drReader.IsDBNull(Ordinals.OrderDeliveryPaymentReference), Nothing, drReader(Ordinals.OrderDeliveryPaymentReference)), String)
      ' The explicit empty Nullable keeps both branches of If typed as Nullable(Of Decimal). A
      ' NULL amount then stays empty rather than becoming zero.
      Me.m_decOrderDeliveryPaymentAmount = If(drReader.IsDBNull(Ordinals.OrderDeliveryPaymentAmount), New System.Nullable(Of Decimal)(), CType(drReader(Ordinals.OrderDeliveryPaymentAmount), Decimal))

   End Sub

   ''' <summary>
   ''' Each setter passes a literal property name here. These names must match the public property
   ''' names for bindings to react.
   ''' </summary>
   Private Sub RaisePropertyChanged(strPropertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
   End Sub


   ''' <summary>
   ''' Fills the parameters by position, so indexes 0 to 18 must follow the order in which
   ''' CreateInsert adds them. Reordering one list without the other binds values to the wrong
   ''' columns. Empty nullable fields and a Nothing payment reference become DBNull.Value; the other
   ''' strings are passed exactly as held.
   ''' </summary>
   Private Sub SetParamsInsert(scCommand As SqlCommand)
      'Called before executing insert command

      scCommand.Parameters(0).Value = Me.m_gOrderDeliveryID
      scCommand.Parameters(1).Value = Me.m_intOrderID
      ' CType to Object gives both branches of If the common type Object. A Nullable that has a
      ' value boxes to a plain Int64, which the BigInt parameter accepts.
      scCommand.Parameters(2).Value = If(Me.m_lngOnlineOrderID Is Nothing, DBNull.Value, CType(Me.m_lngOnlineOrderID, Object))
      scCommand.Parameters(3).Value = Me.m_strOrderDeliveryEmail
      scCommand.Parameters(4).Value = Me.m_strOrderDeliveryCompanyName
      scCommand.Parameters(5).Value = Me.m_strOrderDeliveryFirstName
      scCommand.Parameters(6).Value = Me.m_strOrderDeliveryLastName
      scCommand.Parameters(7).Value = Me.m_strOrderDeliveryAddress1
      scCommand.Parameters(8).Value = Me.m_strOrderDeliveryAddress2
      scCommand.Parameters(9).Value = Me.m_strOrderDeliveryCity
      scCommand.Parameters(10).Value = Me.m_strOrderDeliveryState
      scCommand.Parameters(11).Value = Me.m_strOrderDeliveryCountry
      scCommand.Parameters(12).Value = Me.m_strOrderDeliveryPostcode
      scCommand.Parameters(13).Value = Me.m_strOrderDeliveryPhone
      scCommand.Parameters(14).Value = Me.m_blnOrderDeliveryAllowMarketing
      scCommand.Parameters(15).Value = If(Me.m_blnOrderDeliveryCompleted Is Nothing, DBNull.Value, CType(Me.m_blnOrderDeliveryCompleted, Object))
      scCommand.Parameters(16).Value = If(Me.m_blnOrderDeliveryPaid Is Nothing, DBNull.Value, CType(Me.m_blnOrderDeliveryPaid, Object))
      ' The two-argument If returns the string when it is not Nothing and DBNull.Value otherwise.
      scCommand.Parameters(17).Value = If(Me.m_strOrderDeliveryPaymentReference, DBNull.Value)
      scCommand.Parameters(18).Value = If(Me.m_decOrderDeliveryPaymentAmount Is Nothing, DBNull.Value, CType(Me.m_decOrderDeliveryPaymentAmount, Object))

   End Sub

   ''' <summary>
   ''' Same positional contract as SetParamsInsert, against CreateUpdate's parameter list. Parameter
   ''' 0 supplies the key for both the SET clause and the WHERE clause.
   ''' </summary>
   Private Sub SetParamsUpdate(scCommand As SqlCommand)
      'Called before executing update command

      scCommand.Parameters(0).Value = Me.m_gOrderDeliveryID
      scCommand.Parameters(1).Value = Me.m_intOrderID
      scCommand.Parameters(2).Value = If(Me.m_lngOnlineOrderID Is Nothing, DBNull.Value, CType(Me.m_lngOnlineOrderID, Object))
      scCommand.Parameters(3).Value = Me.m_strOrderDeliveryEmail
      scCommand.Parameters(4).Value = Me.m_strOrderDeliveryCompanyName
      scCommand.Parameters(5).Value = Me.m_strOrderDeliveryFirstName
      scCommand.Parameters(6).Value = Me.m_strOrderDeliveryLastName
      scCommand.Parameters(7).Value = Me.m_strOrderDeliveryAddress1
      scCommand.Parameters(8).Value = Me.m_strOrderDeliveryAddress2
      scCommand.Parameters(9).Value = Me.m_strOrderDeliveryCity
      scCommand.Parameters(10).Value = Me.m_strOrderDeliveryState
      scCommand.Parameters(11).Value = Me.m_strOrderDeliveryCountry
      scCommand.Parameters(12).Value = Me.m_strOrderDeliveryPostcode
      scCommand.Parameters(13).Value = Me.m_strOrderDeliveryPhone
      scCommand.Parameters(14).Value = Me.m_blnOrderDeliveryAllowMarketing
      scCommand.Parameters(15).Value = If(Me.m_blnOrderDeliveryCompleted Is Nothing, DBNull.Value, CType(Me.m_blnOrderDeliveryCompleted, Object))
      scCommand.Parameters(16).Value = If(Me.m_blnOrderDeliveryPaid Is Nothing, DBNull.Value, CType(Me.m_blnOrderDeliveryPaid, Object))
      scCommand.Parameters(17).Value = If(Me.m_strOrderDeliveryPaymentReference, DBNull.Value)
      scCommand.Parameters(18).Value = If(Me.m_decOrderDeliveryPaymentAmount Is Nothing, DBNull.Value, CType(Me.m_decOrderDeliveryPaymentAmount, Object))

   End Sub

   ''' <summary>
   ''' Only the key is needed, since CreateDelete declares a single parameter.
   ''' </summary>
   Private Sub SetParamsDelete(scCommand As SqlCommand)
      'Called before executing delete command

      scCommand.Parameters(0).Value = Me.m_gOrderDeliveryID

   End Sub


   ' ============================================================================
   ' Bulk Functions
   ' ============================================================================

   Private Sub SetRowMerge(drRow As DataRow)

      ' Writes columns by position, so positions 0 to 18 must match the order CreateBulkMergeTable
      ' declares. During the bulk copy the columns are then mapped by name into #Source. Empty
      ' nullable fields and a Nothing payment reference are stored as DBNull.Value, which the copy
      ' sends as NULL.
      drRow(0) = Me.m_gOrderDeliveryID
      drRow(1) = Me.m_intOrderID
      drRow(2) = If(Me.m_lngOnlineOrderID Is Nothing, DBNull.Value, CType(Me.m_lngOnlineOrderID, Object))
      drRow(3) = Me.m_strOrderDeliveryEmail
      drRow(4) = Me.m_strOrderDeliveryCompanyName
      drRow(5) = Me.m_strOrderDeliveryFirstName
      drRow(6) = Me.m_strOrderDeliveryLastName
      drRow(7) = Me.m_strOrderDeliveryAddress1
      drRow(8) = Me.m_strOrderDeliveryAddress2
      drRow(9) = Me.m_strOrderDeliveryCity
      drRow(10) = Me.m_strOrderDeliveryState
      drRow(11) = Me.m_strOrderDeliveryCountry
      drRow(12) = Me.m_strOrderDeliveryPostcode
      drRow(13) = Me.m_strOrderDeliveryPhone
      drRow(14) = Me.m_blnOrderDeliveryAllowMarketing
      drRow(15) = If(Me.m_blnOrderDeliveryCompleted Is Nothing, DBNull.Value, CType(Me.m_blnOrderDeliveryCompleted, Object))
      drRow(16) = If(Me.m_blnOrderDeliveryPaid Is Nothing, DBNull.Value, CType(Me.m_blnOrderDeliveryPaid, Object))
      drRow(17) = If(Me.m_strOrderDeliveryPaymentReference, DBNull.Value)
      drRow(18) = If(Me.m_decOrderDeliveryPaymentAmount Is Nothing, DBNull.Value, CType(Me.m_decOrderDeliveryPaymentAmount, Object))

   End Sub

   ''' <summary>
   ''' Fills the single column of CreateBulkDeleteTable's row with this record's key.
   ''' </summary>
   Private Sub SetRowDelete(drRow As DataRow)

      drRow(0) = Me.m_gOrderDeliveryID

   End Sub


   ''' <summary>
   ''' Selects every row with no filter and no ordering, so the list order is whatever the server
   ''' returns. An empty table yields an empty list, not Nothing. Each record returned is flagged as
   ''' stored and clean.
   ''' </summary>
   Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsOrderDelivery)

      ' Load the command
      Using cmdToExecute As SqlCommand = DbSmsOrderDelivery.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
         ' Execute query
         Return DbSmsOrderDelivery.LoadFromCommandList(cmdToExecute)
      End Using

   End Function

   ''' <summary>
   ''' Filters on the key with a typed uniqueidentifier parameter. Returns the first matching row,
   ''' or Nothing when no row matches.
   ''' </summary>
   Public Shared Function LoadByID(ByVal gOrderDeliveryID As Guid, _
                                   ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsOrderDelivery

      'Load the command
      Using cmdToExecute As SqlCommand = DbSmsOrderDelivery.CreateSelect( _
                                         New String() {"[OrderDeliveryID] = @OrderDeliveryID"}, _
                                         New SqlParameter() {DbSmsOrderDelivery.CreateParam("@OrderDeliveryID", SqlDbType.UniqueIdentifier, gOrderDeliveryID)}, _
                                         Nothing, scConnection, stTransaction)

         ' Execute query
         Return DbSmsOrderDelivery.LoadFromCommand(cmdToExecute)

      End Using

   End Function

   ''' <summary>
   ''' Chooses the statement from the flags. A new record is inserted with all nineteen columns. A
   ''' stored dirty record is updated with all columns, keyed by OrderDeliveryID. A clean stored
   ''' record causes no database call. If ExecuteNonQuery throws, the flag reset after it is
   ''' skipped, so the record keeps its state and can be saved again.
   ''' </summary>
   Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

      If m_blnIsNew Then

         'Insert
         Using cmd As SqlCommand = DbSmsOrderDelivery.CreateInsert(scConnection, stTransaction)
            'Set params
            SetParamsInsert(cmd)
            'execute query
            cmd.ExecuteNonQuery()
            'Update state
            m_blnIsNew = False
            ' The flags are cleared as soon as the command has run. Inside a caller's transaction
            ' that later rolls back, the record still reads as saved.
            m_blnIsDirty = False
         End Using

      ElseIf m_blnIsDirty Then

         'Update
         Using cmd As SqlCommand = DbSmsOrderDelivery.CreateUpdate(scConnection, stTransaction)
            'Set params
            SetParamsUpdate(cmd)
            'execute query
            cmd.ExecuteNonQuery()
            'Update state
            m_blnIsNew = False
            m_blnIsDirty = False
         End Using

      End If

   End Sub

   ''' <summary>
   ''' Only records that are not new are deleted by key, since a new record has never been written.
   ''' The status flags are left unchanged after the delete.
   ''' </summary>
   Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

      If Not m_blnIsNew Then
         'Delete
         Using cmd As SqlCommand = DbSmsOrderDelivery.CreateDelete(scConnection, stTransaction)
            'Set params
            SetParamsDelete(cmd)
            'execute query
            cmd.ExecuteNonQuery()
         End Using
      End If

   End Sub


   ''' <summary>
   ''' Stages only new or dirty records and runs a MERGE that can insert and update but never
   ''' delete. It returns counts of the rows the server actually touched. Example: three records,
   ''' one new and two clean, upload only the new one and return Inserted 1, Total 1. Records that
   ''' were passed over keep their flags; staged ones are marked stored and clean.
   ''' </summary>
   Public Shared Function Save(ByVal lstRecords As List(Of DbSmsOrderDelivery), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsOrderDelivery.Changes

      'Save only new or dirty records
      Dim daData As New LinkedList(Of DbSmsOrderDelivery)
      For Each daRecord In lstRecords
         ' A record flagged new whose key already exists in the table is not inserted twice. The
         ' MERGE matches it on the key and updates the row only if some column differs.
         If daRecord.m_blnIsNew OrElse daRecord.m_blnIsDirty Then daData.AddLast(daRecord)
      Next

      'Call the Bulk Merge method with Inserts and Updates but No Deletes
      Return BulkMerge(daData.ToArray(), True, True, False, scConnection, stTransaction)

   End Function

   ''' <summary>
   ''' Sends the whole list, clean records included, and lets the MERGE delete every OrdersDelivery
   ''' row whose key is absent from it, because no partition fields narrow the delete. Example:
   ''' table rows A, B and C synced with records A and D inserts D, updates A only if a column
   ''' differs, and deletes B and C, giving Inserted 1 and Deleted 2. An empty list deletes every
   ''' row of the table.
   ''' </summary>
   Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsOrderDelivery), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsOrderDelivery.Changes

      'Call the Bulk Merge method with Inserts, Updates and Deletes
      Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

   End Function

   ''' <summary>
   ''' Deletes by key in one statement and returns the server's affected-row count. Keys with no
   ''' matching row add nothing to the count, and the records in the list keep their flags.
   ''' </summary>
   Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsOrderDelivery), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

      'Delete records and return number of records that were deleted
      Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

   End Function


   ''' <summary>
   ''' Shared by Save and Sync. It creates #Source, uploads the records, runs the MERGE built from
   ''' the three switches and reads its output into counts. It then drops #Source whether or not the
   ''' merge succeeded. The flags on every passed record are cleared only after the drop has run,
   ''' and only if nothing threw.
   ''' </summary>
   Private Shared Function BulkMerge(ByVal atRecords As DbSmsOrderDelivery(), _
                                     ByVal blnInsert As Boolean, _
                                     ByVal blnUpdate As Boolean, _
                                     ByVal blnDelete As Boolean, _
                                     ByVal scConnection As SqlConnection, _
                                     ByVal stTransaction As SqlTransaction) As DbSmsOrderDelivery.Changes

      'Create the merge source temp table
      DbSmsOrderDelivery.CreateMergeSourceTempTable(scConnection, stTransaction)

      ' Assigned inside the Try. Reaching the final Return means ProcessMerge has completed, since
      ' any exception skips past the Return.
      Dim chChanges As DbSmsOrderDelivery.Changes

      ' The Try begins only after #Source exists. A failure while creating it is therefore not
      ' followed by a drop of a table that was never made.
      Try
         'Load the temp table
         DbSmsOrderDelivery.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

         'Create the bulk merge command
         Using cmdBulk As SqlCommand = DbSmsOrderDelivery.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

            'Execute the bulk merge command
            chChanges = DbSmsOrderDelivery.ProcessMerge(atRecords, cmdBulk, scConnection, stTransaction)

         End Using

      Finally
         'Drop source temp table
         DbSmsOrderDelivery.DropSourceTempTable(scConnection, stTransaction)
      End Try

      'Update records
      For Each M In atRecords
         ' Every staged record is marked stored and clean, including those the MERGE left
         ' untouched because no column differed. Their in-memory state already equals their row.
         M.m_blnIsNew = False
         M.m_blnIsDirty = False
      Next

      ' Holds the counts from ProcessMerge. These are the rows the server reported, not the number
      ' of records passed in.
      Return chChanges

   End Function

   ''' <summary>
   ''' Creates a one-column #Source, bulk copies the keys into it, then deletes every OrdersDelivery
   ''' row joined to a staged key and returns that row count. A key listed twice still removes its
   ''' row only once and counts once.
   ''' </summary>
   Private Shared Function BulkDelete(ByVal atRecords As DbSmsOrderDelivery(), _
                                      ByVal scConnection As SqlConnection, _
                                      ByVal stTransaction As SqlTransaction) As Integer

      'Create the delete source temp table
      DbSmsOrderDelivery.CreateDeleteSourceTempTable(scConnection, stTransaction)

      ' Entered only after #Source has been created, so the Finally always has a table to drop.
      Try

         Dim drRow As DataRow

         'Load the source table
         Using dtTable As DataTable = DbSmsOrderDelivery.CreateBulkDeleteTable()

            ' Rows are added in list order. An empty list uploads nothing, and the delete then
            ' affects no rows and returns 0.
            For Each M In atRecords
               drRow = dtTable.NewRow
               M.SetRowDelete(drRow)
               dtTable.Rows.Add(drRow)
            Next

            'Bulk load into temp table
            Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
               'Set destination table
               bcCopy.DestinationTableName = "#Source"

               'Create column mappings
               For Each C As DataColumn In dtTable.Columns
                  ' Mapping source and destination columns by the same name makes the upload
                  ' independent of where the columns sit in #Source.
                  bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(C.ColumnName, C.ColumnName))
               Next

               'Upload to temp table
               bcCopy.WriteToServer(dtTable)

            End Using

         End Using

         'Create the bulk delete command
         Using cmdBulk As SqlCommand = DbSmsOrderDelivery.CreateBulkDelete(scConnection, stTransaction)

            'Execute the bulk delete command
            Return cmdBulk.ExecuteNonQuery()

         End Using

      Finally
         'Drop source temp table
         DbSmsOrderDelivery.DropSourceTempTable(scConnection, stTransaction)
      End Try

   End Function

   Private Shared Function ProcessMerge(ByVal atRecords As DbSmsOrderDelivery(), _
                                        ByVal scMerge As SqlCommand, _
                                        ByVal scConnection As SqlConnection, _
                                        ByVal stTransaction As SqlTransaction) As DbSmsOrderDelivery.Changes

      ' The counters start at zero, so a merge that touches nothing returns a Changes of all
      ' zeros.
      Dim intInserted As Integer
      Dim intUpdated As Integer
      Dim intDeleted As Integer

      'Execute merge statement
      Using drMerge As SqlDataReader = scMerge.ExecuteReader()
         Try

            Dim strAction As String

            ' The T-SQL $action value is INSERT, UPDATE or DELETE in upper case. Lowering it lets
            ' the Select Case match the lower-case literals; any other text matches no case and is
            ' not counted.
            While drMerge.Read()

               'Check the action taken for the current row
               strAction = CStr(drMerge(0)).ToLower()

               Select Case strAction
                  Case "insert"
                     intInserted += 1

                  Case "update"
                     intUpdated += 1

                  Case "delete"
                     intDeleted += 1

               End Select

            End While

         Finally
            'Close the reader
            drMerge.Close()
         End Try

      End Using

      'Return changes
      Return New Changes(intInserted, intUpdated, intDeleted)

   End Function

   ''' <summary>
   ''' Builds an in-memory table in CreateBulkMergeTable's shape, one row per record in array order.
   ''' It bulk copies that table into #Source inside the caller's transaction. The identity column
   ''' of #Source is not mapped, so the server numbers the staged rows from 0 upward. That number
   ''' comes back in the MERGE output as __RecordIndex__.
   ''' </summary>
   Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbSmsOrderDelivery(), _
                                               ByVal scConnection As SqlConnection, _
                                               ByVal stTransaction As SqlTransaction)

      Dim drRow As DataRow

      'Load the source table
      Using dtTable As DataTable = DbSmsOrderDelivery.CreateBulkMergeTable()

         ' Each record writes its own row through SetRowMerge, so values are read from the private
         ' fields, not through the properties.
         For Each M In atRecords
            drRow = dtTable.NewRow
            M.SetRowMerge(drRow)
            dtTable.Rows.Add(drRow)
         Next

         'Bulk load into temp table
         Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
            'Set destination table
            bcCopy.DestinationTableName = "#Source"

            'Create column mappings
            For Each C As DataColumn In dtTable.Columns
               ' Only the nineteen data columns are mapped, which leaves __RecordIndex__ to its
               ' IDENTITY(0, 1) default.
               bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(C.ColumnName, C.ColumnName))
            Next

            'Upload to temp table
            bcCopy.WriteToServer(dtTable)

         End Using


      End Using

   End Sub


   ''' <summary>
   ''' Creates the session-local staging table the MERGE reads, with one column per table field plus
   ''' __RecordIndex__, an identity starting at 0 and stepping by 1. String columns use the MAX
   ''' forms, and amounts are staged as DECIMAL(29,9), which holds nine decimal places. Only one
   ''' #Source can exist in a session, so this create fails if an earlier one is still there.
   ''' </summary>
   Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
      'Create the command
      Dim strCreateTemp As String = "CREATE TABLE [#Source] (" & _
                                     "[OrderDeliveryID] UNIQUEIDENTIFIER, " & _
                                     "[OrderID] INT, " & _
                                     "[OnlineOrderID] BIGINT, " & _
                                     "[OrderDeliveryEmail] VARCHAR(MAX), " & _
                                     "[OrderDeliveryCompanyName] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryFirstName] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryLastName] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryAddress1] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryAddress2] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryCity] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryState] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryCountry] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryPostcode] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryPhone] VARCHAR(MAX), " & _
                                     "[OrderDeliveryAllowMarketing] BIT, " & _
                                     "[OrderDeliveryCompleted] BIT, " & _
                                     "[OrderDeliveryPaid] BIT, " & _
                                     "[OrderDeliveryPaymentReference] VARCHAR(MAX), " & _
                                     "[OrderDeliveryPaymentAmount] DECIMAL(29,9), " & _
                                     "[__RecordIndex__] BIGINT IDENTITY(0, 1))"

      ' The command joins the caller's transaction, which SqlClient requires when the connection
      ' has a pending local transaction. The temp table then lives until it is dropped or the
      ' session ends.
      Using cmdCreate As New SqlCommand(strCreateTemp, scConnection, stTransaction)
         cmdCreate.CommandTimeout = SQLTIMEOUT
         cmdCreate.ExecuteNonQuery()
      End Using
   End Sub

   ''' <summary>
   ''' Creates the same #Source name as the merge path, with only the key column that the bulk
   ''' delete join needs.
   ''' </summary>
   Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
      'Create the command
      Dim strCreate As String = "CREATE TABLE [#Source] (" & _
                                     "[OrderDeliveryID] UNIQUEIDENTIFIER" & _
                                     ")"

      Using cmdCreate As New SqlCommand(strCreate, scConnection, stTransaction)
         cmdCreate.CommandTimeout = SQLTIMEOUT
         cmdCreate.ExecuteNonQuery()
      End Using
   End Sub

   ''' <summary>
   ''' Drops #Source for both bulk paths. It runs in each Finally, so an error here replaces any
   ''' exception already propagating from the Try.
   ''' </summary>
   Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
      'Create the command
      Dim strDrop As String = "DROP TABLE [#Source]"

      Using cmdDrop As New SqlCommand(strDrop, scConnection, stTransaction)
         cmdDrop.CommandTimeout = SQLTIMEOUT
         cmdDrop.ExecuteNonQuery()
      End Using
   End Sub

   ''' <summary>
   ''' Column names must equal the column names of #Source because SqlBulkCopy maps them by name.
   ''' Their order must match the positions SetRowMerge writes. The DataTable's own name plays no
   ''' part in the copy, whose destination is set to #Source.
   ''' </summary>
   Private Shared Function CreateBulkMergeTable() As DataTable

      Dim dtTable As New DataTable("OrdersDelivery")

      dtTable.Columns.Add("OrderDeliveryID", GetType(Guid))
      dtTable.Columns.Add("OrderID", GetType(Int32))
      dtTable.Columns.Add("OnlineOrderID", GetType(Int64))
      dtTable.Columns.Add("OrderDeliveryEmail", GetType(String))
      dtTable.Columns.Add("OrderDeliveryCompanyName", GetType(String))
      dtTable.Columns.Add("OrderDeliveryFirstName", GetType(String))
      dtTable.Columns.Add("OrderDeliveryLastName", GetType(String))
      dtTable.Columns.Add("OrderDeliveryAddress1", GetType(String))
      dtTable.Columns.Add("OrderDeliveryAddress2", GetType(String))
      dtTable.Columns.Add("OrderDeliveryCity", GetType(String))
      dtTable.Columns.Add("OrderDeliveryState", GetType(String))
      dtTable.Columns.Add("OrderDeliveryCountry", GetType(String))
      dtTable.Columns.Add("OrderDeliveryPostcode", GetType(String))
      dtTable.Columns.Add("OrderDeliveryPhone", GetType(String))
      dtTable.Columns.Add("OrderDeliveryAllowMarketing", GetType(Boolean))
      dtTable.Columns.Add("OrderDeliveryCompleted", GetType(Boolean))
      dtTable.Columns.Add("OrderDeliveryPaid", GetType(Boolean))
      dtTable.Columns.Add("OrderDeliveryPaymentReference", GetType(String))
      dtTable.Columns.Add("OrderDeliveryPaymentAmount", GetType(Decimal))


      Return dtTable

   End Function

   ''' <summary>
   ''' A single Guid column named like the #Source key column, filled by SetRowDelete.
   ''' </summary>
   Private Shared Function CreateBulkDeleteTable() As DataTable

      Dim dtTable As New DataTable("OrdersDelivery")

      dtTable.Columns.Add("OrderDeliveryID", GetType(Guid))

      Return dtTable

   End Function

   ''' <summary>
   ''' Executes the command and builds an object from the first row only. Any further rows are
   ''' ignored, and a result with no rows returns Nothing. The Return inside the Try still runs the
   ''' Finally, so the reader is closed before the value reaches the caller.
   ''' </summary>
   Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsOrderDelivery

      'Execute query
      Using drReader As SqlDataReader = scCommand.ExecuteReader()
         Try

            If drReader.Read() Then
               Return New DbSmsOrderDelivery(drReader)
            Else
               Return Nothing
            End If

         Finally
            'Close reader
            drReader.Close()
         End Try
      End Using

   End Function

   ''' <summary>
   ''' Reads every row into a new object and returns the list, which is empty rather than Nothing
   ''' when there are no rows.
   ''' </summary>
   Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsOrderDelivery)

      Dim lstRecords As New List(Of DbSmsOrderDelivery)

      'Execute query
      Using drReader As SqlDataReader = scCommand.ExecuteReader()
         Try

            While drReader.Read()
               lstRecords.Add(New DbSmsOrderDelivery(drReader))
            End While

         Finally
            'Close reader
            drReader.Close()
         End Try
      End Using

      Return lstRecords

   End Function

   ''' <summary>
   ''' Creates a parameter with an explicit SqlDbType, so the server receives the value as that type
   ''' instead of one inferred from the .NET value.
   ''' </summary>
   Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter

      Dim spParam As New SqlParameter(strName, sdtType)
      spParam.Value = objValue

      Return spParam

   End Function


   Protected Shared Function CreateSelect(ByVal astrWhere As String(), _
                                           ByVal aspParams As SqlParameter(), _
                                           ByVal astrSort As String(), _
                                           ByVal scConnection As SqlConnection, _
                                           ByVal stTransaction As SqlTransaction) As SqlCommand

      'Build command text
      Dim strSelect As String = "SELECT " & _
                                 "[OrderDeliveryID], " & _
                                 "[OrderID], " & _
                                 "[OnlineOrderID], " & _
                                 "[OrderDeliveryEmail], " & _
                                 "[OrderDeliveryCompanyName], " & _
                                 "[OrderDeliveryFirstName], " & _
                                 "[OrderDeliveryLastName], " & _
                                 "[OrderDeliveryAddress1], " & _
                                 "[OrderDeliveryAddress2], " & _
                                 "[OrderDeliveryCity], " & _
                                 "[OrderDeliveryState], " & _
                                 "[OrderDeliveryCountry], " & _
                                 "[OrderDeliveryPostcode], " & _
                                 "[OrderDeliveryPhone], " & _
                                 "[OrderDeliveryAllowMarketing], " & _
                                 "[OrderDeliveryCompleted], " & _
                                 "[OrderDeliveryPaid], " & _
                                 "[OrderDeliveryPaymentReference], " & _
                                 "[OrderDeliveryPaymentAmount]" & vbNewLine & _
                                 "FROM [OrdersDelivery]"


      If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
         ' Each filter is wrapped in parentheses and joined with AND, so an OR inside one filter
         ' stays inside it. Example: the filters "[OrderID] = @OrderID" and "[OrderDeliveryPaid] =
         ' 1" give WHERE ([OrderID] = @OrderID) on one line and AND ([OrderDeliveryPaid] = 1) on
         ' the next.
         strSelect &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
      End If

      If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
         ' Sort entries are joined with commas, and each entry may carry its own direction.
         ' Example: "[OrderID] DESC" and "[OrderDeliveryID]" give ORDER BY [OrderID] DESC,
         ' [OrderDeliveryID].
         strSelect &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
      End If

      'Create select command
      Dim cmdSelect As New SqlCommand(strSelect, scConnection, stTransaction)
      cmdSelect.CommandTimeout = SQLTIMEOUT

      'Add params
      If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
         ' The given parameter objects are added as they are. A parameter that already belongs to
         ' another command's collection cannot be added here.
         cmdSelect.Parameters.AddRange(aspParams)
      End If

      Return cmdSelect

   End Function

   ''' <summary>
   ''' Declares the nineteen parameters with explicit SQL types and no values; SetParamsInsert fills
   ''' positions 0 to 18. No sizes are set, so SqlClient infers each string parameter's size from
   ''' its value at execution.
   ''' </summary>
   Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

      Dim strInsert As String = "INSERT INTO [OrdersDelivery] " & _
                                 "([OrderDeliveryID], [OrderID], [OnlineOrderID], [OrderDeliveryEmail], [OrderDeliveryCompanyName], [OrderDeliveryFirstName], [OrderDeliveryLastName], [OrderDeliveryAddress1], [OrderDeliveryAddress2], [OrderDeliveryCity], [OrderDeliveryState], [OrderDeliveryCountry], [OrderDeliveryPostcode], [OrderDeliveryPhone], [OrderDeliveryAllowMarketing], [OrderDeliveryCompleted], [OrderDeliveryPaid], [OrderDeliveryPaymentReference], [OrderDeliveryPaymentAmount])" & vbNewLine & _
                                 "VALUES (@OrderDeliveryID, @OrderID, @OnlineOrderID, @OrderDeliveryEmail, @OrderDeliveryCompanyName, @OrderDeliveryFirstName, @OrderDeliveryLastName, @OrderDeliveryAddress1, @OrderDeliveryAddress2, @OrderDeliveryCity, @OrderDeliveryState, @OrderDeliveryCountry, @OrderDeliveryPostcode, @OrderDeliveryPhone, @OrderDeliveryAllowMarketing, @OrderDeliveryCompleted, @OrderDeliveryPaid, @OrderDeliveryPaymentReference, @OrderDeliveryPaymentAmount)"


      'Create command object
      Dim scCreated As New SqlCommand(strInsert, scConnection, stTransaction)
      scCreated.CommandTimeout = SQLTIMEOUT

      scCreated.Parameters.Add("@OrderDeliveryID", SqlDbType.UniqueIdentifier)
      scCreated.Parameters.Add("@OrderID", SqlDbType.Int)
      scCreated.Parameters.Add("@OnlineOrderID", SqlDbType.BigInt)
      scCreated.Parameters.Add("@OrderDeliveryEmail", SqlDbType.VarChar)
      scCreated.Parameters.Add("@OrderDeliveryCompanyName", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryFirstName", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryLastName", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryAddress1", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryAddress2", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryCity", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryState", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryCountry", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryPostcode", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryPhone", SqlDbType.VarChar)
      scCreated.Parameters.Add("@OrderDeliveryAllowMarketing", SqlDbType.Bit)
      scCreated.Parameters.Add("@OrderDeliveryCompleted", SqlDbType.Bit)
      scCreated.Parameters.Add("@OrderDeliveryPaid", SqlDbType.Bit)
      scCreated.Parameters.Add("@OrderDeliveryPaymentReference", SqlDbType.VarChar)
      scCreated.Parameters.Add("@OrderDeliveryPaymentAmount", SqlDbType.Decimal)



      Return scCreated

   End Function

   Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

      Dim strUpdate As String = "UPDATE [OrdersDelivery]" & vbNewLine & _
                                 "SET [OrderDeliveryID] = @OrderDeliveryID, [OrderID] = @OrderID, [OnlineOrderID] = @OnlineOrderID, [OrderDeliveryEmail] = @OrderDeliveryEmail, [OrderDeliveryCompanyName] = @OrderDeliveryCompanyName, [OrderDeliveryFirstName] = @OrderDeliveryFirstName, [OrderDeliveryLastName] = @OrderDeliveryLastName, [OrderDeliveryAddress1] = @OrderDeliveryAddress1, [OrderDeliveryAddress2] = @OrderDeliveryAddress2, [OrderDeliveryCity] = @OrderDeliveryCity, [OrderDeliveryState] = @OrderDeliveryState, [OrderDeliveryCountry] = @OrderDeliveryCountry, [OrderDeliveryPostcode] = @OrderDeliveryPostcode, [OrderDeliveryPhone] = @OrderDeliveryPhone, [OrderDeliveryAllowMarketing] = @OrderDeliveryAllowMarketing, [OrderDeliveryCompleted] = @OrderDeliveryCompleted, [OrderDeliveryPaid] = @OrderDeliveryPaid, [OrderDeliveryPaymentReference] = @OrderDeliveryPaymentReference, [OrderDeliveryPaymentAmount] = @OrderDeliveryPaymentAmount" & vbNewLine & _
                                 "WHERE [OrderDeliveryID] = @OrderDeliveryID"

      Dim scCreated As New SqlCommand(strUpdate, scConnection, stTransaction)
      scCreated.CommandTimeout = SQLTIMEOUT

      ' Parameter order must match SetParamsUpdate's indexes exactly, with the key at position 0.
      scCreated.Parameters.Add("@OrderDeliveryID", SqlDbType.UniqueIdentifier)
      scCreated.Parameters.Add("@OrderID", SqlDbType.Int)
      scCreated.Parameters.Add("@OnlineOrderID", SqlDbType.BigInt)
      scCreated.Parameters.Add("@OrderDeliveryEmail", SqlDbType.VarChar)
      scCreated.Parameters.Add("@OrderDeliveryCompanyName", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryFirstName", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryLastName", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryAddress1", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryAddress2", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryCity", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryState", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryCountry", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryPostcode", SqlDbType.NVarChar)
      scCreated.Parameters.Add("@OrderDeliveryPhone", SqlDbType.VarChar)
      scCreated.Parameters.Add("@OrderDeliveryAllowMarketing", SqlDbType.Bit)
      scCreated.Parameters.Add("@OrderDeliveryCompleted", SqlDbType.Bit)
      scCreated.Parameters.Add("@OrderDeliveryPaid", SqlDbType.Bit)
      scCreated.Parameters.Add("@OrderDeliveryPaymentReference", SqlDbType.VarChar)
      scCreated.Parameters.Add("@OrderDeliveryPaymentAmount", SqlDbType.Decimal)



      Return scCreated

   End Function

   ''' <summary>
   ''' Deletes at most the one row with the given key, which SetParamsDelete binds to the single
   ''' parameter.
   ''' </summary>
   Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

      Dim strDelete As String = "DELETE FROM [OrdersDelivery]" & vbNewLine & _
                                 "WHERE [OrderDeliveryID] = @OrderDeliveryID"

      Dim scCreated As New SqlCommand(strDelete, scConnection, stTransaction)
      scCreated.CommandTimeout = SQLTIMEOUT

      scCreated.Parameters.Add("@OrderDeliveryID", SqlDbType.UniqueIdentifier)

      Return scCreated

   End Function

   Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, _
                                           ByVal blnUpdate As Boolean, _
                                           ByVal blnDelete As Boolean, _
                                           ByVal astrPartitionFields As String(), _
                                           ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

      'Declare a table to receive $action
      Dim strMerge As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
                               "MERGE INTO [OrdersDelivery] AS d" & vbNewLine & _
                               "USING [#Source] AS s" & vbNewLine & _
                               "ON (d.[OrderDeliveryID] = s.[OrderDeliveryID])" & vbNewLine

      'Add the condition used to filter the destination table
      If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
         ' Partition fields add equality tests to the ON clause. Example: the field OrderID
         ' appends AND (d.[OrderID] = s.[OrderID]), so a staged row matches only a target row with
         ' the same key and the same order.
         strMerge &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = s.[" & strField & "]").ToArray()) & ")" & vbNewLine
      End If

      'Add the conditions for the different operations
      If blnInsert Then
         'Insert
         strMerge &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
         strMerge &= "    THEN INSERT ([OrderDeliveryID], [OrderID], [OnlineOrderID], [OrderDeliveryEmail], [OrderDeliveryCompanyName], [OrderDeliveryFirstName], [OrderDeliveryLastName], [OrderDeliveryAddress1], [OrderDeliveryAddress2], [OrderDeliveryCity], [OrderDeliveryState], [OrderDeliveryCountry], [OrderDeliveryPostcode], [OrderDeliveryPhone], [OrderDeliveryAllowMarketing], [OrderDeliveryCompleted], [OrderDeliveryPaid], [OrderDeliveryPaymentReference], [OrderDeliveryPaymentAmount])" & vbNewLine
         strMerge &= "    VALUES (s.[OrderDeliveryID], s.[OrderID], s.[OnlineOrderID], s.[OrderDeliveryEmail], s.[OrderDeliveryCompanyName], s.[OrderDeliveryFirstName], s.[OrderDeliveryLastName], s.[OrderDeliveryAddress1], s.[OrderDeliveryAddress2], s.[OrderDeliveryCity], s.[OrderDeliveryState], s.[OrderDeliveryCountry], s.[OrderDeliveryPostcode], s.[OrderDeliveryPhone], s.[OrderDeliveryAllowMarketing], s.[OrderDeliveryCompleted], s.[OrderDeliveryPaid], s.[OrderDeliveryPaymentReference], s.[OrderDeliveryPaymentAmount])" & vbNewLine
      End If
      ' Without this clause, target rows that are absent from #Source stay in place. With it and
      ' no partition fields, every target row whose key is not staged is deleted.
      If blnDelete Then
         'Delete
         If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
            ' With partition fields, only target rows whose fields equal a parameter named @ plus
            ' the field name can be deleted. That requires such parameters on the command, and
            ' CreateBulkMerge itself adds none.
            strMerge &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = @" & strField).ToArray()) & ")" & vbNewLine
         Else
            strMerge &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
         End If
         strMerge &= "    THEN DELETE" & vbNewLine
      End If
      ' A matched row is updated only when at least one column differs. NULL on both sides counts
      ' as equal; NULL against a value counts as different. Unchanged rows yield no output row, so
      ' Updated counts real changes only. Strings compare under COLLATE DATABASE_DEFAULT because
      ' the temp table takes the tempdb default collation, and mixing collations would raise a
      ' conflict. Under a case-insensitive default, a change only in letter case is not treated as
      ' a difference.
      If blnUpdate Then
         'Update
         strMerge &= "WHEN MATCHED AND ((NOT ((d.[OrderDeliveryID] IS NOT NULL AND s.[OrderDeliveryID] IS NOT NULL AND d.[OrderDeliveryID] = s.[OrderDeliveryID]) OR (d.[OrderDeliveryID] IS NULL AND s.[OrderDeliveryID] IS NULL))) OR (NOT ((d.[OrderID] IS NOT NULL AND s.[OrderID] IS NOT NULL AND d.[OrderID] = s.[OrderID]) OR (d.[OrderID] IS NULL AND s.[OrderID] IS NULL))) OR (NOT ((d.[OnlineOrderID] IS NOT NULL AND s.[OnlineOrderID] IS NOT NULL AND d.[OnlineOrderID] = s.[OnlineOrderID]) OR (d.[OnlineOrderID] IS NULL AND s.[OnlineOrderID] IS NULL))) OR (NOT ((d.[OrderDeliveryEmail] IS NOT NULL AND s.[OrderDeliveryEmail] IS NOT NULL AND d.[OrderDeliveryEmail] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryEmail] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryEmail] IS NULL AND s.[OrderDeliveryEmail] IS NULL))) OR (NOT ((d.[OrderDeliveryCompanyName] IS NOT NULL AND s.[OrderDeliveryCompanyName] IS NOT NULL AND d.[OrderDeliveryCompanyName] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryCompanyName] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryCompanyName] IS NULL AND s.[OrderDeliveryCompanyName] IS NULL))) OR (NOT ((d.[OrderDeliveryFirstName] IS NOT NULL AND s.[OrderDeliveryFirstName] IS NOT NULL AND d.[OrderDeliveryFirstName] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryFirstName] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryFirstName] IS NULL AND s.[OrderDeliveryFirstName] IS NULL))) OR (NOT ((d.[OrderDeliveryLastName] IS NOT NULL AND s.[OrderDeliveryLastName] IS NOT NULL AND d.[OrderDeliveryLastName] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryLastName] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryLastName] IS NULL AND s.[OrderDeliveryLastName] IS NULL))) OR (NOT ((d.[OrderDeliveryAddress1] IS NOT NULL AND s.[OrderDeliveryAddress1] IS NOT NULL AND d.[OrderDeliveryAddress1] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryAddress1] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryAddress1] IS NULL AND s.[OrderDeliveryAddress1] IS NULL))) OR (NOT ((d.[OrderDeliveryAddress2] IS NOT NULL AND s.[OrderDeliveryAddress2] IS NOT NULL AND d.[OrderDeliveryAddress2] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryAddress2] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryAddress2] IS NULL AND s.[OrderDeliveryAddress2] IS NULL))) OR (NOT ((d.[OrderDeliveryCity] IS NOT NULL AND s.[OrderDeliveryCity] IS NOT NULL AND d.[OrderDeliveryCity] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryCity] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryCity] IS NULL AND s.[OrderDeliveryCity] IS NULL))) OR (NOT ((d.[OrderDeliveryState] IS NOT NULL AND s.[OrderDeliveryState] IS NOT NULL AND d.[OrderDeliveryState] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryState] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryState] IS NULL AND s.[OrderDeliveryState] IS NULL))) OR (NOT ((d.[OrderDeliveryCountry] IS NOT NULL AND s.[OrderDeliveryCountry] IS NOT NULL AND d.[OrderDeliveryCountry] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryCountry] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryCountry] IS NULL AND s.[OrderDeliveryCountry] IS NULL))) OR (NOT ((d.[OrderDeliveryPostcode] IS NOT NULL AND s.[OrderDeliveryPostcode] IS NOT NULL AND d.[OrderDeliveryPostcode] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryPostcode] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryPostcode] IS NULL AND s.[OrderDeliveryPostcode] IS NULL))) OR (NOT ((d.[OrderDeliveryPhone] IS NOT NULL AND s.[OrderDeliveryPhone] IS NOT NULL AND d.[OrderDeliveryPhone] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryPhone] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryPhone] IS NULL AND s.[OrderDeliveryPhone] IS NULL))) OR (NOT ((d.[OrderDeliveryAllowMarketing] IS NOT NULL AND s.[OrderDeliveryAllowMarketing] IS NOT NULL AND d.[OrderDeliveryAllowMarketing] = s.[OrderDeliveryAllowMarketing]) OR (d.[OrderDeliveryAllowMarketing] IS NULL AND s.[OrderDeliveryAllowMarketing] IS NULL))) OR (NOT ((d.[OrderDeliveryCompleted] IS NOT NULL AND s.[OrderDeliveryCompleted] IS NOT NULL AND d.[OrderDeliveryCompleted] = s.[OrderDeliveryCompleted]) OR (d.[OrderDeliveryCompleted] IS NULL AND s.[OrderDeliveryCompleted] IS NULL))) OR (NOT ((d.[OrderDeliveryPaid] IS NOT NULL AND s.[OrderDeliveryPaid] IS NOT NULL AND d.[OrderDeliveryPaid] = s.[OrderDeliveryPaid]) OR (d.[OrderDeliveryPaid] IS NULL AND s.[OrderDeliveryPaid] IS NULL))) OR (NOT ((d.[OrderDeliveryPaymentReference] IS NOT NULL AND s.[OrderDeliveryPaymentReference] IS NOT NULL AND d.[OrderDeliveryPaymentReference] COLLATE DATABASE_DEFAULT = s.[OrderDeliveryPaymentReference] COLLATE DATABASE_DEFAULT) OR (d.[OrderDeliveryPaymentReference] IS NULL AND s.[OrderDeliveryPaymentReference] IS NULL))) OR (NOT ((d.[OrderDeliveryPaymentAmount] IS NOT NULL AND s.[OrderDeliveryPaymentAmount] IS NOT NULL AND d.[OrderDeliveryPaymentAmount] = s.[OrderDeliveryPaymentAmount]) OR (d.[OrderDeliveryPaymentAmount] IS NULL AND s.[OrderDeliveryPaymentAmount] IS NULL))))" & vbNewLine
         ' The SET list copies every staged column, key included, so the target row ends up equal
         ' to the staged record.
         strMerge &= "    THEN UPDATE SET d.[OrderDeliveryID] = s.[OrderDeliveryID], d.[OrderID] = s.[OrderID], d.[OnlineOrderID] = s.[OnlineOrderID], d.[OrderDeliveryEmail] = s.[OrderDeliveryEmail], d.[OrderDeliveryCompanyName] = s.[OrderDeliveryCompanyName], d.[OrderDeliveryFirstName] = s.[OrderDeliveryFirstName], d.[OrderDeliveryLastName] = s.[OrderDeliveryLastName], d.[OrderDeliveryAddress1] = s.[OrderDeliveryAddress1], d.[OrderDeliveryAddress2] = s.[OrderDeliveryAddress2], d.[OrderDeliveryCity] = s.[OrderDeliveryCity], d.[OrderDeliveryState] = s.[OrderDeliveryState], d.[OrderDeliveryCountry] = s.[OrderDeliveryCountry], d.[OrderDeliveryPostcode] = s.[OrderDeliveryPostcode], d.[OrderDeliveryPhone] = s.[OrderDeliveryPhone], d.[OrderDeliveryAllowMarketing] = s.[OrderDeliveryAllowMarketing], d.[OrderDeliveryCompleted] = s.[OrderDeliveryCompleted], d.[OrderDeliveryPaid] = s.[OrderDeliveryPaid], d.[OrderDeliveryPaymentReference] = s.[OrderDeliveryPaymentReference], d.[OrderDeliveryPaymentAmount] = s.[OrderDeliveryPaymentAmount]" & vbNewLine
      End If

      'Add the output statement
      strMerge &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine

      'Return records
      strMerge &= "SELECT * FROM @Output"

      'Create command
      Dim scCreated As New SqlCommand(strMerge, scConnection, stTransaction)
      ' The whole batch, including the final SELECT, runs under the shared timeout as a single
      ' command.
      scCreated.CommandTimeout = SQLTIMEOUT

      Return scCreated
   End Function

   ''' <summary>
   ''' An inner join limits the delete to rows whose key was staged. Keys with no matching row are
   ''' simply not deleted, and the affected count reflects only the rows removed.
   ''' </summary>
   Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

      'Create Query
      Dim strDelete As String = "DELETE d" & vbNewLine & _
                                "FROM [OrdersDelivery] d" & vbNewLine & _
                                "INNER JOIN [#Source] s ON d.[OrderDeliveryID] = s.[OrderDeliveryID]"

      'Create command
      Dim scCreated As New SqlCommand(strDelete, scConnection, stTransaction)
      scCreated.CommandTimeout = SQLTIMEOUT

      Return scCreated
   End Function


   ''' <summary>
   ''' Column positions used to read the select result by index. Each constant must equal the
   ''' position of its column in CreateSelect's list, and the parameter and staging-row writers use
   ''' the same order. The private New keeps the class from being instantiated.
   ''' </summary>
   Protected NotInheritable Class Ordinals
      'This class is used to look up the order in which the
      'fields are returned from the select command

      Public Const OrderDeliveryID As Int32 = 0
      Public Const OrderID As Int32 = 1
      Public Const OnlineOrderID As Int32 = 2
      Public Const OrderDeliveryEmail As Int32 = 3
      Public Const OrderDeliveryCompanyName As Int32 = 4
      Public Const OrderDeliveryFirstName As Int32 = 5
      Public Const OrderDeliveryLastName As Int32 = 6
      Public Const OrderDeliveryAddress1 As Int32 = 7
      Public Const OrderDeliveryAddress2 As Int32 = 8
      Public Const OrderDeliveryCity As Int32 = 9
      Public Const OrderDeliveryState As Int32 = 10
      Public Const OrderDeliveryCountry As Int32 = 11
      Public Const OrderDeliveryPostcode As Int32 = 12
      Public Const OrderDeliveryPhone As Int32 = 13
      Public Const OrderDeliveryAllowMarketing As Int32 = 14
      Public Const OrderDeliveryCompleted As Int32 = 15
      Public Const OrderDeliveryPaid As Int32 = 16
      Public Const OrderDeliveryPaymentReference As Int32 = 17
      Public Const OrderDeliveryPaymentAmount As Int32 = 18

      Private Sub New()
      End Sub

   End Class

   ''' <summary>
   ''' Counts for one bulk MERGE, set at construction with Total equal to the sum of the other
   ''' three. Example: 2 inserted, 3 updated and 1 deleted give Total 6. A default Changes has all
   ''' four fields at zero.
   ''' </summary>
   Public Structure Changes
      'Returns the number of inserts, updates and deletes

      Public Total As Integer
      Public Inserted As Integer
      Public Updated As Integer
      Public Deleted As Integer

      Public Sub New(ByVal intInserted As Integer, _
                     ByVal intUpdated As Integer, _
                     ByVal intDeleted As Integer)

         Me.Total = intInserted + intUpdated + intDeleted
         Me.Inserted = intInserted
         Me.Updated = intUpdated
         Me.Deleted = intDeleted

      End Sub

   End Structure


   'Async Versions of methods


   Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsOrderDelivery), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrderDelivery.Changes)

      'Save only new or dirty records
      Dim daData As New LinkedList(Of DbSmsOrderDelivery)
      ' Same filtering as the sync Save: only records flagged new or dirty are staged, and the
      ' rest keep their flags.
      For Each daRecord In lstRecords
         If daRecord.m_blnIsNew OrElse daRecord.m_blnIsDirty Then daData.AddLast(daRecord)
      Next

      'Call the Bulk Merge method with Inserts and Updates but No Deletes
      Return Await BulkMergeAsync(daData.ToArray(), True, True, False, scConnection, stTransaction)

   End Function

   ''' <summary>
   ''' Async form of Sync, with the same effect: every table row whose key is absent from the list
   ''' is deleted, all rows if the list is empty.
   ''' </summary>
   Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsOrderDelivery), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrderDelivery.Changes)

      'Call the Bulk Merge method with Inserts, Updates and Deletes
      Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

   End Function

   ''' <summary>
   ''' Async form of the list Delete. It returns the number of rows the server removed, and the
   ''' records keep their flags.
   ''' </summary>
   Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsOrderDelivery), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

      'Delete records and return number of records that were deleted
      Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)

   End Function


   ''' <summary>
   ''' Same steps and flag handling as BulkMerge. Only the create and the merge are awaited; the
   ''' upload and the drop of #Source run synchronously on the calling thread.
   ''' </summary>
   Private Shared Async Function BulkMergeAsync(ByVal atRecords As DbSmsOrderDelivery(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of DbSmsOrderDelivery.Changes)

      'Create the merge source temp table
      Await DbSmsOrderDelivery.CreateMergeSourceTempTableAsync(scConnection, stTransaction)

      Dim chChanges As DbSmsOrderDelivery.Changes

      ' The Try begins after #Source has been created, matching the sync version, so the drop in
      ' the Finally always has a table to remove.
      Try
         'Load the temp table
         DbSmsOrderDelivery.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

         'Create the bulk merge command
         Using cmdBulk As SqlCommand = DbSmsOrderDelivery.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

            'Execute the bulk merge command
            chChanges = Await DbSmsOrderDelivery.ProcessMergeAsync(atRecords, cmdBulk, scConnection, stTransaction)

         End Using

      Finally
         'Drop source temp table
         DbSmsOrderDelivery.DropSourceTempTable(scConnection, stTransaction)
      End Try

      'Update records
      For Each M In atRecords
         ' Reached only when the merge and the drop both finished without throwing, as in
         ' BulkMerge.
         M.m_blnIsNew = False
         M.m_blnIsDirty = False
      Next

      Return chChanges

   End Function

   ''' <summary>
   ''' Same steps as BulkDelete. The create and the delete are awaited, while the bulk copy and the
   ''' drop run synchronously.
   ''' </summary>
   Private Shared Async Function BulkDeleteAsync(ByVal atRecords As DbSmsOrderDelivery(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)

      'Create the delete source temp table
      Await DbSmsOrderDelivery.CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

      Try

         Dim drRow As DataRow

         'Load the source table
         Using dtTable As DataTable = DbSmsOrderDelivery.CreateBulkDeleteTable()

            ' The staging rows are built exactly as in BulkDelete, one key per record in list
            ' order.
            For Each M In atRecords
               drRow = dtTable.NewRow
               M.SetRowDelete(drRow)
               dtTable.Rows.Add(drRow)
            Next

            'Bulk load into temp table
            Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
               'Set destination table
               bcCopy.DestinationTableName = "#Source"

               'Create column mappings
               For Each C As DataColumn In dtTable.Columns
                  ' Mapping by name keeps the upload independent of column positions, as in the
                  ' sync path.
                  bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(C.ColumnName, C.ColumnName))
               Next

               'Upload to temp table
               bcCopy.WriteToServer(dtTable)

            End Using

         End Using

         'Create the bulk delete command
         Using cmdBulk As SqlCommand = DbSmsOrderDelivery.CreateBulkDelete(scConnection, stTransaction)

            'Execute the bulk delete command
            Return Await cmdBulk.ExecuteNonQueryAsync()

         End Using

      Finally
         'Drop source temp table
         DbSmsOrderDelivery.DropSourceTempTable(scConnection, stTransaction)
      End Try

   End Function

   Private Shared Async Function ProcessMergeAsync(ByVal atRecords As DbSmsOrderDelivery(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of DbSmsOrderDelivery.Changes)

      Dim intInserted As Integer
      Dim intUpdated As Integer
      Dim intDeleted As Integer

      'Execute merge statement
      Using drMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync()
         Try

            Dim strAction As String

            ' Stops when the result has no more rows. An empty @Output gives a Changes of all
            ' zeros.
            While Await drMerge.ReadAsync()

               'Check the action taken for the current row
               strAction = CStr(drMerge(0)).ToLower()

               Select Case strAction
                  Case "insert"
                     intInserted += 1

                  Case "update"
                     intUpdated += 1

                  Case "delete"
                     intDeleted += 1

               End Select

            End While

         Finally
            'Close the reader
            drMerge.Close()
         End Try

      End Using

      'Return changes
      Return New Changes(intInserted, intUpdated, intDeleted)

   End Function

   ''' <summary>
   ''' Must create the same columns as CreateMergeSourceTempTable, since the shared upload and MERGE
   ''' code assume a single #Source layout on both paths.
   ''' </summary>
   Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
      'Create the command
      Dim strCreateTemp As String = "CREATE TABLE [#Source] (" & _
                                     "[OrderDeliveryID] UNIQUEIDENTIFIER, " & _
                                     "[OrderID] INT, " & _
                                     "[OnlineOrderID] BIGINT, " & _
                                     "[OrderDeliveryEmail] VARCHAR(MAX), " & _
                                     "[OrderDeliveryCompanyName] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryFirstName] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryLastName] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryAddress1] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryAddress2] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryCity] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryState] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryCountry] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryPostcode] NVARCHAR(MAX), " & _
                                     "[OrderDeliveryPhone] VARCHAR(MAX), " & _
                                     "[OrderDeliveryAllowMarketing] BIT, " & _
                                     "[OrderDeliveryCompleted] BIT, " & _
                                     "[OrderDeliveryPaid] BIT, " & _
                                     "[OrderDeliveryPaymentReference] VARCHAR(MAX), " & _
                                     "[OrderDeliveryPaymentAmount] DECIMAL(29,9), " & _
                                     "[__RecordIndex__] BIGINT IDENTITY(0, 1))"

      Using cmdCreate As New SqlCommand(strCreateTemp, scConnection, stTransaction)
         cmdCreate.CommandTimeout = SQLTIMEOUT
         Await cmdCreate.ExecuteNonQueryAsync()
      End Using
   End Function

   ''' <summary>
   ''' Creates the same one-column #Source as CreateDeleteSourceTempTable, awaiting the command.
   ''' </summary>
   Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
      'Create the command
      Dim strCreate As String = "CREATE TABLE [#Source] (" & _
                                     "[OrderDeliveryID] UNIQUEIDENTIFIER" & _
                                     ")"

      Using cmdCreate As New SqlCommand(strCreate, scConnection, stTransaction)
         cmdCreate.CommandTimeout = SQLTIMEOUT
         Await cmdCreate.ExecuteNonQueryAsync()
      End Using
   End Function

   ''' <summary>
   ''' Issues the same DROP TABLE [#Source] as DropSourceTempTable, awaiting the command.
   ''' </summary>
   Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
      'Create the command
      Dim strDrop As String = "DROP TABLE [#Source]"

      Using cmdDrop As New SqlCommand(strDrop, scConnection, stTransaction)
         cmdDrop.CommandTimeout = SQLTIMEOUT
         Await cmdDrop.ExecuteNonQueryAsync()
      End Using
   End Function

   ''' <summary>
   ''' Holds the result in a local so that the reader is closed before returning. When no row is
   ''' read, the result stays Nothing; any rows after the first are ignored.
   ''' </summary>
   Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsOrderDelivery)

      Dim daRecord As DbSmsOrderDelivery = Nothing

      'Execute query
      Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
         Try

            'Load record
            If Await drReader.ReadAsync() Then
               daRecord = New DbSmsOrderDelivery(drReader)
            End If

         Finally
            'Close reader
            drReader.Close()
         End Try
      End Using

      'Return the record
      Return daRecord

   End Function

   ''' <summary>
   ''' Async form of LoadFromCommandList. It returns an empty list, not Nothing, when the command
   ''' yields no rows.
   ''' </summary>
   Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsOrderDelivery))

      Dim lstRecords As New List(Of DbSmsOrderDelivery)

      'Execute query
      Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
         Try

            'Load records
            While Await drReader.ReadAsync()
               lstRecords.Add(New DbSmsOrderDelivery(drReader))
            End While

         Finally
            'Close reader
            drReader.Close()
         End Try
      End Using

      'Return list of records
      Return lstRecords

   End Function

   ''' <summary>
   ''' Async form of LoadAll: no filter and no ordering, with every record flagged as stored and
   ''' clean.
   ''' </summary>
   Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrderDelivery))

      ' Load the command
      Using cmdToExecute As SqlCommand = DbSmsOrderDelivery.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
         ' Execute query
         Return Await DbSmsOrderDelivery.LoadFromCommandListAsync(cmdToExecute)
      End Using

   End Function

   ''' <summary>
   ''' Async form of LoadByID. It returns the first row with the given key, or Nothing when no row
   ''' matches.
   ''' </summary>
   Public Shared Async Function LoadByIDAsync(ByVal gOrderDeliveryID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrderDelivery)

      'Load the command
      Using cmdToExecute As SqlCommand = DbSmsOrderDelivery.CreateSelect( _
                                         New String() {"[OrderDeliveryID] = @OrderDeliveryID"}, _
                                         New SqlParameter() {DbSmsOrderDelivery.CreateParam("@OrderDeliveryID", SqlDbType.UniqueIdentifier, gOrderDeliveryID)}, _
                                         Nothing, scConnection, stTransaction)

         ' Execute query
         Return Await DbSmsOrderDelivery.LoadFromCommandAsync(cmdToExecute)

      End Using

   End Function

   ''' <summary>
   ''' Same flag-driven choice as Save. The flags are cleared only after the awaited command
   ''' completes, so a faulted task leaves the record's state unchanged.
   ''' </summary>
   Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
      If m_blnIsNew Then
         'Insert
         Using cmd As SqlCommand = DbSmsOrderDelivery.CreateInsert(scConnection, stTransaction)
            'Set params
            SetParamsInsert(cmd)
            'execute query
            Await cmd.ExecuteNonQueryAsync()
            'Update state
            m_blnIsNew = False
            m_blnIsDirty = False
         End Using
      ElseIf m_blnIsDirty Then
         'Update
         Using cmd As SqlCommand = DbSmsOrderDelivery.CreateUpdate(scConnection, stTransaction)
            'Set params
            SetParamsUpdate(cmd)
            'execute query
            Await cmd.ExecuteNonQueryAsync()
            'Update state
            m_blnIsNew = False
            m_blnIsDirty = False
         End Using
      End If
   End Function

   ''' <summary>
   ''' Async form of Delete. Records still flagged new are skipped, and the flags are left as they
   ''' are.
   ''' </summary>
   Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
      If Not m_blnIsNew Then
         'Delete
         Using cmd As SqlCommand = DbSmsOrderDelivery.CreateDelete(scConnection, stTransaction)
            'Set params
            SetParamsDelete(cmd)
            'execute query
            Await cmd.ExecuteNonQueryAsync()
         End Using
      End If
   End Function


End Class
End Namespace
