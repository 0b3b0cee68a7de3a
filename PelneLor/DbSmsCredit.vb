' Maps rows of the SQL Server table Credits to objects that track their own state, and saves them
' one at a time or in bulk. A record built with the parameterless constructor counts as new, while
' one built from a reader counts as existing. Property setters mark the record dirty and raise
' PropertyChanged, and Save and Delete use those two flags to choose INSERT, UPDATE, DELETE or no
' database call. Bulk methods copy records into a session temp table #Source with SqlBulkCopy, run
' a MERGE or a joined DELETE against it, drop the table, and write the generated IDs back into the
' objects by row index. Each synchronous path has an Async twin with the same steps, and the
' column order is shared by the select list, the readers, the parameter lists, the DataTables and
' the temp table, so all of them must change together.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient

Public Class DbSmsCredit
	Implements System.ComponentModel.INotifyPropertyChanged

	''' <summary>
	''' Used as CommandTimeout on every command built here. That property is measured in seconds, so
	''' 30000 lets a single command run for about 8 hours 20 minutes before the client gives up.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000
	''' <summary>
	''' Names the extra column in the merge DataTable and in #Source that carries each record's
	''' dirty flag; CreateBulkMerge updates a matched row only when this column is 1.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "Fields"
	''' <summary>
	''' Same column order as the select list in CreateSelect, so position n here is the ordinal n
	''' that the protected reader constructor reads.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[CreditID]", "[CompanyID]", "[RequestedDate]", "[CustomerReference]", "[OrderID]", "[CreditReasonID]", "[Comment]", "[CreditApproved]", "[ApprovedByID]", "[Imported]", "[Restock]", "[CreditCreated]", "[CreditCreatedByID]", "[CreditInternalNote]", "[OrdersLocationID]", "[CreditOrderID]", "[DriverPickup]", "[ExternalCreditID]", "[CreditExportedBC]", "[CreditExportedBCDate]"}
	''' <summary>
	''' Parallel to EscapedSelectFields, index for index: entry 3 is the 20-character limit of
	''' CustomerReference, and Nothing marks a column with no recorded length. No setter in this
	''' class checks values against these limits.
	''' </summary>
	Public Shared ReadOnly FieldLengths As Integer?() = New Integer?() {Nothing, Nothing, Nothing, 20, Nothing, Nothing, 500, Nothing, Nothing, Nothing, Nothing, Nothing, 18, 1000, Nothing, Nothing, Nothing, 20, Nothing, 7}
	''' <summary>
	''' Also parallel to EscapedSelectFields; the only entry is 0 at index 12, which is
	''' CreditCreatedByID.
	''' </summary>
	Public Shared ReadOnly FieldPrecisions As Integer?() = New Integer?() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
	''' <summary>
	''' Named copies of single entries in FieldLengths and FieldPrecisions; when one of them
	''' changes, the matching array entry has to change too or the two will disagree.
	''' </summary>
	Public Shared ReadOnly FieldLength_CustomerReference As Integer = 20
	Public Shared ReadOnly FieldLength_Comment As Integer = 500
	Public Shared ReadOnly FieldLength_CreditCreatedByID As Integer = 18
	Public Shared ReadOnly FieldPrecision_CreditCreatedByID As Integer = 0
	Public Shared ReadOnly FieldLength_CreditInternalNote As Integer = 1000
	Public Shared ReadOnly FieldLength_ExternalCreditID As Integer = 20
	Public Shared ReadOnly FieldLength_CreditExportedBCDate As Integer = 7

	''' <summary>
	''' Identity key of the row. It stays 0 on a new record until Save, or a bulk merge, writes back
	''' the ID that the database generated.
	''' </summary>
	Private m_intCreditID As Integer
	Private m_intCompanyID As Integer
	Private m_dRequestedDate As Date
	Private m_strCustomerReference As String
	Private m_intOrderID As Integer
	''' <summary>
	''' Nullable fields stand for columns that may be NULL and are sent as DBNull.Value when empty.
	''' Non-nullable fields are read and written with no NULL check.
	''' </summary>
	Private m_intCreditReasonID As Integer?
	Private m_strComment As String
	Private m_blnCreditApproved As Boolean
	Private m_intApprovedByID As Integer?
	Private m_blnImported As Boolean?
	Private m_blnRestock As Boolean?
	Private m_dCreditCreated As Date?
	Private m_decCreditCreatedByID As Decimal?
	Private m_strCreditInternalNote As String
	Private m_intOrdersLocationID As Integer?
	Private m_intCreditOrderID As Integer?
	Private m_blnDriverPickup As Boolean
	Private m_strExternalCreditID As String
	Private m_blnCreditExportedBC As Boolean?
	Private m_dCreditExportedBCDate As DateTime?

#End Region

#Region "Properties"
	''' <summary>
	''' Unlike every other setter, this one does not set the dirty flag. Save and ProcessMerge write
	''' generated IDs through it without making the record dirty again, and changing only CreditID
	''' on a loaded record will not make Save run an UPDATE.
	''' </summary>
	Public Property CreditID As Integer
		Get
			Return Me.m_intCreditID
		End Get
		Set(value As Integer)
			If Not Object.Equals(Me.m_intCreditID, value) Then
				Me.m_intCreditID = value
				Me.RaisePropertyChanged("CreditID")
			End If
		End Set
	End Property

	''' <summary>
	''' Object.Equals compares the boxed values, so assigning the same value, or Nothing to a
	''' nullable that is already Nothing, raises no event and leaves the dirty flag alone. The flag
	''' is set before the event is raised, so handlers already see the record as dirty.
	''' </summary>
	Public Property CompanyID As Integer
		Get
			Return Me.m_intCompanyID
		End Get
		Set(value As Integer)
			If Not Object.Equals(Me.m_intCompanyID, value) Then
				Me.m_intCompanyID = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CompanyID")
			End If
		End Set
	End Property

	Public Property RequestedDate As Date
		Get
			Return Me.m_dRequestedDate
		End Get
		Set(value As Date)
			If Not Object.Equals(Me.m_dRequestedDate, value) Then
				Me.m_dRequestedDate = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("RequestedDate")
			End If
		End Set
	End Property

	''' <summary>
	''' String comparison here is ordinal and case-sensitive: changing "abc" to "ABC" counts as a
	''' change and marks the record dirty.
	''' </summary>
	Public Property CustomerReference As String
		Get
			Return Me.m_strCustomerReference
		End Get
		Set(value As String)
			If Not Object.Equals(Me.m_strCustomerReference, value) Then
				Me.m_strCustomerReference = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CustomerReference")
			End If
		End Set
	End Property

	Public Property OrderID As Integer
		Get
			Return Me.m_intOrderID
		End Get
		Set(value As Integer)
			If Not Object.Equals(Me.m_intOrderID, value) Then
				Me.m_intOrderID = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("OrderID")
			End If
		End Set
	End Property

	Public Property CreditReasonID As Integer?
		Get
			Return Me.m_intCreditReasonID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(Me.m_intCreditReasonID, value) Then
				Me.m_intCreditReasonID = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CreditReasonID")
			End If
		End Set
	End Property

	Public Property Comment As String
		Get
			Return Me.m_strComment
		End Get
		Set(value As String)
			If Not Object.Equals(Me.m_strComment, value) Then
				Me.m_strComment = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("Comment")
			End If
		End Set
	End Property

	Public Property CreditApproved As Boolean
		Get
			Return Me.m_blnCreditApproved
		End Get
		Set(value As Boolean)
			If Not Object.Equals(Me.m_blnCreditApproved, value) Then
				Me.m_blnCreditApproved = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CreditApproved")
			End If
		End Set
	End Property

	Public Property ApprovedByID As Integer?
		Get
			Return Me.m_intApprovedByID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(Me.m_intApprovedByID, value) Then
				Me.m_intApprovedByID = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("ApprovedByID")
			End If
		End Set
	End Property

	Public Property Imported As Boolean?
		Get
			Return Me.m_blnImported
		End Get
		Set(value As Boolean?)
			If Not Object.Equals(Me.m_blnImported, value) Then
				Me.m_blnImported = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("Imported")
			End If
		End Set
	End Property

	Public Property Restock As Boolean?
		Get
			Return Me.m_blnRestock
		End Get
		Set(value As Boolean?)
			If Not Object.Equals(Me.m_blnRestock, value) Then
				Me.m_blnRestock = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("Restock")
			End If
		End Set
	End Property

	Public Property CreditCreated As Date?
		Get
			Return Me.m_dCreditCreated
		End Get
		Set(value As Date?)
			If Not Object.Equals(Me.m_dCreditCreated, value) Then
				Me.m_dCreditCreated = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CreditCreated")
			End If
		End Set
	End Property

	''' <summary>
	''' Decimal equality compares numeric value, so assigning 1.00 when the field holds 1.0 counts
	''' as no change and raises no event.
	''' </summary>
	Public Property CreditCreatedByID As Decimal?
		Get
			Return Me.m_decCreditCreatedByID
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(Me.m_decCreditCreatedByID, value) Then
				Me.m_decCreditCreatedByID = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CreditCreatedByID")
			End If
		End Set
	End Property

	Public Property CreditInternalNote As String
		Get
			Return Me.m_strCreditInternalNote
		End Get
		Set(value As String)
			If Not Object.Equals(Me.m_strCreditInternalNote, value) Then
				Me.m_strCreditInternalNote = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CreditInternalNote")
			End If
		End Set
	End Property

	Public Property OrdersLocationID As Integer?
		Get
			Return Me.m_intOrdersLocationID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(Me.m_intOrdersLocationID, value) Then
				Me.m_intOrdersLocationID = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("OrdersLocationID")
			End If
		End Set
	End Property

	Public Property CreditOrderID As Integer?
		Get
			Return Me.m_intCreditOrderID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(Me.m_intCreditOrderID, value) Then
				Me.m_intCreditOrderID = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CreditOrderID")
			End If
		End Set
	End Property

	Public Property DriverPickup As Boolean
		Get
			Return Me.m_blnDriverPickup
		End Get
		Set(value As Boolean)
			If Not Object.Equals(Me.m_blnDriverPickup, value) Then
				Me.m_blnDriverPickup = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("DriverPickup")
			End If
		End Set
	End Property

	Public Property ExternalCreditID As String
		Get
			Return Me.m_strExternalCreditID
		End Get
		Set(value As String)
			If Not Object.Equals(Me.m_strExternalCreditID, value) Then
				Me.m_strExternalCreditID = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("ExternalCreditID")
			End If
		End Set
	End Property

	Public Property CreditExportedBC As Boolean?
		Get
			Return Me.m_blnCreditExportedBC
		End Get
		Set(value As Boolean?)
			If Not Object.Equals(Me.m_blnCreditExportedBC, value) Then
				Me.m_blnCreditExportedBC = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CreditExportedBC")
			End If
		End Set
	End Property

	''' <summary>
	''' The backing field is declared as DateTime?, which is the same type as Date? in VB, so the
	''' assignment needs no conversion.
	''' </summary>
	Public Property CreditExportedBCDate As Date?
		Get
			Return Me.m_dCreditExportedBCDate
		End Get
		Set(value As Date?)
			If Not Object.Equals(Me.m_dCreditExportedBCDate, value) Then
				Me.m_dCreditExportedBCDate = value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("CreditExportedBCDate")
			End If
		End Set
	End Property

	''' <summary>
	''' True only for records made by the parameterless constructor, until the first successful
	''' insert or bulk merge; both reader constructors leave it False.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by every property setter except CreditID. Save and the bulk merges clear it, and it is
	''' copied into the __MODIFIED__ column for bulk merges.
	''' </summary>
	Private m_blnIsDirty As Boolean
#End Region

	''' <summary>
	''' Every other field keeps its type default: CreditID 0, non-nullable dates Date.MinValue,
	''' strings Nothing, Booleans False.
	''' </summary>
	Public Sub New()
		Me.m_blnIsNew = True
	End Sub

	''' <summary>
	''' Reads columns by fixed position 0 to 19, which matches the select list in CreateSelect, so
	''' it works only on readers built from that command. Non-nullable columns are cast directly, so
	''' a DBNull in any of them throws InvalidCastException.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)
		Me.m_intCreditID = CType(drReader(0), Integer)
		Me.m_intCompanyID = CType(drReader(1), Integer)
		Me.m_dRequestedDate = CType(drReader(2), Date)
		Me.m_strCustomerReference = CType(drReader(3), String)
		Me.m_intOrderID = CType(drReader(4), Integer)
		' The nullable pattern: a DBNull value leaves Nothing, and any other value is cast and
		' wrapped in a nullable.
		Me.m_intCreditReasonID = If(Not drReader.IsDBNull(5), New Integer?(CType(drReader(5), Integer)), Nothing)
		Me.m_strComment = CType(drReader(6), String)
		Me.m_blnCreditApproved = CType(drReader(7), Boolean)
		Me.m_intApprovedByID = If(Not drReader.IsDBNull(8), New Integer?(CType(drReader(8), Integer)), Nothing)
		Me.m_blnImported = If(Not drReader.IsDBNull(9), New Boolean?(CType(drReader(9), Boolean)), Nothing)
		Me.m_blnRestock = If(Not drReader.IsDBNull(10), New Boolean?(CType(drReader(10), Boolean)), Nothing)
		Me.m_dCreditCreated = If(Not drReader.IsDBNull(11), New Date?(CType(drReader(11), Date)), Nothing)
		Me.m_decCreditCreatedByID = If(Not drReader.IsDBNull(12), New Decimal?(CType(drReader(12), Decimal)), Nothing)
		' Nullable string columns map DBNull to Nothing before the cast, because casting DBNull
		' itself to String would throw.
		Me.m_strCreditInternalNote = CType(If(drReader.IsDBNull(13), Nothing, drReader(13)), String)
		Me.m_intOrdersLocationID = If(Not drReader.IsDBNull(14), New Integer?(CType(drReader(14), Integer)), Nothing)
		Me.m_intCreditOrderID = If(Not drReader.IsDBNull(15), New Integer?(CType(drReader(15), Integer)), Nothing)
		Me.m_blnDriverPickup = CType(drReader(16), Boolean)
		Me.m_strExternalCreditID = CType(If(drReader.IsDBNull(17), Nothing, drReader(17)), String)
		Me.m_blnCreditExportedBC = If(Not drReader.IsDBNull(18), New Boolean?(CType(drReader(18), Boolean)), Nothing)
		Me.m_dCreditExportedBCDate = If(Not drReader.IsDBNull(19), New DateTime?(CType(drReader(19), Date)), Nothing)

	End Sub

	''' <summary>
	''' Accepts readers from any query. Each ordinal set to -1 skips that field, so the field keeps
	''' its default: a query without Comment, for example, leaves Comment as Nothing. The record is
	''' not new, so Save will issue an UPDATE keyed on whatever CreditID was loaded.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		If oOrdinals.FieldCreditID > -1 Then
			Me.m_intCreditID = CType(drReader(oOrdinals.FieldCreditID), Integer)
		End If
		If oOrdinals.FieldCompanyID > -1 Then
			Me.m_intCompanyID = CType(drReader(oOrdinals.FieldCompanyID), Integer)
		End If
		If oOrdinals.FieldRequestedDate > -1 Then
			Me.m_dRequestedDate = CType(drReader(oOrdinals.FieldRequestedDate), Date)
		End If
		If oOrdinals.FieldCustomerReference > -1 Then
			Me.m_strCustomerReference = CType(drReader(oOrdinals.FieldCustomerReference), String)
		End If
		If oOrdinals.FieldOrderID > -1 Then
			Me.m_intOrderID = CType(drReader(oOrdinals.FieldOrderID), Integer)
		End If
		If oOrdinals.FieldCreditReasonID > -1 Then
			Me.m_intCreditReasonID = If(Not drReader.IsDBNull(oOrdinals.FieldCreditReasonID), New Integer?(CType(drReader(oOrdinals.FieldCreditReasonID), Integer)), Nothing)
		End If
		If oOrdinals.FieldComment > -1 Then
			Me.m_strComment = CType(drReader(oOrdinals.FieldComment), String)
		End If
		If oOrdinals.FieldCreditApproved > -1 Then
			Me.m_blnCreditApproved = CType(drReader(oOrdinals.FieldCreditApproved), Boolean)
		End If
		If oOrdinals.FieldApprovedByID > -1 Then
			Me.m_intApprovedByID = If(Not drReader.IsDBNull(oOrdinals.FieldApprovedByID), New Integer?(CType(drReader(oOrdinals.FieldApprovedByID), Integer)), Nothing)
		End If
		If oOrdinals.FieldImported > -1 Then
			Me.m_blnImported = If(Not drReader.IsDBNull(oOrdinals.FieldImported), New Boolean?(CType(drReader(oOrdinals.FieldImported), Boolean)), Nothing)
		End If
		If oOrdinals.FieldRestock > -1 Then
			Me.m_blnRestock = If(Not drReader.IsDBNull(oOrdinals.FieldRestock), New Boolean?(CType(drReader(oOrdinals.FieldRestock), Boolean)), Nothing)
		End If
		If oOrdinals.FieldCreditCreated > -1 Then
			Me.m_dCreditCreated = If(Not drReader.IsDBNull(oOrdinals.FieldCreditCreated), New Date?(CType(drReader(oOrdinals.FieldCreditCreated), Date)), Nothing)
		End If
		If oOrdinals.FieldCreditCreatedByID > -1 Then
			Me.m_decCreditCreatedByID = If(Not drReader.IsDBNull(oOrdinals.FieldCreditCreatedByID), New Decimal?(CType(drReader(oOrdinals.FieldCreditCreatedByID), Decimal)), Nothing)
		End If
		If oOrdinals.FieldCreditInternalNote > -1 Then
			Me.m_strCreditInternalNote = CType(If(drReader.IsDBNull(oOrdinals.FieldCreditInternalNote), Nothing, drReader(oOrdinals.FieldCreditInternalNote)), String)
		End If
		If oOrdinals.FieldOrdersLocationID > -1 Then
			Me.m_intOrdersLocationID = If(Not drReader.IsDBNull(oOrdinals.FieldOrdersLocationID), New Integer?(CType(drReader(oOrdinals.FieldOrdersLocationID), Integer)), Nothing)
		End If
		If oOrdinals.FieldCreditOrderID > -1 Then
			Me.m_intCreditOrderID = If(Not drReader.IsDBNull(oOrdinals.FieldCreditOrderID), New Integer?(CType(drReader(oOrdinals.FieldCreditOrderID), Integer)), Nothing)
		End If
		If oOrdinals.FieldDriverPickup > -1 Then
			Me.m_blnDriverPickup = CType(drReader(oOrdinals.FieldDriverPickup), Boolean)
		End If
		If oOrdinals.FieldExternalCreditID > -1 Then
			Me.m_strExternalCreditID = CType(If(drReader.IsDBNull(oOrdinals.FieldExternalCreditID), Nothing, drReader(oOrdinals.FieldExternalCreditID)), String)
		End If
		If oOrdinals.FieldCreditExportedBC > -1 Then
			Me.m_blnCreditExportedBC = If(Not drReader.IsDBNull(oOrdinals.FieldCreditExportedBC), New Boolean?(CType(drReader(oOrdinals.FieldCreditExportedBC), Boolean)), Nothing)
		End If
		If oOrdinals.FieldCreditExportedBCDate > -1 Then
			Me.m_dCreditExportedBCDate = If(Not drReader.IsDBNull(oOrdinals.FieldCreditExportedBCDate), New DateTime?(CType(drReader(oOrdinals.FieldCreditExportedBCDate), Date)), Nothing)
		End If

	End Sub

	''' <summary>
	''' Raising the event with no subscribers does nothing, so setters can call this at any time.
	''' </summary>
	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
	End Sub

#Region "Save/Insert"
	''' <summary>
	''' Fills parameters by position, 0 to 18, in the same order as the Add calls in CreateInsert.
	''' CreditID is left out because the database generates it. Empty nullables become DBNull.Value,
	''' and CType to Object boxes the value the nullable holds.
	''' </summary>
	Protected Sub SetParamsInsert(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = Me.m_intCompanyID
		scCommand.Parameters(1).Value = Me.m_dRequestedDate
		' Unlike the nullable string columns, CustomerReference and Comment get no DBNull mapping
		' and are passed as they stand.
		scCommand.Parameters(2).Value = Me.m_strCustomerReference
		scCommand.Parameters(3).Value = Me.m_intOrderID
		scCommand.Parameters(4).Value = If(Me.m_intCreditReasonID.HasValue, CType(Me.m_intCreditReasonID, Object), DBNull.Value)
		scCommand.Parameters(5).Value = Me.m_strComment
		scCommand.Parameters(6).Value = Me.m_blnCreditApproved
		scCommand.Parameters(7).Value = If(Me.m_intApprovedByID.HasValue, CType(Me.m_intApprovedByID, Object), DBNull.Value)
		scCommand.Parameters(8).Value = If(Me.m_blnImported.HasValue, CType(Me.m_blnImported, Object), DBNull.Value)
		scCommand.Parameters(9).Value = If(Me.m_blnRestock.HasValue, CType(Me.m_blnRestock, Object), DBNull.Value)
		scCommand.Parameters(10).Value = If(Me.m_dCreditCreated.HasValue, CType(Me.m_dCreditCreated, Object), DBNull.Value)
		scCommand.Parameters(11).Value = If(Me.m_decCreditCreatedByID.HasValue, CType(Me.m_decCreditCreatedByID, Object), DBNull.Value)
		scCommand.Parameters(12).Value = If(Me.m_strCreditInternalNote Is Nothing, DBNull.Value, CType(Me.m_strCreditInternalNote, Object))
		scCommand.Parameters(13).Value = If(Me.m_intOrdersLocationID.HasValue, CType(Me.m_intOrdersLocationID, Object), DBNull.Value)
		scCommand.Parameters(14).Value = If(Me.m_intCreditOrderID.HasValue, CType(Me.m_intCreditOrderID, Object), DBNull.Value)
		scCommand.Parameters(15).Value = Me.m_blnDriverPickup
		scCommand.Parameters(16).Value = If(Me.m_strExternalCreditID Is Nothing, DBNull.Value, CType(Me.m_strExternalCreditID, Object))
		scCommand.Parameters(17).Value = If(Me.m_blnCreditExportedBC.HasValue, CType(Me.m_blnCreditExportedBC, Object), DBNull.Value)
		scCommand.Parameters(18).Value = If(Me.m_dCreditExportedBCDate.HasValue, CType(Me.m_dCreditExportedBCDate, Object), DBNull.Value)

	End Sub

	Protected Sub SetParamsUpdate(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = Me.m_intCreditID
		scCommand.Parameters(1).Value = Me.m_intCompanyID
		scCommand.Parameters(2).Value = Me.m_dRequestedDate
		scCommand.Parameters(3).Value = Me.m_strCustomerReference
		scCommand.Parameters(4).Value = Me.m_intOrderID
		scCommand.Parameters(5).Value = If(Me.m_intCreditReasonID.HasValue, CType(Me.m_intCreditReasonID, Object), DBNull.Value)
		scCommand.Parameters(6).Value = Me.m_strComment
		scCommand.Parameters(7).Value = Me.m_blnCreditApproved
		scCommand.Parameters(8).Value = If(Me.m_intApprovedByID.HasValue, CType(Me.m_intApprovedByID, Object), DBNull.Value)
		scCommand.Parameters(9).Value = If(Me.m_blnImported.HasValue, CType(Me.m_blnImported, Object), DBNull.Value)
		scCommand.Parameters(10).Value = If(Me.m_blnRestock.HasValue, CType(Me.m_blnRestock, Object), DBNull.Value)
		scCommand.Parameters(11).Value = If(Me.m_dCreditCreated.HasValue, CType(Me.m_dCreditCreated, Object), DBNull.Value)
		scCommand.Parameters(12).Value = If(Me.m_decCreditCreatedByID.HasValue, CType(Me.m_decCreditCreatedByID, Object), DBNull.Value)
		scCommand.Parameters(13).Value = If(Me.m_strCreditInternalNote Is Nothing, DBNull.Value, CType(Me.m_strCreditInternalNote, Object))
		scCommand.Parameters(14).Value = If(Me.m_intOrdersLocationID.HasValue, CType(Me.m_intOrdersLocationID, Object), DBNull.Value)
		scCommand.Parameters(15).Value = If(Me.m_intCreditOrderID.HasValue, CType(Me.m_intCreditOrderID, Object), DBNull.Value)
		scCommand.Parameters(16).Value = Me.m_blnDriverPickup
		scCommand.Parameters(17).Value = If(Me.m_strExternalCreditID Is Nothing, DBNull.Value, CType(Me.m_strExternalCreditID, Object))
		scCommand.Parameters(18).Value = If(Me.m_blnCreditExportedBC.HasValue, CType(Me.m_blnCreditExportedBC, Object), DBNull.Value)
		scCommand.Parameters(19).Value = If(Me.m_dCreditExportedBCDate.HasValue, CType(Me.m_dCreditExportedBCDate, Object), DBNull.Value)

	End Sub

	''' <summary>
	''' New records are inserted and their generated ID is read back. Existing records are updated
	''' only when dirty, so saving a clean loaded record makes no database call.
	''' </summary>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		If Me.m_blnIsNew Then
			Using scCommand = CreateInsert(scConnection, stTransaction)
				Me.SetParamsInsert(scCommand)
				' The insert batch ends with SELECT * FROM @Output, so the reader returns one row
				' whose first column is the new CreditID.
				Using drReader = scCommand.ExecuteReader()
					Try
						If drReader.Read() Then
							' Written through the property, so PropertyChanged("CreditID") is
							' raised but the dirty flag stays unchanged.
							Me.CreditID = CType(drReader(0), Integer)
						End If
					Finally
						drReader.Close()
					End Try
				End Using
				' The flags are cleared only after the reader has run. If the insert throws, IsNew
				' stays True and the next Save tries the INSERT again.
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using
		Else
			If Me.m_blnIsDirty Then
				Using scCommand = CreateUpdate(scConnection, stTransaction)
					Me.SetParamsUpdate(scCommand)
					' The row count is not checked, so the dirty flag is cleared even if no row
					' matched the CreditID.
					scCommand.ExecuteNonQuery()
					Me.m_blnIsNew = False
					Me.m_blnIsDirty = False
				End Using
			End If
		End If
	End Sub
#End Region

#Region "Delete"
	Protected Sub SetParamsDelete(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = Me.m_intCreditID
	End Sub

	''' <summary>
	''' A record that was never inserted makes no call. The flags are left unchanged after the
	''' DELETE runs.
	''' </summary>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		If Not Me.m_blnIsNew Then
			Using scCommand = CreateDelete(scConnection, stTransaction)
				Me.SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using
		End If
	End Sub
#End Region

#Region "Bulk operations"
	''' <summary>
	''' Fills the merge DataTable row: columns 0 to 19 follow CreateBulkMergeTable, and column 20 is
	''' __MODIFIED__. CreditID is included so the MERGE can match existing rows; a new record
	''' carries 0 here.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)
		drRow(0) = Me.m_intCreditID
		drRow(1) = Me.m_intCompanyID
		drRow(2) = Me.m_dRequestedDate
		drRow(3) = Me.m_strCustomerReference
		drRow(4) = Me.m_intOrderID
		drRow(5) = If(Me.m_intCreditReasonID.HasValue, CType(Me.m_intCreditReasonID, Object), DBNull.Value)
		drRow(6) = Me.m_strComment
		drRow(7) = Me.m_blnCreditApproved
		drRow(8) = If(Me.m_intApprovedByID.HasValue, CType(Me.m_intApprovedByID, Object), DBNull.Value)
		drRow(9) = If(Me.m_blnImported.HasValue, CType(Me.m_blnImported, Object), DBNull.Value)
		drRow(10) = If(Me.m_blnRestock.HasValue, CType(Me.m_blnRestock, Object), DBNull.Value)
		drRow(11) = If(Me.m_dCreditCreated.HasValue, CType(Me.m_dCreditCreated, Object), DBNull.Value)
		drRow(12) = If(Me.m_decCreditCreatedByID.HasValue, CType(Me.m_decCreditCreatedByID, Object), DBNull.Value)
		drRow(13) = If(Me.m_strCreditInternalNote Is Nothing, DBNull.Value, CType(Me.m_strCreditInternalNote, Object))
		drRow(14) = If(Me.m_intOrdersLocationID.HasValue, CType(Me.m_intOrdersLocationID, Object), DBNull.Value)
		drRow(15) = If(Me.m_intCreditOrderID.HasValue, CType(Me.m_intCreditOrderID, Object), DBNull.Value)
		drRow(16) = Me.m_blnDriverPickup
		drRow(17) = If(Me.m_strExternalCreditID Is Nothing, DBNull.Value, CType(Me.m_strExternalCreditID, Object))
		drRow(18) = If(Me.m_blnCreditExportedBC.HasValue, CType(Me.m_blnCreditExportedBC, Object), DBNull.Value)
		drRow(19) = If(Me.m_dCreditExportedBCDate.HasValue, CType(Me.m_dCreditExportedBCDate, Object), DBNull.Value)
		' The dirty flag decides whether a matched row is updated. A new record goes down the
		' insert branch whatever this value is.
		drRow(20) = Me.m_blnIsDirty
	End Sub

	''' <summary>
	''' Only the key is needed, because CreateBulkDelete joins on CreditID alone.
	''' </summary>
	Protected Sub SetRowDelete(drRow As DataRow)
		drRow(0) = Me.m_intCreditID
	End Sub

#End Region

#Region "Static methods"
	''' <summary>
	''' COUNT(*) comes back as an int, so CInt only unboxes it; the count covers the whole table,
	''' because no WHERE clause is passed.
	''' </summary>
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(LoadFromScalar(scCommand))
		End Using
	End Function

	''' <summary>
	''' With no sort list, the SQL has no ORDER BY, so the order of rows in the returned list is up
	''' to the server.
	''' </summary>
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCredit)
		Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

	''' <summary>
	''' The ID is passed as a typed parameter rather than joined into the SQL text. The result is
	''' Nothing when no row has that ID.
	''' </summary>
	Public Shared Function LoadByID(intCreditID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsCredit
		Using scCommand = CreateSelect(New String() {"[CreditID] = @CreditID"}, New SqlParameter() {CreateParam("@CreditID", SqlDbType.Int, intCreditID)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using
	End Function
#End Region

#Region "Bulk upload"
	''' <summary>
	''' Sends only new or dirty records. For example, from 5 records with 2 new and 1 dirty, 3 are
	''' sent and their positions in the filtered array become the record indexes. IDs still reach
	''' the right objects, because the array holds the same references. An empty list still creates
	''' #Source, runs the MERGE, and returns all zeros.
	''' </summary>
	Public Shared Function Save(lstRecords As List(Of DbSmsCredit), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		Dim llRecordsToSave As New LinkedList(Of DbSmsCredit)

		For Each oRecord In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				llRecordsToSave.AddLast(oRecord)
			End If
		Next

		Return BulkMerge(llRecordsToSave.ToArray, blnInsert:=True, blnUpdate:=True, blnDelete:=False, scConnection:=scConnection, stTransaction:=stTransaction)
	End Function

	''' <summary>
	''' Sends every record and enables the delete branch: any Credits row whose CreditID is not in
	''' the list is deleted, so an empty list deletes every row. Clean records match but carry
	''' __MODIFIED__ 0, so they are not updated.
	''' </summary>
	Public Shared Function Sync(lstRecords As List(Of DbSmsCredit), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		Return BulkMerge(lstRecords.ToArray, blnInsert:=True, blnUpdate:=True, blnDelete:=True, scConnection:=scConnection, stTransaction:=stTransaction)
	End Function
#End Region

#Region "Bulk delete"
	''' <summary>
	''' Returns the number of rows removed. A record that was never saved is sent with CreditID 0
	''' and removes a row only if one with that ID exists.
	''' </summary>
	Public Shared Function Delete(lstRecords As List(Of DbSmsCredit), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
	End Function
#End Region

#Region "Bulk merge"
	''' <summary>
	''' Steps, in order: create #Source, bulk copy the records, run the MERGE, read its output, drop
	''' #Source, then clear the flags. #Source must not already exist on this connection, or the
	''' CREATE TABLE fails.
	''' </summary>
	Protected Shared Function BulkMerge(atRecords() As DbSmsCredit, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim oException As Exception = Nothing
		Dim oChanges As Changes

		' Created outside the Try, so if creation fails there is no table to drop and the
		' exception leaves the method directly.
		CreateMergeSourceTempTable(scConnection, stTransaction)

		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch ex As Exception
			oException = ex
		Finally
			' Drops #Source after success, or after failure when no transaction was given. When a
			' transaction was given and something failed, the drop is skipped and the table's fate
			' is left to that transaction.
			If oException Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		' Rethrown only after the Finally block has run, so the table cleanup above always happens
		' first.
		If oException IsNot Nothing Then
			Throw oException
		End If

		' Every record that was sent, including matched records the MERGE left alone, becomes not
		' new and not dirty; this happens only when the whole merge succeeded.
		For Each oRecord In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return oChanges
	End Function

	''' <summary>
	''' Same temp-table lifecycle as BulkMerge, but #Source holds only CreditID and the operation is
	''' a joined DELETE.
	''' </summary>
	Protected Shared Function BulkDelete(atRecords() As DbSmsCredit, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
		Dim oException As Exception = Nothing
		Dim intResult As Integer

		CreateDeleteSourceTempTable(scConnection, stTransaction)

		Try
			Using dtTable = CreateBulkDeleteTable()
				Dim drRow As DataRow

				For Each oRecord In atRecords
					drRow = dtTable.NewRow
					oRecord.SetRowDelete(drRow)
					dtTable.Rows.Add(drRow)
				Next

				' Uses the caller's transaction so the copy is part of it. Columns are mapped by
				' name, so DataTable names must match #Source exactly.
				Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					bcCopy.DestinationTableName = "#Source"

					For Each oColumn As DataColumn In dtTable.Columns
						bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
					Next

					bcCopy.WriteToServer(dtTable)
				End Using
			End Using

			' ExecuteNonQuery returns the number of Credits rows the join deleted, and that is the
			' value this method returns.
			Using scDelete = CreateBulkDelete(scConnection, stTransaction)
				intResult = scDelete.ExecuteNonQuery
			End Using
		Catch ex As Exception
			oException = ex
		Finally
			If oException Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If oException IsNot Nothing Then
			Throw oException
		End If

		Return intResult
	End Function
#End Region

#Region "Static helper methods"
	''' <summary>
	''' Each output row holds the CreditID, the action and the record index. For example, if the
	''' third record sent is inserted with ID 812, the row reads 812, INSERT, 2, and
	''' atRecords(2).CreditID becomes 812. Deleted rows have no source row, so their index is NULL
	''' and they are only counted.
	''' </summary>
	Protected Shared Function ProcessMerge(atRecords() As DbSmsCredit, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim intInsertCount, intUpdateCount, intDeleteCount As Integer

		Using drReader = scMerge.ExecuteReader
			Try
				While drReader.Read
					If Not drReader.IsDBNull(2) Then
						atRecords(CType(drReader(2), Integer)).CreditID = CType(drReader(0), Integer)
					End If

					' The MERGE $action values are INSERT, UPDATE and DELETE. They are lowercased
					' before matching, and any other value is ignored.
					Select Case CType(drReader(1), String).ToLower
						Case "insert"
							intInsertCount += 1

						Case "update"
							intUpdateCount += 1

						Case "delete"
							intDeleteCount += 1
					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return New Changes(intInsertCount, intUpdateCount, intDeleteCount)
	End Function

	''' <summary>
	''' Builds one DataTable row per record, in array order, and bulk copies the rows into #Source.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsCredit, scConnection As SqlConnection, stTransaction As SqlTransaction)
		Using dtTable = CreateBulkMergeTable()
			Dim drRow As DataRow

			For Each oRecord In atRecords
				drRow = dtTable.NewRow
				oRecord.SetRowMerge(drRow)
				dtTable.Rows.Add(drRow)
			Next

			Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				bcCopy.DestinationTableName = "#Source"

				' The DataTable has no __RecordIndex__ column, so the server fills that identity
				' column with 0, 1, 2 and so on as rows arrive in DataTable order. ProcessMerge
				' relies on that value being the record's array index.
				For Each oColumn As DataColumn In dtTable.Columns
					bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next

				bcCopy.WriteToServer(dtTable)
			End Using
		End Using
	End Sub

	''' <summary>
	''' The # prefix makes the table local to this connection's session. Strings are NVARCHAR(MAX),
	''' so the bulk copy never truncates them, and any length limit is applied only when the MERGE
	''' writes into Credits. __MODIFIED__ is NOT NULL, so every row must carry a flag, and
	''' SetRowMerge always sets one.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strSql As String = "CREATE TABLE [#Source] ([CreditID] INT, [CompanyID] INT, [RequestedDate] DATETIME, [CustomerReference] NVARCHAR(MAX), [OrderID] INT, [CreditReasonID] INT, [Comment] NVARCHAR(MAX), [CreditApproved] BIT, [ApprovedByID] INT, [Imported] BIT, [Restock] BIT, [CreditCreated] DATETIME, [CreditCreatedByID] DECIMAL(29,9), [CreditInternalNote] NVARCHAR(MAX), [OrdersLocationID] INT, [CreditOrderID] INT, [DriverPickup] BIT, [ExternalCreditID] NVARCHAR(MAX), [CreditExportedBC] BIT, [CreditExportedBCDate] DATETIME2(7), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
			scCreate.CommandTimeout = DbSmsCredit.SQLTIMEOUT
			scCreate.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Holds only the key column, to match CreateBulkDeleteTable and the join in CreateBulkDelete.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strSql As String = "CREATE TABLE [#Source] ([CreditID] INT)"

		Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
			scCreate.CommandTimeout = DbSmsCredit.SQLTIMEOUT
			scCreate.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Shared by the merge and delete paths, because both use the same table name #Source.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strSql As String = "DROP TABLE [#Source]"

		Using scDrop As New SqlCommand(strSql, scConnection, stTransaction)
			scDrop.CommandTimeout = DbSmsCredit.SQLTIMEOUT
			scDrop.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Column names and order must match #Source and the index order of SetRowMerge. The table name
	''' given here has no effect on the bulk copy target.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		Dim dtTable As New DataTable("Credits")

		dtTable.Columns.Add("CreditID", GetType(Integer))
		dtTable.Columns.Add("CompanyID", GetType(Integer))
		dtTable.Columns.Add("RequestedDate", GetType(DateTime))
		dtTable.Columns.Add("CustomerReference", GetType(String))
		dtTable.Columns.Add("OrderID", GetType(Integer))
		dtTable.Columns.Add("CreditReasonID", GetType(Integer))
		dtTable.Columns.Add("Comment", GetType(String))
		dtTable.Columns.Add("CreditApproved", GetType(Boolean))
		dtTable.Columns.Add("ApprovedByID", GetType(Integer))
		dtTable.Columns.Add("Imported", GetType(Boolean))
		dtTable.Columns.Add("Restock", GetType(Boolean))
		dtTable.Columns.Add("CreditCreated", GetType(DateTime))
		dtTable.Columns.Add("CreditCreatedByID", GetType(Decimal))
		dtTable.Columns.Add("CreditInternalNote", GetType(String))
		dtTable.Columns.Add("OrdersLocationID", GetType(Integer))
		dtTable.Columns.Add("CreditOrderID", GetType(Integer))
		dtTable.Columns.Add("DriverPickup", GetType(Boolean))
		dtTable.Columns.Add("ExternalCreditID", GetType(String))
		dtTable.Columns.Add("CreditExportedBC", GetType(Boolean))
		dtTable.Columns.Add("CreditExportedBCDate", GetType(DateTime))
		dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

		Return dtTable
	End Function

	''' <summary>
	''' A single key column, filled by SetRowDelete.
	''' </summary>
	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtTable As New DataTable("Credits")

		dtTable.Columns.Add("CreditID", GetType(Integer))

		Return dtTable
	End Function
#End Region

#Region "Database data loader"
	''' <summary>
	''' Returns the first column of the first row, exactly as ExecuteScalar gives it.
	''' </summary>
	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
		Return scCommand.ExecuteScalar
	End Function

	''' <summary>
	''' Reads at most one row, and any further rows are ignored. Returns Nothing when the query
	''' finds no row.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCredit
		Dim oRecord As DbSmsCredit = Nothing

		Using drReader = scCommand.ExecuteReader()
			Try
				If drReader.Read() Then
					oRecord = New DbSmsCredit(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oRecord
	End Function

	''' <summary>
	''' Builds one record per row with the positional constructor, so the command must select
	''' columns in the order used by CreateSelect.
	''' </summary>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCredit)
		Dim lstRecords As New List(Of DbSmsCredit)

		Using drReader = scCommand.ExecuteReader()
			Try
				While drReader.Read()
					lstRecords.Add(New DbSmsCredit(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords
	End Function
#End Region

#Region "SQL Commands"
	''' <summary>
	''' Swaps the non-Unicode text types for their Unicode versions, so Char, VarChar and Text
	''' parameters are sent as NChar, NVarChar and NText. All other types pass through unchanged.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Select Case sdtType
			Case SqlDbType.Char
				sdtType = SqlDbType.NChar

			Case SqlDbType.VarChar
				sdtType = SqlDbType.NVarChar

			Case SqlDbType.Text
				sdtType = SqlDbType.NText
		End Select

		Return New SqlParameter(strName, sdtType) With {
			.Value = objValue
		}
	End Function

	''' <summary>
	''' Where clauses are inserted into the SQL as raw text; only aspParams carries values.
	''' </summary>
	Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSql As String = "SELECT COUNT(*)" & vbNewLine &
				"FROM [Credits]"
		Dim scCommand As SqlCommand

		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' Each condition is wrapped in parentheses and joined with AND. For example, {"a = 1",
			' "b = 2"} becomes "WHERE (a = 1)", then a new line with "AND (b = 2)".
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		scCommand = New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = DbSmsCredit.SQLTIMEOUT

		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	''' <summary>
	''' Passes -1 as the limit, which means no TOP clause.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSql As String
		Dim scCommand As SqlCommand

		' Any negative limit means all rows. A limit of 5 gives "SELECT TOP (5) ", and 0 gives TOP
		' (0), which returns no rows.
		If intLimit < 0 Then
			strSql = "SELECT "
		Else
			strSql = "SELECT TOP (" & intLimit & ") "
		End If

		' This column order is what the positional reader constructor and EscapedSelectFields
		' depend on.
		strSql &= "[CreditID], [CompanyID], [RequestedDate], [CustomerReference], [OrderID], [CreditReasonID], [Comment], [CreditApproved], [ApprovedByID], [Imported], [Restock], [CreditCreated], [CreditCreatedByID], [CreditInternalNote], [OrdersLocationID], [CreditOrderID], [DriverPickup], [ExternalCreditID], [CreditExportedBC], [CreditExportedBCDate]" & vbNewLine &
				"FROM [Credits]"

		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		End If

		' Sort entries are raw SQL fragments, joined with commas in the order given.
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			strSql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
		End If

		scCommand = New SqlCommand(strSql, scConnection, stTransaction)
		scCommand.CommandTimeout = DbSmsCredit.SQLTIMEOUT

		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		Return scCommand
	End Function

	''' <summary>
	''' The parameters have no values yet; SetParamsInsert fills them by position.
	''' </summary>
	Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' The generated key is collected into @Output and then selected, so the batch returns it
		' as a single result set for Save to read.
		Dim strSql As String = "DECLARE @Output TABLE([CreditID] INT);" & vbNewLine &
				"INSERT INTO [Credits] ([CompanyID], [RequestedDate], [CustomerReference], [OrderID], [CreditReasonID], [Comment], [CreditApproved], [ApprovedByID], [Imported], [Restock], [CreditCreated], [CreditCreatedByID], [CreditInternalNote], [OrdersLocationID], [CreditOrderID], [DriverPickup], [ExternalCreditID], [CreditExportedBC], [CreditExportedBCDate])" & vbNewLine &
				"OUTPUT INSERTED.[CreditID] INTO @Output" & vbNewLine &
				"VALUES (@CompanyID, @RequestedDate, @CustomerReference, @OrderID, @CreditReasonID, @Comment, @CreditApproved, @ApprovedByID, @Imported, @Restock, @CreditCreated, @CreditCreatedByID, @CreditInternalNote, @OrdersLocationID, @CreditOrderID, @DriverPickup, @ExternalCreditID, @CreditExportedBC, @CreditExportedBCDate);" & vbNewLine &
				"SELECT * FROM @Output"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = DbSmsCredit.SQLTIMEOUT
		}

		' These parameters are added in the same order SetParamsInsert indexes them, so a new
		' column needs a matching insertion in both places.
		scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)
		scCommand.Parameters.Add("@RequestedDate", SqlDbType.DateTime)
		scCommand.Parameters.Add("@CustomerReference", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@OrderID", SqlDbType.Int)
		scCommand.Parameters.Add("@CreditReasonID", SqlDbType.Int)
		scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@CreditApproved", SqlDbType.Bit)
		scCommand.Parameters.Add("@ApprovedByID", SqlDbType.Int)
		scCommand.Parameters.Add("@Imported", SqlDbType.Bit)
		scCommand.Parameters.Add("@Restock", SqlDbType.Bit)
		scCommand.Parameters.Add("@CreditCreated", SqlDbType.DateTime)
		scCommand.Parameters.Add("@CreditCreatedByID", SqlDbType.Decimal)
		scCommand.Parameters.Add("@CreditInternalNote", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@OrdersLocationID", SqlDbType.Int)
		scCommand.Parameters.Add("@CreditOrderID", SqlDbType.Int)
		scCommand.Parameters.Add("@DriverPickup", SqlDbType.Bit)
		scCommand.Parameters.Add("@ExternalCreditID", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@CreditExportedBC", SqlDbType.Bit)
		scCommand.Parameters.Add("@CreditExportedBCDate", SqlDbType.DateTime2)

		Return scCommand
	End Function

	''' <summary>
	''' Updates every column except the key, whichever properties actually changed.
	''' </summary>
	Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSql As String = "UPDATE [Credits]" & vbNewLine &
				"SET [CompanyID] = @CompanyID, [RequestedDate] = @RequestedDate, [CustomerReference] = @CustomerReference, [OrderID] = @OrderID, [CreditReasonID] = @CreditReasonID, [Comment] = @Comment, [CreditApproved] = @CreditApproved, [ApprovedByID] = @ApprovedByID, [Imported] = @Imported, [Restock] = @Restock, [CreditCreated] = @CreditCreated, [CreditCreatedByID] = @CreditCreatedByID, [CreditInternalNote] = @CreditInternalNote, [OrdersLocationID] = @OrdersLocationID, [CreditOrderID] = @CreditOrderID, [DriverPickup] = @DriverPickup, [ExternalCreditID] = @ExternalCreditID, [CreditExportedBC] = @CreditExportedBC, [CreditExportedBCDate] = @CreditExportedBCDate" & vbNewLine &
				"WHERE ([CreditID] = @CreditID)"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = DbSmsCredit.SQLTIMEOUT
		}

		' @CreditID is added first because SetParamsUpdate writes the key to parameter 0.
		scCommand.Parameters.Add("@CreditID", SqlDbType.Int)
		scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)
		scCommand.Parameters.Add("@RequestedDate", SqlDbType.DateTime)
		scCommand.Parameters.Add("@CustomerReference", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@OrderID", SqlDbType.Int)
		scCommand.Parameters.Add("@CreditReasonID", SqlDbType.Int)
		scCommand.Parameters.Add("@Comment", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@CreditApproved", SqlDbType.Bit)
		scCommand.Parameters.Add("@ApprovedByID", SqlDbType.Int)
		scCommand.Parameters.Add("@Imported", SqlDbType.Bit)
		scCommand.Parameters.Add("@Restock", SqlDbType.Bit)
		scCommand.Parameters.Add("@CreditCreated", SqlDbType.DateTime)
		scCommand.Parameters.Add("@CreditCreatedByID", SqlDbType.Decimal)
		scCommand.Parameters.Add("@CreditInternalNote", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@OrdersLocationID", SqlDbType.Int)
		scCommand.Parameters.Add("@CreditOrderID", SqlDbType.Int)
		scCommand.Parameters.Add("@DriverPickup", SqlDbType.Bit)
		scCommand.Parameters.Add("@ExternalCreditID", SqlDbType.NVarChar)
		scCommand.Parameters.Add("@CreditExportedBC", SqlDbType.Bit)
		scCommand.Parameters.Add("@CreditExportedBCDate", SqlDbType.DateTime2)

		Return scCommand
	End Function

	''' <summary>
	''' SetParamsDelete fills the single parameter, position 0.
	''' </summary>
	Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSql As String = "DELETE FROM [Credits]" & vbNewLine &
				"WHERE [CreditID] = @CreditID"

		Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = DbSmsCredit.SQLTIMEOUT
		}

		scCommand.Parameters.Add("@CreditID", SqlDbType.Int)

		Return scCommand
	End Function

	''' <summary>
	''' With a null or empty partition list, which every call here passes, only the key match is
	''' used and the delete branch has no filter.
	''' </summary>
	Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSql As String

		strSql = "DECLARE @Output TABLE([CreditID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
				"MERGE INTO [Credits] AS d" & vbNewLine &
				"USING [#Source] AS s" & vbNewLine &
				"ON (((d.[CreditID] IS NOT NULL AND s.[CreditID] IS NOT NULL AND d.[CreditID] = s.[CreditID]) OR (d.[CreditID] IS NULL AND s.[CreditID] IS NULL)))" & vbNewLine

		If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
			strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
		End If

		If blnInsert Then
			strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
			strSql &= "    THEN INSERT ([CompanyID], [RequestedDate], [CustomerReference], [OrderID], [CreditReasonID], [Comment], [CreditApproved], [ApprovedByID], [Imported], [Restock], [CreditCreated], [CreditCreatedByID], [CreditInternalNote], [OrdersLocationID], [CreditOrderID], [DriverPickup], [ExternalCreditID], [CreditExportedBC], [CreditExportedBCDate])" & vbNewLine
			strSql &= "    VALUES (s.[CompanyID], s.[RequestedDate], s.[CustomerReference], s.[OrderID], s.[CreditReasonID], s.[Comment], s.[CreditApproved], s.[ApprovedByID], s.[Imported], s.[Restock], s.[CreditCreated], s.[CreditCreatedByID], s.[CreditInternalNote], s.[OrdersLocationID], s.[CreditOrderID], s.[DriverPickup], s.[ExternalCreditID], s.[CreditExportedBC], s.[CreditExportedBCDate])" & vbNewLine
		End If

		If blnDelete Then
			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
				' With partition fields, deletion is limited to target rows whose partition
				' columns equal @-named parameters of the same names.
				strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
			Else
				strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If

			strSql &= "    THEN DELETE" & vbNewLine
		End If

		If blnUpdate Then
			' Matched rows are updated only when the source row's dirty flag is 1, so clean
			' records sent by Sync leave their rows untouched.
			strSql &= "WHEN MATCHED AND " & EscapeSqlName(DbSmsCredit.BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
			strSql &= "    THEN UPDATE SET d.[CompanyID] = s.[CompanyID], d.[RequestedDate] = s.[RequestedDate], d.[CustomerReference] = s.[CustomerReference], d.[OrderID] = s.[OrderID], d.[CreditReasonID] = s.[CreditReasonID], d.[Comment] = s.[Comment], d.[CreditApproved] = s.[CreditApproved], d.[ApprovedByID] = s.[ApprovedByID], d.[Imported] = s.[Imported], d.[Restock] = s.[Restock], d.[CreditCreated] = s.[CreditCreated], d.[CreditCreatedByID] = s.[CreditCreatedByID], d.[CreditInternalNote] = s.[CreditInternalNote], d.[OrdersLocationID] = s.[OrdersLocationID], d.[CreditOrderID] = s.[CreditOrderID], d.[DriverPickup] = s.[DriverPickup], d.[ExternalCreditID] = s.[ExternalCreditID], d.[CreditExportedBC] = s.[CreditExportedBC], d.[CreditExportedBCDate] = s.[CreditExportedBCDate]" & vbNewLine
		End If

		' INSERTED.[CreditID] gives the new or updated key, and is NULL for deletes.
		' s.[__RecordIndex__] links each output row back to its array position.
		strSql &= "OUTPUT INSERTED.[CreditID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
		strSql &= "SELECT * FROM @Output"

		Return New SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = DbSmsCredit.SQLTIMEOUT
		}
	End Function

	''' <summary>
	''' Uses the same null-safe key match as the MERGE; rows in Credits with no matching key are
	''' left alone.
	''' </summary>
	Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSql As String = "DELETE d" & vbNewLine &
				"FROM [Credits] d" & vbNewLine &
				"INNER JOIN [#Source] s ON (((d.[CreditID] IS NOT NULL AND s.[CreditID] IS NOT NULL AND d.[CreditID] = s.[CreditID]) OR (d.[CreditID] IS NULL AND s.[CreditID] IS NULL)))"

		Return New SqlCommand(strSql, scConnection, stTransaction) With {
			.CommandTimeout = DbSmsCredit.SQLTIMEOUT
		}
	End Function
#End Region

#Region "Escaping"
	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket: a]b becomes [a]]b].
	''' </summary>
	Protected Shared Function EscapeSqlName(strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function
#End Region

#Region "Ordinals class"
	''' <summary>
	''' Holds the reader column position of each field, or -1 when the field is absent, for the
	''' ordinal-based constructor.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldCreditID As Integer
		Public FieldCompanyID As Integer
		Public FieldRequestedDate As Integer
		Public FieldCustomerReference As Integer
		Public FieldOrderID As Integer
		Public FieldCreditReasonID As Integer
		Public FieldComment As Integer
		Public FieldCreditApproved As Integer
		Public FieldApprovedByID As Integer
		Public FieldImported As Integer
		Public FieldRestock As Integer
		Public FieldCreditCreated As Integer
		Public FieldCreditCreatedByID As Integer
		Public FieldCreditInternalNote As Integer
		Public FieldOrdersLocationID As Integer
		Public FieldCreditOrderID As Integer
		Public FieldDriverPickup As Integer
		Public FieldExternalCreditID As Integer
		Public FieldCreditExportedBC As Integer
		Public FieldCreditExportedBCDate As Integer

		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstNames As List(Of String)

			lstNames = New List(Of String)
			' Column names are lowercased so that lookups ignore case.
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstNames.Add(drReader.GetName(intIndex).ToLower)
			Next

			' The prefix is not lowercased, so it has to be given in lowercase. With the prefix
			' "c_", the lookup searches for "c_creditid". When a name appears twice, IndexOf
			' returns the first position.
			Me.FieldCreditID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditid")
			Me.FieldCompanyID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "companyid")
			Me.FieldRequestedDate = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "requesteddate")
			Me.FieldCustomerReference = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "customerreference")
			Me.FieldOrderID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "orderid")
			Me.FieldCreditReasonID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditreasonid")
			Me.FieldComment = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "comment")
			Me.FieldCreditApproved = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditapproved")
			Me.FieldApprovedByID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "approvedbyid")
			Me.FieldImported = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "imported")
			Me.FieldRestock = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "restock")
			Me.FieldCreditCreated = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditcreated")
			Me.FieldCreditCreatedByID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditcreatedbyid")
			Me.FieldCreditInternalNote = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditinternalnote")
			Me.FieldOrdersLocationID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "orderslocationid")
			Me.FieldCreditOrderID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditorderid")
			Me.FieldDriverPickup = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "driverpickup")
			Me.FieldExternalCreditID = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "externalcreditid")
			Me.FieldCreditExportedBC = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditexportedbc")
			Me.FieldCreditExportedBCDate = lstNames.IndexOf((If(strFieldPrefix, String.Empty)) & "creditexportedbcdate")
		End Sub
	End Class
#End Region

#Region "Changes structure"
	''' <summary>
	''' Counts the actions reported by one bulk merge.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			' Total is the sum of the three counts: for example, 2 inserted, 3 updated and 1
			' deleted give a Total of 6.
			Me.Total = intInserted + intUpdated + intDeleted
			Me.Inserted = intInserted
			Me.Updated = intUpdated
			Me.Deleted = intDeleted
		End Sub
	End Structure
#End Region

#Region "Async static methods"
	''' <summary>
	''' Same queries as GetCount, LoadAll and LoadByID, awaited through the async loaders.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using
	End Function

	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCredit))
		Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

	Public Shared Async Function LoadByIDAsync(intCreditID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCredit)
		Using scCommand = CreateSelect(New String() {"[CreditID] = @CreditID"}, New SqlParameter() {CreateParam("@CreditID", SqlDbType.Int, intCreditID)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function
#End Region

#Region "Async Save/Insert"
	''' <summary>
	''' Same decision tree and flag handling as Save, with the reader and the non-query awaited.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If Me.m_blnIsNew Then
			Using scCommand = CreateInsert(scConnection, stTransaction)
				Me.SetParamsInsert(scCommand)
				Using drReader = Await scCommand.ExecuteReaderAsync()
					Try
						If Await drReader.ReadAsync() Then
							Me.CreditID = CType(drReader(0), Integer)
						End If
					Finally
						drReader.Close()
					End Try
				End Using
				Me.m_blnIsNew = False
				Me.m_blnIsDirty = False
			End Using
		Else
			If Me.m_blnIsDirty Then
				Using scCommand = CreateUpdate(scConnection, stTransaction)
					Me.SetParamsUpdate(scCommand)
					Await scCommand.ExecuteNonQueryAsync()
					Me.m_blnIsNew = False
					Me.m_blnIsDirty = False
				End Using
			End If
		End If
	End Function
#End Region

#Region "Async Delete"
	''' <summary>
	''' Same as Delete: a new record makes no call, and the flags are left unchanged.
	''' </summary>
	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If Not Me.m_blnIsNew Then
			Using scCommand = CreateDelete(scConnection, stTransaction)
				Me.SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using
		End If
	End Function
#End Region

#Region "Async bulk upload"
	''' <summary>
	''' Same filtering as the synchronous Save overload, so only new or dirty records reach
	''' BulkMergeAsync.
	''' </summary>
	Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsCredit), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Dim llRecordsToSave As New LinkedList(Of DbSmsCredit)

		For Each oRecord In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				llRecordsToSave.AddLast(oRecord)
			End If
		Next

		Return Await BulkMergeAsync(llRecordsToSave.ToArray, blnInsert:=True, blnUpdate:=True, blnDelete:=False, scConnection:=scConnection, stTransaction:=stTransaction)
	End Function

	''' <summary>
	''' Like Sync, this deletes every Credits row whose key is not in the list.
	''' </summary>
	Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsCredit), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Return Await BulkMergeAsync(lstRecords.ToArray, blnInsert:=True, blnUpdate:=True, blnDelete:=True, scConnection:=scConnection, stTransaction:=stTransaction)
	End Function
#End Region

#Region "Async bulk delete"
	Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsCredit), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
	End Function
#End Region

#Region "Async bulk merge"
	''' <summary>
	''' Same steps and cleanup rule as BulkMerge. The Finally block drops #Source with the
	''' synchronous DropSourceTempTable.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync(atRecords() As DbSmsCredit, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim oException As Exception = Nothing
		Dim oChanges As Changes

		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

		Try
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch ex As Exception
			oException = ex
		Finally
			If oException Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If oException IsNot Nothing Then
			Throw oException
		End If

		For Each oRecord In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return oChanges
	End Function

	''' <summary>
	''' Same lifecycle as BulkDelete, with the table creation, bulk copy and delete awaited.
	''' </summary>
	Protected Shared Async Function BulkDeleteAsync(atRecords() As DbSmsCredit, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
		Dim oException As Exception = Nothing
		Dim intResult As Integer

		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

		Try
			Using dtTable = CreateBulkDeleteTable()
				Dim drRow As DataRow

				For Each oRecord In atRecords
					drRow = dtTable.NewRow
					oRecord.SetRowDelete(drRow)
					dtTable.Rows.Add(drRow)
				Next

				Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					bcCopy.DestinationTableName = "#Source"

					For Each oColumn As DataColumn In dtTable.Columns
						bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
					Next

					Await bcCopy.WriteToServerAsync(dtTable)
				End Using
			End Using

			Using scDelete = CreateBulkDelete(scConnection, stTransaction)
				intResult = Await scDelete.ExecuteNonQueryAsync
			End Using
		Catch ex As Exception
			oException = ex
		Finally
			If oException Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		If oException IsNot Nothing Then
			Throw oException
		End If

		Return intResult
	End Function
#End Region

#Region "Async static helper methods"
	''' <summary>
	''' Same output handling as ProcessMerge: IDs are written back by record index, and actions are
	''' counted.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsCredit, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim intInsertCount, intUpdateCount, intDeleteCount As Integer

		Using drReader = Await scMerge.ExecuteReaderAsync
			Try
				While Await drReader.ReadAsync
					If Not drReader.IsDBNull(2) Then
						atRecords(CType(drReader(2), Integer)).CreditID = CType(drReader(0), Integer)
					End If

					Select Case CType(drReader(1), String).ToLower
						Case "insert"
							intInsertCount += 1

						Case "update"
							intUpdateCount += 1

						Case "delete"
							intDeleteCount += 1
					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return New Changes(intInsertCount, intUpdateCount, intDeleteCount)
	End Function

	''' <summary>
	''' Same row building and name mapping as UploadMergeRecordsToTemp, with an awaited bulk copy.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsCredit, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Using dtTable = CreateBulkMergeTable()
			Dim drRow As DataRow

			For Each oRecord In atRecords
				drRow = dtTable.NewRow
				oRecord.SetRowMerge(drRow)
				dtTable.Rows.Add(drRow)
			Next

			Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				bcCopy.DestinationTableName = "#Source"

				For Each oColumn As DataColumn In dtTable.Columns
					bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next

				Await bcCopy.WriteToServerAsync(dtTable)
			End Using
		End Using
	End Function

	''' <summary>
	''' The column definitions must stay identical to CreateMergeSourceTempTable, since both build
	''' the same #Source.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strSql As String = "CREATE TABLE [#Source] ([CreditID] INT, [CompanyID] INT, [RequestedDate] DATETIME, [CustomerReference] NVARCHAR(MAX), [OrderID] INT, [CreditReasonID] INT, [Comment] NVARCHAR(MAX), [CreditApproved] BIT, [ApprovedByID] INT, [Imported] BIT, [Restock] BIT, [CreditCreated] DATETIME, [CreditCreatedByID] DECIMAL(29,9), [CreditInternalNote] NVARCHAR(MAX), [OrdersLocationID] INT, [CreditOrderID] INT, [DriverPickup] BIT, [ExternalCreditID] NVARCHAR(MAX), [CreditExportedBC] BIT, [CreditExportedBCDate] DATETIME2(7), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
			scCreate.CommandTimeout = DbSmsCredit.SQLTIMEOUT
			Await scCreate.ExecuteNonQueryAsync()
		End Using
	End Function

	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strSql As String = "CREATE TABLE [#Source] ([CreditID] INT)"

		Using scCreate As New SqlCommand(strSql, scConnection, stTransaction)
			scCreate.CommandTimeout = DbSmsCredit.SQLTIMEOUT
			Await scCreate.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Same DROP statement as DropSourceTempTable; the bulk methods here call the synchronous one.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strSql As String = "DROP TABLE [#Source]"

		Using scDrop As New SqlCommand(strSql, scConnection, stTransaction)
			scDrop.CommandTimeout = DbSmsCredit.SQLTIMEOUT
			Await scDrop.ExecuteNonQueryAsync()
		End Using
	End Function
#End Region

#Region "Async database data loader"
	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync
	End Function

	''' <summary>
	''' Like LoadFromCommand, this reads at most one row and returns Nothing when there is none.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCredit)
		Dim oRecord As DbSmsCredit = Nothing

		Using drReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					oRecord = New DbSmsCredit(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using

		Return oRecord
	End Function

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCredit))
		Dim lstRecords As New List(Of DbSmsCredit)

		Using drReader = Await scCommand.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					lstRecords.Add(New DbSmsCredit(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using

		Return lstRecords
	End Function
#End Region

End Class
