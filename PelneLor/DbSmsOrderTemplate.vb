' Maps rows of the [OrderTemplates] SQL Server table to objects that track whether they are new or
' changed, and reports each property change through INotifyPropertyChanged. Records are read from
' a SqlDataReader in one of two ways: by the fixed column order that CreateSelect emits, or by
' column positions that an Ordinals object finds by name. Single records are written with
' parameterised INSERT, UPDATE and DELETE commands, whose parameter positions must match the
' SetParams methods. Lists take a bulk path instead: create the #Source temp table, bulk-copy rows
' into it, run one MERGE or joined DELETE against it, then drop the table. The private new and
' dirty flags decide which statement a save issues, and they are cleared once the database write
' succeeds.
Option Strict On

Imports System.Data.SqlClient
Imports System.ComponentModel

Public Class DbSmsOrderTemplate
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' CommandTimeout is measured in seconds, so every command built in this class is given 30000
	''' seconds before the client stops waiting.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000
	''' <summary>
	''' Name of the extra bit column carried in the bulk merge DataTable and in #Source. The MERGE
	''' updates a matched row only when this flag is 1, so unchanged records sent by Sync leave
	''' their table row as it is.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	''' <summary>
	''' Bracketed column names in the same order as the SELECT built by CreateSelect and read by the
	''' positional reader constructor; FieldLengths and FieldPrecisions are aligned to this array by
	''' index.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields() As String =
	 New String() {"[OrderTemplateID]", "[OrderTemplateActive]", "[OrderTemplateDescription]", "[CompanyID]", "[OrderTemplateOrderNo]",
	 "[OrderTemplateOrderInstructions]", "[OrderTemplateOrderNote]", "[OrderTemplateAll]", "[OrderTemplateMon]",
	 "[OrderTemplateTue]", "[OrderTemplateWed]", "[OrderTemplateThu]", "[OrderTemplateFri]", "[OrderTemplateSat]", "[OrderTemplateSun]"}

	''' <summary>
	''' Maximum text length per column, indexed like EscapedSelectFields, with Nothing for columns
	''' that are not text. For example, index 2 is [OrderTemplateDescription] at 250 and index 4 is
	''' [OrderTemplateOrderNo] at 50.
	''' </summary>
	Public Shared ReadOnly FieldLengths() As Integer? =
	 New Integer?() {Nothing, Nothing, 250, Nothing, 50, 500, 500, Nothing,
	 Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}

	''' <summary>
	''' Numeric precision per column, indexed like EscapedSelectFields; every entry is Nothing,
	''' which fits the integer, bit and text columns listed there.
	''' </summary>
	Public Shared ReadOnly FieldPrecisions() As Integer? =
	 New Integer?() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
	 Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}

	''' <summary>
	''' The same limits as the text entries of FieldLengths, exposed one per column so a caller can
	''' read a single limit by name.
	''' </summary>
	Public Shared ReadOnly FieldLength_OrderTemplateDescription As Integer = 250
	Public Shared ReadOnly FieldLength_OrderTemplateOrderNo As Integer = 50
	Public Shared ReadOnly FieldLength_OrderTemplateOrderInstructions As Integer = 500
	Public Shared ReadOnly FieldLength_OrderTemplateOrderNote As Integer = 500

#Region "Properties"

	Private m_intOrderTemplateID As Integer
	''' <summary>
	''' Identity key of the row. Its setter raises PropertyChanged but, unlike every other setter,
	''' leaves the dirty flag alone, so assigning an ID neither triggers an UPDATE in Save nor marks
	''' the record as modified for the bulk merge. Save and ProcessMerge use this setter to copy in
	''' the key generated by the database.
	''' </summary>
	Public Property OrderTemplateID() As Integer
		Get
			Return m_intOrderTemplateID
		End Get
		Set(value As Integer)
			If Not m_intOrderTemplateID.Equals(value) Then
				m_intOrderTemplateID = value
				RaisePropertyChanged("OrderTemplateID")
			End If
		End Set
	End Property

	Private m_blnOrderTemplateActive As Boolean
	''' <summary>
	''' Every remaining setter follows the same steps: compare, store, set the dirty flag, then
	''' raise PropertyChanged. Assigning a value equal to the current one therefore changes nothing
	''' and raises no event.
	''' </summary>
	Public Property OrderTemplateActive() As Boolean
		Get
			Return m_blnOrderTemplateActive
		End Get
		Set(value As Boolean)
			If Not m_blnOrderTemplateActive.Equals(value) Then
				m_blnOrderTemplateActive = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateActive")
			End If
		End Set
	End Property

	Private m_strOrderTemplateDescription As String
	Public Property OrderTemplateDescription() As String
		Get
			Return m_strOrderTemplateDescription
		End Get
		Set(value As String)
			' Object.Equals treats two Nothing values as equal and compares strings by value and
			' case-sensitively, so changing only the letter case still marks the record dirty.
			If Not Object.Equals(m_strOrderTemplateDescription, value) Then
				m_strOrderTemplateDescription = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateDescription")
			End If
		End Set
	End Property

	Private m_intCompanyID As Integer?
	Public Property CompanyID() As Integer?
		Get
			Return m_intCompanyID
		End Get
		Set(value As Integer?)
			' Equals on a nullable treats Nothing as equal to Nothing and a value as never equal
			' to Nothing, so switching between Nothing and 0 counts as a change.
			If Not m_intCompanyID.Equals(value) Then
				m_intCompanyID = value
				m_blnIsDirty = True
				RaisePropertyChanged("CompanyID")
			End If
		End Set
	End Property

	Private m_strOrderTemplateOrderNo As String
	Public Property OrderTemplateOrderNo() As String
		Get
			Return m_strOrderTemplateOrderNo
		End Get
		Set(value As String)
			If Not Object.Equals(m_strOrderTemplateOrderNo, value) Then
				m_strOrderTemplateOrderNo = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateOrderNo")
			End If
		End Set
	End Property

	Private m_strOrderTemplateOrderInstructions As String
	Public Property OrderTemplateOrderInstructions() As String
		Get
			Return m_strOrderTemplateOrderInstructions
		End Get
		Set(value As String)
			If Not Object.Equals(m_strOrderTemplateOrderInstructions, value) Then
				m_strOrderTemplateOrderInstructions = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateOrderInstructions")
			End If
		End Set
	End Property

	Private m_strOrderTemplateOrderNote As String
	Public Property OrderTemplateOrderNote() As String
		Get
			Return m_strOrderTemplateOrderNote
		End Get
		Set(value As String)
			If Not Object.Equals(m_strOrderTemplateOrderNote, value) Then
				m_strOrderTemplateOrderNote = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateOrderNote")
			End If
		End Set
	End Property

	''' <summary>
	''' OrderTemplateAll and the seven day flags are tri-state: True, False or Nothing, and Nothing
	''' is written to the database as SQL NULL.
	''' </summary>
	Private m_blnOrderTemplateAll As Boolean?
	Public Property OrderTemplateAll() As Boolean?
		Get
			Return m_blnOrderTemplateAll
		End Get
		Set(value As Boolean?)
			If Not m_blnOrderTemplateAll.Equals(value) Then
				m_blnOrderTemplateAll = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateAll")
			End If
		End Set
	End Property

	Private m_blnOrderTemplateMon As Boolean?
	Public Property OrderTemplateMon() As Boolean?
		Get
			Return m_blnOrderTemplateMon
		End Get
		Set(value As Boolean?)
			If Not m_blnOrderTemplateMon.Equals(value) Then
				m_blnOrderTemplateMon = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateMon")
			End If
		End Set
	End Property

	Private m_blnOrderTemplateTue As Boolean?
	Public Property OrderTemplateTue() As Boolean?
		Get
			Return m_blnOrderTemplateTue
		End Get
		Set(value As Boolean?)
			If Not m_blnOrderTemplateTue.Equals(value) Then
				m_blnOrderTemplateTue = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateTue")
			End If
		End Set
	End Property

	Private m_blnOrderTemplateWed As Boolean?
	Public Property OrderTemplateWed() As Boolean?
		Get
			Return m_blnOrderTemplateWed
		End Get
		Set(value As Boolean?)
			If Not m_blnOrderTemplateWed.Equals(value) Then
				m_blnOrderTemplateWed = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateWed")
			End If
		End Set
	End Property

	Private m_blnOrderTemplateThu As Boolean?
	Public Property OrderTemplateThu() As Boolean?
		Get
			Return m_blnOrderTemplateThu
		End Get
		Set(value As Boolean?)
			If Not m_blnOrderTemplateThu.Equals(value) Then
				m_blnOrderTemplateThu = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateThu")
			End If
		End Set
	End Property

	Private m_blnOrderTemplateFri As Boolean?
	Public Property OrderTemplateFri() As Boolean?
		Get
			Return m_blnOrderTemplateFri
		End Get
		Set(value As Boolean?)
			If Not m_blnOrderTemplateFri.Equals(value) Then
				m_blnOrderTemplateFri = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateFri")
			End If
		End Set
	End Property

	Private m_blnOrderTemplateSat As Boolean?
	Public Property OrderTemplateSat() As Boolean?
		Get
			Return m_blnOrderTemplateSat
		End Get
		Set(value As Boolean?)
			If Not m_blnOrderTemplateSat.Equals(value) Then
				m_blnOrderTemplateSat = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateSat")
			End If
		End Set
	End Property

	Private m_blnOrderTemplateSun As Boolean?
	Public Property OrderTemplateSun() As Boolean?
		Get
			Return m_blnOrderTemplateSun
		End Get
		Set(value As Boolean?)
			If Not m_blnOrderTemplateSun.Equals(value) Then
				m_blnOrderTemplateSun = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderTemplateSun")
			End If
		End Set
	End Property

#End Region

#Region "Constructors"

	''' <summary>
	''' A record built here counts as new, so its first Save inserts it; its ID stays 0 until the
	''' insert returns the generated key.
	''' </summary>
	Public Sub New()
		m_blnIsNew = True
	End Sub

	''' <summary>
	''' Reads by fixed positions 0 to 14, so the reader must return the columns in exactly the order
	''' CreateSelect emits. Records loaded here are neither new nor dirty, so Save sends nothing
	''' until a property changes.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)
		' The ID and the active flag are converted without a NULL check, so a NULL in either
		' column makes the conversion throw.
		m_intOrderTemplateID = CInt(drReader.Item(0))
		m_blnOrderTemplateActive = CBool(drReader.Item(1))
		' IIf evaluates both branches, but reading a NULL item returns DBNull.Value rather than
		' throwing, and CStr(Nothing) yields Nothing, so a NULL column becomes a Nothing string.
		m_strOrderTemplateDescription = CStr(IIf(drReader.IsDBNull(2), Nothing, drReader.Item(2)))
		' If() short-circuits, so CInt is applied only to a value that is not NULL.
		m_intCompanyID = If(drReader.IsDBNull(3), Nothing, New Integer?(CInt(drReader.Item(3))))
		m_strOrderTemplateOrderNo = CStr(IIf(drReader.IsDBNull(4), Nothing, drReader.Item(4)))
		m_strOrderTemplateOrderInstructions = CStr(IIf(drReader.IsDBNull(5), Nothing, drReader.Item(5)))
		m_strOrderTemplateOrderNote = CStr(IIf(drReader.IsDBNull(6), Nothing, drReader.Item(6)))
		m_blnOrderTemplateAll = If(drReader.IsDBNull(7), Nothing, New Boolean?(CBool(drReader.Item(7))))
		m_blnOrderTemplateMon = If(drReader.IsDBNull(8), Nothing, New Boolean?(CBool(drReader.Item(8))))
		m_blnOrderTemplateTue = If(drReader.IsDBNull(9), Nothing, New Boolean?(CBool(drReader.Item(9))))
		m_blnOrderTemplateWed = If(drReader.IsDBNull(10), Nothing, New Boolean?(CBool(drReader.Item(10))))
		m_blnOrderTemplateThu = If(drReader.IsDBNull(11), Nothing, New Boolean?(CBool(drReader.Item(11))))
		m_blnOrderTemplateFri = If(drReader.IsDBNull(12), Nothing, New Boolean?(CBool(drReader.Item(12))))
		m_blnOrderTemplateSat = If(drReader.IsDBNull(13), Nothing, New Boolean?(CBool(drReader.Item(13))))
		m_blnOrderTemplateSun = If(drReader.IsDBNull(14), Nothing, New Boolean?(CBool(drReader.Item(14))))
	End Sub

	''' <summary>
	''' Suited to readers whose columns come in any order or only as a subset, such as a joined
	''' query. A field whose ordinal is -1 keeps its default of 0, False or Nothing. Like the
	''' positional constructor, this one leaves the record neither new nor dirty.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		If oOrdinals.FieldOrderTemplateID > -1 Then m_intOrderTemplateID = CInt(drReader.Item(oOrdinals.FieldOrderTemplateID))
		If oOrdinals.FieldOrderTemplateActive > -1 Then m_blnOrderTemplateActive = CBool(drReader.Item(oOrdinals.FieldOrderTemplateActive))
		If oOrdinals.FieldOrderTemplateDescription > -1 Then m_strOrderTemplateDescription = CStr(IIf(drReader.IsDBNull(oOrdinals.FieldOrderTemplateDescription), Nothing, drReader.Item(oOrdinals.FieldOrderTemplateDescription)))
		If oOrdinals.FieldCompanyID > -1 Then m_intCompanyID = If(drReader.IsDBNull(oOrdinals.FieldCompanyID), Nothing, New Integer?(CInt(drReader.Item(oOrdinals.FieldCompanyID))))
		If oOrdinals.FieldOrderTemplateOrderNo > -1 Then m_strOrderTemplateOrderNo = CStr(IIf(drReader.IsDBNull(oOrdinals.FieldOrderTemplateOrderNo), Nothing, drReader.Item(oOrdinals.FieldOrderTemplateOrderNo)))
		If oOrdinals.FieldOrderTemplateOrderInstructions > -1 Then m_strOrderTemplateOrderInstructions = CStr(IIf(drReader.IsDBNull(oOrdinals.FieldOrderTemplateOrderInstructions), Nothing, drReader.Item(oOrdinals.FieldOrderTemplateOrderInstructions)))
		If oOrdinals.FieldOrderTemplateOrderNote > -1 Then m_strOrderTemplateOrderNote = CStr(IIf(drReader.IsDBNull(oOrdinals.FieldOrderTemplateOrderNote), Nothing, drReader.Item(oOrdinals.FieldOrderTemplateOrderNote)))
		If oOrdinals.FieldOrderTemplateAll > -1 Then m_blnOrderTemplateAll = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateAll), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldOrderTemplateAll))))
		If oOrdinals.FieldOrderTemplateMon > -1 Then m_blnOrderTemplateMon = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateMon), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldOrderTemplateMon))))
		If oOrdinals.FieldOrderTemplateTue > -1 Then m_blnOrderTemplateTue = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateTue), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldOrderTemplateTue))))
		If oOrdinals.FieldOrderTemplateWed > -1 Then m_blnOrderTemplateWed = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateWed), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldOrderTemplateWed))))
		If oOrdinals.FieldOrderTemplateThu > -1 Then m_blnOrderTemplateThu = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateThu), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldOrderTemplateThu))))
		If oOrdinals.FieldOrderTemplateFri > -1 Then m_blnOrderTemplateFri = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateFri), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldOrderTemplateFri))))
		If oOrdinals.FieldOrderTemplateSat > -1 Then m_blnOrderTemplateSat = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateSat), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldOrderTemplateSat))))
		If oOrdinals.FieldOrderTemplateSun > -1 Then m_blnOrderTemplateSun = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateSun), Nothing, New Boolean?(CBool(drReader.Item(oOrdinals.FieldOrderTemplateSun))))
	End Sub

#End Region

#Region "Instance Access"

	''' <summary>
	''' Called only after the backing field has been updated, so a handler that reads the property
	''' sees the new value.
	''' </summary>
	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	''' <summary>
	''' True only for records made with the parameterless constructor, and only until a single save
	''' or a bulk merge succeeds; Delete skips such records.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by every property setter except OrderTemplateID and cleared by a successful save.
	''' SetRowMerge copies it into the __MODIFIED__ column.
	''' </summary>
	Private m_blnIsDirty As Boolean

	Protected Sub SetParamsInsert(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = m_blnOrderTemplateActive
		scCommand.Parameters(1).Value = CType(IIf(m_strOrderTemplateDescription Is Nothing, DBNull.Value, CObj(m_strOrderTemplateDescription)), Object)
		' CObj on an Integer? that holds a value boxes the underlying Integer, so the parameter
		' receives a plain number.
		scCommand.Parameters(2).Value = CType(IIf(m_intCompanyID Is Nothing, DBNull.Value, CObj(m_intCompanyID)), Object)
		scCommand.Parameters(3).Value = CType(IIf(m_strOrderTemplateOrderNo Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderNo)), Object)
		scCommand.Parameters(4).Value = CType(IIf(m_strOrderTemplateOrderInstructions Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderInstructions)), Object)
		scCommand.Parameters(5).Value = CType(IIf(m_strOrderTemplateOrderNote Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderNote)), Object)
		scCommand.Parameters(6).Value = CType(IIf(m_blnOrderTemplateAll Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateAll)), Object)
		scCommand.Parameters(7).Value = CType(IIf(m_blnOrderTemplateMon Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateMon)), Object)
		scCommand.Parameters(8).Value = CType(IIf(m_blnOrderTemplateTue Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateTue)), Object)
		scCommand.Parameters(9).Value = CType(IIf(m_blnOrderTemplateWed Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateWed)), Object)
		scCommand.Parameters(10).Value = CType(IIf(m_blnOrderTemplateThu Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateThu)), Object)
		scCommand.Parameters(11).Value = CType(IIf(m_blnOrderTemplateFri Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateFri)), Object)
		scCommand.Parameters(12).Value = CType(IIf(m_blnOrderTemplateSat Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateSat)), Object)
		scCommand.Parameters(13).Value = CType(IIf(m_blnOrderTemplateSun Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateSun)), Object)
	End Sub

	Protected Sub SetParamsUpdate(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = OrderTemplateID
		scCommand.Parameters(1).Value = m_blnOrderTemplateActive
		scCommand.Parameters(2).Value = CType(IIf(m_strOrderTemplateDescription Is Nothing, DBNull.Value, CObj(m_strOrderTemplateDescription)), Object)
		scCommand.Parameters(3).Value = CType(IIf(m_intCompanyID Is Nothing, DBNull.Value, CObj(m_intCompanyID)), Object)
		scCommand.Parameters(4).Value = CType(IIf(m_strOrderTemplateOrderNo Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderNo)), Object)
		scCommand.Parameters(5).Value = CType(IIf(m_strOrderTemplateOrderInstructions Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderInstructions)), Object)
		scCommand.Parameters(6).Value = CType(IIf(m_strOrderTemplateOrderNote Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderNote)), Object)
		scCommand.Parameters(7).Value = CType(IIf(m_blnOrderTemplateAll Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateAll)), Object)
		scCommand.Parameters(8).Value = CType(IIf(m_blnOrderTemplateMon Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateMon)), Object)
		scCommand.Parameters(9).Value = CType(IIf(m_blnOrderTemplateTue Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateTue)), Object)
		scCommand.Parameters(10).Value = CType(IIf(m_blnOrderTemplateWed Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateWed)), Object)
		scCommand.Parameters(11).Value = CType(IIf(m_blnOrderTemplateThu Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateThu)), Object)
		scCommand.Parameters(12).Value = CType(IIf(m_blnOrderTemplateFri Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateFri)), Object)
		scCommand.Parameters(13).Value = CType(IIf(m_blnOrderTemplateSat Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateSat)), Object)
		scCommand.Parameters(14).Value = CType(IIf(m_blnOrderTemplateSun Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateSun)), Object)
	End Sub

	''' <summary>
	''' CreateDelete declares exactly one parameter, the key.
	''' </summary>
	Protected Sub SetParamsDelete(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = OrderTemplateID
	End Sub

	''' <summary>
	''' Writes one DataTable row by position. Indexes 0 to 14 follow the columns of
	''' CreateBulkMergeTable, and index 15 is the __MODIFIED__ flag. The ID is always written, so a
	''' new record sends 0; the MERGE matches it only if a table row has ID 0, and otherwise inserts
	''' it.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)
		drRow(0) = m_intOrderTemplateID
		drRow(1) = m_blnOrderTemplateActive
		drRow(2) = CType(IIf(m_strOrderTemplateDescription Is Nothing, DBNull.Value, CObj(m_strOrderTemplateDescription)), Object)
		drRow(3) = CType(IIf(m_intCompanyID Is Nothing, DBNull.Value, CObj(m_intCompanyID)), Object)
		drRow(4) = CType(IIf(m_strOrderTemplateOrderNo Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderNo)), Object)
		drRow(5) = CType(IIf(m_strOrderTemplateOrderInstructions Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderInstructions)), Object)
		drRow(6) = CType(IIf(m_strOrderTemplateOrderNote Is Nothing, DBNull.Value, CObj(m_strOrderTemplateOrderNote)), Object)
		drRow(7) = CType(IIf(m_blnOrderTemplateAll Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateAll)), Object)
		drRow(8) = CType(IIf(m_blnOrderTemplateMon Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateMon)), Object)
		drRow(9) = CType(IIf(m_blnOrderTemplateTue Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateTue)), Object)
		drRow(10) = CType(IIf(m_blnOrderTemplateWed Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateWed)), Object)
		drRow(11) = CType(IIf(m_blnOrderTemplateThu Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateThu)), Object)
		drRow(12) = CType(IIf(m_blnOrderTemplateFri Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateFri)), Object)
		drRow(13) = CType(IIf(m_blnOrderTemplateSat Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateSat)), Object)
		drRow(14) = CType(IIf(m_blnOrderTemplateSun Is Nothing, DBNull.Value, CObj(m_blnOrderTemplateSun)), Object)
		' The dirty flag, not the new flag, decides whether a matched row is updated.
		drRow(15) = m_blnIsDirty
	End Sub

	''' <summary>
	''' Only the key is needed for the bulk delete join.
	''' </summary>
	Protected Sub SetRowDelete(drRow As DataRow)
		drRow(0) = m_intOrderTemplateID
	End Sub

#End Region

#Region "Static Access"

	''' <summary>
	''' Counts every row in the table, because no WHERE entries or parameters are passed.
	''' </summary>
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		Using scCommand As SqlCommand = DbSmsOrderTemplate.CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(LoadFromScalar(scCommand))
		End Using
	End Function

	''' <summary>
	''' Loads every row with no filter and no ORDER BY, so the order of the list is whatever SQL
	''' Server returns.
	''' </summary>
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsOrderTemplate)
		Using scCommand As SqlCommand = DbSmsOrderTemplate.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

	''' <summary>
	''' Returns Nothing when no row has the given ID. The ID is sent as a typed Int parameter rather
	''' than being joined into the SQL text.
	''' </summary>
	Public Shared Function LoadByID(intOrderTemplateID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsOrderTemplate
		Using scCommand As SqlCommand = DbSmsOrderTemplate.CreateSelect(
		 New String() {"[OrderTemplateID] = @OrderTemplateID"},
		 New SqlParameter() {
		 CreateParam("@OrderTemplateID", SqlDbType.Int, intOrderTemplateID)}, Nothing,
		 scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using
	End Function

	''' <summary>
	''' A new record is inserted and a dirty one is updated; a record that is neither sends no
	''' command. The flags are cleared only after the command completes, so a command that throws
	''' leaves the record ready to be saved again.
	''' </summary>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		If m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				' The insert writes its OUTPUT into a table variable and then selects it, so the
				' generated ID arrives as the only row of this reader.
				Using drReader As SqlDataReader = scCommand.ExecuteReader()
					Try
						If drReader.Read Then
							' Set through the property so listeners are notified. If no row comes
							' back, the ID stays as it was but the flags are still cleared below.
							Me.OrderTemplateID = CInt(drReader(0))
						End If
					Finally
						drReader.Close()
					End Try
				End Using
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scCommand)
				scCommand.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Sub

	''' <summary>
	''' A record that was never saved has no row, so nothing is sent. The flags are not changed by
	''' the delete.
	''' </summary>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		If m_blnIsNew Then Return
		Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(scCommand)
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Sends only new or dirty records to one MERGE that may insert and update but never delete. An
	''' empty or all-clean list still creates, fills and drops #Source, and returns counts of zero.
	''' </summary>
	Public Shared Function Save(lstRecords As List(Of DbSmsOrderTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		Dim lnkChanged As New LinkedList(Of DbSmsOrderTemplate)
		For Each t_DbSmsOrderTemplate As DbSmsOrderTemplate In lstRecords
			If Not t_DbSmsOrderTemplate.m_blnIsNew AndAlso Not t_DbSmsOrderTemplate.m_blnIsDirty Then Continue For
			lnkChanged.AddLast(t_DbSmsOrderTemplate)
		Next

		Return BulkMerge(lnkChanged.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	Public Shared Function Sync(lstRecords As List(Of DbSmsOrderTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		' Passes every record and enables deletes; with no partition fields, any table row whose
		' ID is absent from the list is deleted. For example, with rows 1, 2 and 3 in the table
		' and records 1 and 3 in the list: row 2 is deleted, rows 1 and 3 are updated only if
		' dirty, and new records are inserted.
		Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

	Public Shared Function Delete(lstRecords As List(Of DbSmsOrderTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		' Deletes the rows whose IDs appear in the list and returns how many table rows were
		' removed; the records' flags are not changed.
		Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
	End Function

	' BULK MERGE OPERATIONS

	Protected Shared Function BulkMerge(atRecords() As DbSmsOrderTemplate,
	 blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean,
	 scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

		' Holds any failure so that the temp table can be dropped before the exception is
		' rethrown.
		Dim exError As Exception = Nothing

		' Create the source temp table.
		CreateMergeSourceTempTable(scConnection,
		 stTransaction)

		' #Source is created before the Try, so if creating it fails nothing is dropped; from here
		' on, every failure passes through the Finally.
		Try

			' Upload the records to the source temp table.
			UploadMergeRecordsToTemp(atRecords,
			 scConnection, stTransaction)

			' Create the bulk merge command.
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete,
			 Nothing, scConnection, stTransaction)
				' Assigning to the function name sets the return value; the flag loop below leaves
				' it unchanged.
				BulkMerge = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using

		Catch ex As Exception
			exError = ex

		Finally
			' The table is dropped after success. After a failure it is dropped only when no
			' transaction was supplied, so a failure inside the caller's transaction leaves
			' #Source in place on that connection.
			If exError Is Nothing OrElse stTransaction Is Nothing Then
				' Drop the source temp table.
				DropSourceTempTable(scConnection,
				 stTransaction)
			End If
		End Try

		' Records are marked saved only after the whole merge succeeds, and this covers every
		' record passed in, including the unchanged ones that Sync sends.
		If exError IsNot Nothing Then Throw exError

		For Each t_DbSmsOrderTemplate As DbSmsOrderTemplate In atRecords
			t_DbSmsOrderTemplate.m_blnIsNew = False
			t_DbSmsOrderTemplate.m_blnIsDirty = False
		Next

	End Function

	Protected Shared Function BulkDelete(atRecords() As DbSmsOrderTemplate,
	 scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer

		' Works like BulkMerge but with a one-column #Source holding only IDs, followed by a
		' DELETE joined to it. The result is the number of table rows removed, which is lower than
		' the list length when IDs are missing from the table or repeated in the list.
		Dim exError As Exception = Nothing

		' Create the source temp table.
		CreateDeleteSourceTempTable(scConnection,
		 stTransaction)

		Try

			' Upload the records to the source temp table.
			Using dtRecords As DataTable = CreateBulkDeleteTable()
				For Each t_DbSmsOrderTemplate As DbSmsOrderTemplate In atRecords
					Dim drRow As DataRow = dtRecords.NewRow()
					t_DbSmsOrderTemplate.SetRowDelete(drRow)
					dtRecords.Rows.Add(drRow)
				Next
				' Columns are mapped by name, so the order of the DataTable columns need not match
				' the temp table.
				Using blkSourceToTemp As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					blkSourceToTemp.DestinationTableName = "#Source"
					For Each t_DataColumn As DataColumn In dtRecords.Columns
						blkSourceToTemp.ColumnMappings.Add(New SqlBulkCopyColumnMapping(t_DataColumn.ColumnName, t_DataColumn.ColumnName))
					Next
					blkSourceToTemp.WriteToServer(dtRecords)
				End Using
			End Using

			' Create the bulk delete command.
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				BulkDelete = scDelete.ExecuteNonQuery()
			End Using

		Catch ex As Exception
			exError = ex

		Finally
			' Same drop rule as BulkMerge: dropped on success, or on failure only when there is no
			' caller transaction.
			If exError Is Nothing OrElse stTransaction Is Nothing Then
				' Drop the source temp table.
				DropSourceTempTable(scConnection,
				 stTransaction)
			End If
		End Try

		If exError IsNot Nothing Then Throw exError

	End Function

	''' <summary>
	''' Reads the rows that the MERGE outputs: column 0 is the table ID, column 1 the action text
	''' and column 2 the #Source record index. For example, the row (57, 'INSERT', 3) sets
	''' atRecords(3).OrderTemplateID to 57 and counts one insert.
	''' </summary>
	Protected Shared Function ProcessMerge(atRecords() As DbSmsOrderTemplate, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
		Using rsResults As SqlDataReader = scMerge.ExecuteReader
			Try

				' Apply the results of the merge.
				While rsResults.Read

					' Set the ID of the merged record.
					If Not rsResults.IsDBNull(2) Then atRecords(CInt(rsResults(2))).OrderTemplateID = CInt(rsResults(0))

					' $action yields INSERT, UPDATE or DELETE, which is lowercased before
					' matching. A delete row carries a NULL record index because it has no source
					' row, so the IsDBNull check skips it and no record is touched.
					Select Case CStr(rsResults(1)).ToLower
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select

				End While

			Finally
				rsResults.Close()
			End Try
		End Using
		' Total is computed as the sum of the three counts.
		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Builds an in-memory table with one row per record, in array order, and bulk-copies it into
	''' #Source, where the identity column __RecordIndex__ numbers the rows from 0. ProcessMerge
	''' uses that number as the record's position in atRecords.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsOrderTemplate, scConnection As SqlConnection, stTransaction As SqlTransaction)

		' Upload the records to the source temp table.
		Using dtRecords As DataTable = CreateBulkMergeTable()
			For Each t_DbSmsOrderTemplate As DbSmsOrderTemplate In atRecords
				Dim drRow As DataRow = dtRecords.NewRow()
				t_DbSmsOrderTemplate.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next

			' Upload the records to the source temp table.
			Using blkSourceToTemp As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				blkSourceToTemp.DestinationTableName = "#Source"
				For Each t_DataColumn As DataColumn In dtRecords.Columns
					' The DataTable has no __RecordIndex__ column, so mapping by name leaves it
					' unmapped and the server fills it.
					blkSourceToTemp.ColumnMappings.Add(New SqlBulkCopyColumnMapping(t_DataColumn.ColumnName, t_DataColumn.ColumnName))
				Next
				blkSourceToTemp.WriteToServer(dtRecords)
			End Using

		End Using

	End Sub

	''' <summary>
	''' #Source is a session temp table, so it exists only on this connection and must not already
	''' exist there when this runs. __RecordIndex__ starts at 0 and grows by 1, and __MODIFIED__
	''' cannot be NULL, so every uploaded row must carry the flag.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strTempTableSQL As String =
		 "CREATE TABLE [#Source] ([OrderTemplateID] INT, [OrderTemplateActive] BIT, [OrderTemplateDescription] NVARCHAR(MAX), [CompanyID] INT, [OrderTemplateOrderNo] NVARCHAR(MAX), " &
		 "[OrderTemplateOrderInstructions] NVARCHAR(MAX), [OrderTemplateOrderNote] NVARCHAR(MAX), [OrderTemplateAll] BIT, [OrderTemplateMon] BIT, [OrderTemplateTue] BIT, " &
		 "[OrderTemplateWed] BIT, [OrderTemplateThu] BIT, [OrderTemplateFri] BIT, [OrderTemplateSat] BIT, [OrderTemplateSun] BIT, " &
		 "[__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCreateTempTable As New SqlCommand(strTempTableSQL, scConnection, stTransaction)
			scCreateTempTable.CommandTimeout = SQLTIMEOUT
			scCreateTempTable.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Delete variant of the temp table, holding only the key column that SetRowDelete fills.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strTempTableSQL As String = "CREATE TABLE [#Source] ([OrderTemplateID] INT)"
		Using scCreateTempTable As New SqlCommand(strTempTableSQL, scConnection, stTransaction)
			scCreateTempTable.CommandTimeout = SQLTIMEOUT
			scCreateTempTable.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Shared by both bulk paths, since both create a table with the same name.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strTempTableSQL As String = "DROP TABLE [#Source]"
		Using scCreateTempTable As New SqlCommand(strTempTableSQL, scConnection, stTransaction)
			scCreateTempTable.CommandTimeout = SQLTIMEOUT
			scCreateTempTable.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Column names match #Source so that the name-based bulk copy mappings line up, and the column
	''' order must match the indexes used by SetRowMerge.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		Dim dtTable As New DataTable("OrderTemplates")
		With dtTable.Columns
			.Add("OrderTemplateID", GetType(Integer))
			.Add("OrderTemplateActive", GetType(Boolean))
			.Add("OrderTemplateDescription", GetType(String))
			.Add("CompanyID", GetType(Integer))
			.Add("OrderTemplateOrderNo", GetType(String))
			.Add("OrderTemplateOrderInstructions", GetType(String))
			.Add("OrderTemplateOrderNote", GetType(String))
			.Add("OrderTemplateAll", GetType(Boolean))
			.Add("OrderTemplateMon", GetType(Boolean))
			.Add("OrderTemplateTue", GetType(Boolean))
			.Add("OrderTemplateWed", GetType(Boolean))
			.Add("OrderTemplateThu", GetType(Boolean))
			.Add("OrderTemplateFri", GetType(Boolean))
			.Add("OrderTemplateSat", GetType(Boolean))
			.Add("OrderTemplateSun", GetType(Boolean))
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With
		Return dtTable
	End Function

	''' <summary>
	''' A single-column table matching CreateDeleteSourceTempTable and SetRowDelete.
	''' </summary>
	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtTable As New DataTable("OrderTemplates")
		With dtTable.Columns
			.Add("OrderTemplateID", GetType(Integer))
		End With
		Return dtTable
	End Function

	' DATA READER CONVERSION

	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
		' Returns the first column of the first row, or Nothing when the result has no rows.
		Return scCommand.ExecuteScalar()
	End Function

	''' <summary>
	''' Reads only the first row and wraps it with the positional constructor, returning Nothing
	''' when the result is empty; any further rows are ignored.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsOrderTemplate
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				If drReader.Read Then
					Return New DbSmsOrderTemplate(drReader)
				End If
				Return Nothing
			Finally
				drReader.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' Returns an empty list rather than Nothing when no rows come back.
	''' </summary>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsOrderTemplate)
		Dim lstResults As New List(Of DbSmsOrderTemplate)
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				While drReader.Read
					lstResults.Add(New DbSmsOrderTemplate(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using
		Return lstResults
	End Function

	' SQL COMMAND CREATION

	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		' Non-Unicode text types are widened to their Unicode counterparts, so VarChar becomes
		' NVarChar; all other types pass through unchanged.
		If sdtType = SqlDbType.Char Then sdtType = SqlDbType.NChar
		If sdtType = SqlDbType.VarChar Then sdtType = SqlDbType.NVarChar
		If sdtType = SqlDbType.Text Then sdtType = SqlDbType.NText
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	Protected Shared Function CreateCount(astrWhere() As String, _
	 aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String = "SELECT COUNT(*)" & vbNewLine &
		 "FROM [OrderTemplates]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strSQL &= vbNewLine &
		 "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand

	End Function

	Protected Shared Function CreateSelect(astrWhere() As String, _
	 aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' Passes -1 as the limit, which leaves TOP out of the query.
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	Protected Shared Function CreateSelect(astrWhere() As String, _
	 aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, _
	 scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

		Dim strSQL As String
		' A negative limit returns all rows, a limit of 10 gives SELECT TOP (10), and a limit of 0
		' returns no rows.
		If intLimit < 0 Then strSQL = "SELECT " Else strSQL = "SELECT TOP (" & CStr(intLimit) & ") "
		strSQL &=
		 "[OrderTemplateID], [OrderTemplateActive], [OrderTemplateDescription], [CompanyID], [OrderTemplateOrderNo], " &
		 "[OrderTemplateOrderInstructions], [OrderTemplateOrderNote], [OrderTemplateAll], [OrderTemplateMon], [OrderTemplateTue], " &
		 "[OrderTemplateWed], [OrderTemplateThu], [OrderTemplateFri], [OrderTemplateSat], [OrderTemplateSun]" & vbNewLine &
		 "FROM [OrderTemplates]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strSQL &= vbNewLine &
		 "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
		' Sort entries are raw SQL joined with commas, such as "[OrderTemplateDescription] DESC".
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then strSQL &= vbNewLine &
		 "ORDER BY " & String.Join(", ", astrSort)

		' The caller owns the returned command and disposes of it, as the Using blocks in the load
		' methods do.
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand

	End Function

	Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' The parameters added below must stay in the order that SetParamsInsert fills: fourteen
		' of them, and no ID.
		Dim strSQL As String = "DECLARE @Output TABLE([OrderTemplateID] INT);" & vbNewLine &
		 "INSERT INTO [OrderTemplates] ([OrderTemplateActive], [OrderTemplateDescription], [CompanyID], [OrderTemplateOrderNo], [OrderTemplateOrderInstructions], [OrderTemplateOrderNote], [OrderTemplateAll], [OrderTemplateMon], " &
		 "[OrderTemplateTue], [OrderTemplateWed], [OrderTemplateThu], [OrderTemplateFri], [OrderTemplateSat], [OrderTemplateSun])" & vbNewLine &
		 "OUTPUT INSERTED.[OrderTemplateID] INTO @Output" & vbNewLine &
		 "VALUES (@OrderTemplateActive, @OrderTemplateDescription, @CompanyID, @OrderTemplateOrderNo, @OrderTemplateOrderInstructions, @OrderTemplateOrderNote, @OrderTemplateAll, @OrderTemplateMon, " &
		 "@OrderTemplateTue, @OrderTemplateWed, @OrderTemplateThu, @OrderTemplateFri, @OrderTemplateSat, @OrderTemplateSun);" & vbNewLine &
		 "SELECT * FROM @Output"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		With scCommand.Parameters
			.Add("@OrderTemplateActive", SqlDbType.Bit)
			' An NVarChar parameter added without a size takes its size from the value it is
			' given.
			.Add("@OrderTemplateDescription", SqlDbType.NVarChar)
			.Add("@CompanyID", SqlDbType.Int)
			.Add("@OrderTemplateOrderNo", SqlDbType.NVarChar)
			.Add("@OrderTemplateOrderInstructions", SqlDbType.NVarChar)
			.Add("@OrderTemplateOrderNote", SqlDbType.NVarChar)
			.Add("@OrderTemplateAll", SqlDbType.Bit)
			.Add("@OrderTemplateMon", SqlDbType.Bit)
			.Add("@OrderTemplateTue", SqlDbType.Bit)
			.Add("@OrderTemplateWed", SqlDbType.Bit)
			.Add("@OrderTemplateThu", SqlDbType.Bit)
			.Add("@OrderTemplateFri", SqlDbType.Bit)
			.Add("@OrderTemplateSat", SqlDbType.Bit)
			.Add("@OrderTemplateSun", SqlDbType.Bit)
		End With
		Return scCommand
	End Function

	''' <summary>
	''' Fifteen parameters, ID first, in the order that SetParamsUpdate fills. Every column except
	''' the ID is overwritten, whichever property actually changed.
	''' </summary>
	Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "UPDATE [OrderTemplates]" & vbNewLine &
		 "SET [OrderTemplateActive] = @OrderTemplateActive, [OrderTemplateDescription] = @OrderTemplateDescription, [CompanyID] = @CompanyID, " &
		 "[OrderTemplateOrderNo] = @OrderTemplateOrderNo, [OrderTemplateOrderInstructions] = @OrderTemplateOrderInstructions, [OrderTemplateOrderNote] = @OrderTemplateOrderNote, " &
		 "[OrderTemplateAll] = @OrderTemplateAll, [OrderTemplateMon] = @OrderTemplateMon, [OrderTemplateTue] = @OrderTemplateTue, " &
		 "[OrderTemplateWed] = @OrderTemplateWed, [OrderTemplateThu] = @OrderTemplateThu, [OrderTemplateFri] = @OrderTemplateFri, " &
		 "[OrderTemplateSat] = @OrderTemplateSat, [OrderTemplateSun] = @OrderTemplateSun" & vbNewLine &
		 "WHERE ([OrderTemplateID] = @OrderTemplateID)"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		With scCommand.Parameters
			.Add("@OrderTemplateID", SqlDbType.Int)
			.Add("@OrderTemplateActive", SqlDbType.Bit)
			.Add("@OrderTemplateDescription", SqlDbType.NVarChar)
			.Add("@CompanyID", SqlDbType.Int)
			.Add("@OrderTemplateOrderNo", SqlDbType.NVarChar)
			.Add("@OrderTemplateOrderInstructions", SqlDbType.NVarChar)
			.Add("@OrderTemplateOrderNote", SqlDbType.NVarChar)
			.Add("@OrderTemplateAll", SqlDbType.Bit)
			.Add("@OrderTemplateMon", SqlDbType.Bit)
			.Add("@OrderTemplateTue", SqlDbType.Bit)
			.Add("@OrderTemplateWed", SqlDbType.Bit)
			.Add("@OrderTemplateThu", SqlDbType.Bit)
			.Add("@OrderTemplateFri", SqlDbType.Bit)
			.Add("@OrderTemplateSat", SqlDbType.Bit)
			.Add("@OrderTemplateSun", SqlDbType.Bit)
		End With
		Return scCommand
	End Function

	''' <summary>
	''' Deletes at most the one row whose key matches.
	''' </summary>
	Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "DELETE FROM [OrderTemplates]" & vbNewLine &
		 "WHERE [OrderTemplateID] = @OrderTemplateID"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		With scCommand.Parameters
			.Add("@OrderTemplateID", SqlDbType.Int)
		End With
		Return scCommand
	End Function

	' BULK MERGE COMMAND CREATION

	Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean,
	 astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' Builds one MERGE of #Source into the table and returns it as a new command with no
		' parameters attached. Rows match when their IDs are equal, or when both IDs are NULL.
		Dim strSQL As String
		strSQL = "DECLARE @Output TABLE([OrderTemplateID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
		 "MERGE INTO [OrderTemplates] AS d" & vbNewLine &
		 "USING [#Source] AS s" & vbNewLine &
		 "ON (((d.[OrderTemplateID] IS NOT NULL AND s.[OrderTemplateID] IS NOT NULL AND d.[OrderTemplateID] = s.[OrderTemplateID]) OR (d.[OrderTemplateID] IS NULL AND s.[OrderTemplateID] IS NULL)))" & vbNewLine
		' Partition fields narrow both the match and the delete scope. BulkMerge and
		' BulkMergeAsync pass Nothing, so neither applies on those paths.
		If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
			strSQL &= "AND (" & String.Join(") AND (",
			 astrPartitionFields.Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
		End If
		' WHEN NOT MATCHED BY TARGET covers source rows whose ID has no table row, such as new
		' records with ID 0. Every column except the ID is inserted.
		If blnInsert Then
			strSQL &=
			 "WHEN NOT MATCHED BY TARGET" & vbNewLine &
			 "    THEN INSERT ([OrderTemplateActive], [OrderTemplateDescription], [CompanyID], [OrderTemplateOrderNo], [OrderTemplateOrderInstructions], [OrderTemplateOrderNote], [OrderTemplateAll], [OrderTemplateMon], " &
			 "[OrderTemplateTue], [OrderTemplateWed], [OrderTemplateThu], [OrderTemplateFri], [OrderTemplateSat], [OrderTemplateSun])" & vbNewLine &
			 "    VALUES (s.[OrderTemplateActive], s.[OrderTemplateDescription], s.[CompanyID], s.[OrderTemplateOrderNo], s.[OrderTemplateOrderInstructions], s.[OrderTemplateOrderNote], s.[OrderTemplateAll], s.[OrderTemplateMon], " &
			 "s.[OrderTemplateTue], s.[OrderTemplateWed], s.[OrderTemplateThu], s.[OrderTemplateFri], s.[OrderTemplateSat], s.[OrderTemplateSun])" & vbNewLine
		End If
		' With deletes enabled and no partition fields, every table row that is absent from
		' #Source is removed.
		If blnDelete Then
			' With partition fields, only absent rows whose partition columns equal parameters
			' named "@" plus the field name are deleted, and the caller must add those parameters
			' to the command.
			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
				strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (",
				 astrPartitionFields.Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
			Else
				strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If
			strSQL &= "    THEN DELETE" & vbNewLine
		End If
		' __MODIFIED__ exists only in #Source, so the unqualified name refers to the source row.
		' Matched rows whose record was clean are left alone and produce no output row.
		If blnUpdate Then
			strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine &
			 "    THEN UPDATE SET d.[OrderTemplateActive] = s.[OrderTemplateActive], d.[OrderTemplateDescription] = s.[OrderTemplateDescription], d.[CompanyID] = s.[CompanyID], " &
			 "d.[OrderTemplateOrderNo] = s.[OrderTemplateOrderNo], d.[OrderTemplateOrderInstructions] = s.[OrderTemplateOrderInstructions], d.[OrderTemplateOrderNote] = s.[OrderTemplateOrderNote], " &
			 "d.[OrderTemplateAll] = s.[OrderTemplateAll], d.[OrderTemplateMon] = s.[OrderTemplateMon], d.[OrderTemplateTue] = s.[OrderTemplateTue], " &
			 "d.[OrderTemplateWed] = s.[OrderTemplateWed], d.[OrderTemplateThu] = s.[OrderTemplateThu], d.[OrderTemplateFri] = s.[OrderTemplateFri], " &
			 "d.[OrderTemplateSat] = s.[OrderTemplateSat], d.[OrderTemplateSun] = s.[OrderTemplateSun]" & vbNewLine
		End If
		' INSERTED.[OrderTemplateID] is the new key for an insert, the existing key for an update
		' and NULL for a delete. __RecordIndex__ is also NULL for a delete, because the deleted
		' row has no source row.
		strSQL &= "OUTPUT INSERTED.[OrderTemplateID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine &
		 "SELECT * FROM @Output"
		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	''' <summary>
	''' Deletes the table rows whose ID appears in #Source; if an ID appears more than once in
	''' #Source, its table row is still removed only once.
	''' </summary>
	Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "DELETE d" & vbNewLine &
		 "FROM [OrderTemplates] d" & vbNewLine &
		 "INNER JOIN [#Source] s ON (((d.[OrderTemplateID] IS NOT NULL AND s.[OrderTemplateID] IS NOT NULL AND d.[OrderTemplateID] = s.[OrderTemplateID]) OR (d.[OrderTemplateID] IS NULL AND s.[OrderTemplateID] IS NULL)))"
		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

	''' <summary>
	''' Wraps a name in brackets and doubles every closing bracket inside it, so a]b becomes [a]]b].
	''' </summary>
	Protected Shared Function EscapeSqlName(strName As String) As String
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

	''' <summary>
	''' The filter is fixed SQL text, so no parameter is needed; the rows come back in no set order.
	''' </summary>
	Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsOrderTemplate)
		Using scCommand As SqlCommand = DbSmsOrderTemplate.CreateSelect(New String() {"[OrderTemplateActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

#End Region

#Region "Nested Types"

	''' <summary>
	''' Holds column positions looked up once per reader, so that many rows can then be read by name
	''' without repeated lookups.
	''' </summary>
	Public NotInheritable Class Ordinals

		''' <summary>
		''' Column names are lowercased before matching, so their case does not matter, but the
		''' prefix is prepended unchanged and must itself be lower case. With the prefix "ot_", a
		''' column named OT_CompanyID matches FieldCompanyID. When a name appears twice, the first
		''' position wins.
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstColumns As New System.Collections.Generic.List(Of String)
			For intField As Integer = 0 To drReader.FieldCount - 1
				lstColumns.Add(drReader.GetName(intField).ToLower)
			Next
			FieldOrderTemplateID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplateid")
			FieldOrderTemplateActive = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplateactive")
			FieldOrderTemplateDescription = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplatedescription")
			FieldCompanyID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "companyid")
			FieldOrderTemplateOrderNo = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplateorderno")
			FieldOrderTemplateOrderInstructions = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplateorderinstructions")
			FieldOrderTemplateOrderNote = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplateordernote")
			FieldOrderTemplateAll = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplateall")
			FieldOrderTemplateMon = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplatemon")
			FieldOrderTemplateTue = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplatetue")
			FieldOrderTemplateWed = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplatewed")
			FieldOrderTemplateThu = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplatethu")
			FieldOrderTemplateFri = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplatefri")
			FieldOrderTemplateSat = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplatesat")
			FieldOrderTemplateSun = lstColumns.IndexOf((If(strFieldPrefix, String.Empty)) & "ordertemplatesun")
		End Sub

		''' <summary>
		''' -1 means the column is not in the reader; the reader constructor then leaves that
		''' property at its default.
		''' </summary>
		Public FieldOrderTemplateID As Integer
		Public FieldOrderTemplateActive As Integer
		Public FieldOrderTemplateDescription As Integer
		Public FieldCompanyID As Integer
		Public FieldOrderTemplateOrderNo As Integer
		Public FieldOrderTemplateOrderInstructions As Integer
		Public FieldOrderTemplateOrderNote As Integer
		Public FieldOrderTemplateAll As Integer
		Public FieldOrderTemplateMon As Integer
		Public FieldOrderTemplateTue As Integer
		Public FieldOrderTemplateWed As Integer
		Public FieldOrderTemplateThu As Integer
		Public FieldOrderTemplateFri As Integer
		Public FieldOrderTemplateSat As Integer
		Public FieldOrderTemplateSun As Integer
	End Class

	''' <summary>
	''' Counts returned by a bulk merge; for 2 inserts, 3 updates and 1 delete, Total is 6.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer
		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub
	End Structure

#End Region

#Region "Async Members"

	''' <summary>
	''' Async counterpart of the list Delete, returning the number of rows removed.
	''' </summary>
	Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsOrderTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Follows BulkMerge step for step, awaiting the create, upload and merge. The drop in Finally
	''' is the synchronous DropSourceTempTable, because Visual Basic does not allow Await inside a
	''' Finally block.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync(atRecords() As DbSmsOrderTemplate,
	 blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean,
	 scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

		Dim exError As Exception = Nothing
		' The result is held in a local so that it can be returned after the record flags are
		' cleared.
		Dim chResult As Changes

		' Create the source temp table.
		Await CreateMergeSourceTempTableAsync(scConnection,
		 stTransaction)

		Try

			' Upload the records to the source temp table.
			Await UploadMergeRecordsToTempAsync(atRecords,
			 scConnection, stTransaction)

			' Create the bulk merge command.
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete,
			 Nothing, scConnection, stTransaction)
				chResult = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using

		Catch ex As Exception
			exError = ex

		Finally
			If exError Is Nothing OrElse stTransaction Is Nothing Then
				' Drop the source temp table.
				DropSourceTempTable(scConnection,
				 stTransaction)
			End If
		End Try

		' As in BulkMerge, the flags are cleared only after the whole merge has succeeded.
		If exError IsNot Nothing Then Throw exError

		For Each t_DbSmsOrderTemplate As DbSmsOrderTemplate In atRecords
			t_DbSmsOrderTemplate.m_blnIsNew = False
			t_DbSmsOrderTemplate.m_blnIsDirty = False
		Next

		Return chResult

	End Function

	''' <summary>
	''' Async counterpart of BulkDelete, with the same drop rule and the same meaning for the
	''' returned count.
	''' </summary>
	Protected Shared Async Function BulkDeleteAsync(atRecords() As DbSmsOrderTemplate,
	 scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

		Dim exError As Exception = Nothing
		Dim intDeleted As Integer

		' Create the source temp table.
		Await CreateDeleteSourceTempTableAsync(scConnection,
		 stTransaction)

		Try

			' Upload the records to the source temp table.
			Using dtRecords As DataTable = CreateBulkDeleteTable()
				For Each t_DbSmsOrderTemplate As DbSmsOrderTemplate In atRecords
					Dim drRow As DataRow = dtRecords.NewRow()
					t_DbSmsOrderTemplate.SetRowDelete(drRow)
					dtRecords.Rows.Add(drRow)
				Next
				Using blkSourceToTemp As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					blkSourceToTemp.DestinationTableName = "#Source"
					For Each t_DataColumn As DataColumn In dtRecords.Columns
						blkSourceToTemp.ColumnMappings.Add(New SqlBulkCopyColumnMapping(t_DataColumn.ColumnName, t_DataColumn.ColumnName))
					Next
					Await blkSourceToTemp.WriteToServerAsync(dtRecords)
				End Using
			End Using

			' Create the bulk delete command.
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				intDeleted = Await scDelete.ExecuteNonQueryAsync()
			End Using

		Catch ex As Exception
			exError = ex

		Finally
			If exError Is Nothing OrElse stTransaction Is Nothing Then
				' Drop the source temp table.
				DropSourceTempTable(scConnection,
				 stTransaction)
			End If
		End Try

		If exError IsNot Nothing Then Throw exError

		Return intDeleted

	End Function

	''' <summary>
	''' Same row handling as ProcessMerge: the record index in column 2 maps each output row back to
	''' atRecords, and a NULL index is skipped.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsOrderTemplate, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
		Using rsResults As SqlDataReader = Await scMerge.ExecuteReaderAsync
			Try

				' Apply the results of the merge.
				While Await rsResults.ReadAsync

					' Set the ID of the merged record.
					If Not rsResults.IsDBNull(2) Then atRecords(CInt(rsResults(2))).OrderTemplateID = CInt(rsResults(0))

					Select Case CStr(rsResults(1)).ToLower
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select

				End While

			Finally
				rsResults.Close()
			End Try
		End Using
		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Async counterpart of UploadMergeRecordsToTemp; rows are added in array order so that
	''' __RecordIndex__ matches each record's position.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsOrderTemplate, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		' Upload the records to the source temp table.
		Using dtRecords As DataTable = CreateBulkMergeTable()
			For Each t_DbSmsOrderTemplate As DbSmsOrderTemplate In atRecords
				Dim drRow As DataRow = dtRecords.NewRow()
				t_DbSmsOrderTemplate.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next

			' Upload the records to the source temp table.
			Using blkSourceToTemp As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				blkSourceToTemp.DestinationTableName = "#Source"
				For Each t_DataColumn As DataColumn In dtRecords.Columns
					blkSourceToTemp.ColumnMappings.Add(New SqlBulkCopyColumnMapping(t_DataColumn.ColumnName, t_DataColumn.ColumnName))
				Next
				Await blkSourceToTemp.WriteToServerAsync(dtRecords)
			End Using

		End Using

	End Function

	''' <summary>
	''' The definition must stay identical to CreateMergeSourceTempTable and keep the column names
	''' of CreateBulkMergeTable.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strTempTableSQL As String =
		 "CREATE TABLE [#Source] ([OrderTemplateID] INT, [OrderTemplateActive] BIT, [OrderTemplateDescription] NVARCHAR(MAX), [CompanyID] INT, [OrderTemplateOrderNo] NVARCHAR(MAX), " &
		 "[OrderTemplateOrderInstructions] NVARCHAR(MAX), [OrderTemplateOrderNote] NVARCHAR(MAX), [OrderTemplateAll] BIT, [OrderTemplateMon] BIT, [OrderTemplateTue] BIT, " &
		 "[OrderTemplateWed] BIT, [OrderTemplateThu] BIT, [OrderTemplateFri] BIT, [OrderTemplateSat] BIT, [OrderTemplateSun] BIT, " &
		 "[__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCreateTempTable As New SqlCommand(strTempTableSQL, scConnection, stTransaction)
			scCreateTempTable.CommandTimeout = SQLTIMEOUT
			Await scCreateTempTable.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Same single-column table as CreateDeleteSourceTempTable.
	''' </summary>
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strTempTableSQL As String = "CREATE TABLE [#Source] ([OrderTemplateID] INT)"
		Using scCreateTempTable As New SqlCommand(strTempTableSQL, scConnection, stTransaction)
			scCreateTempTable.CommandTimeout = SQLTIMEOUT
			Await scCreateTempTable.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Same SQL as DropSourceTempTable; the async bulk methods in this class use the synchronous
	''' one from their Finally blocks.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Dim strTempTableSQL As String = "DROP TABLE [#Source]"
		Using scCreateTempTable As New SqlCommand(strTempTableSQL, scConnection, stTransaction)
			scCreateTempTable.CommandTimeout = SQLTIMEOUT
			Await scCreateTempTable.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Returns the first column of the first row, or Nothing when there are no rows.
	''' </summary>
	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync
	End Function

	''' <summary>
	''' Uses the positional constructor, so the command must select its columns in CreateSelect
	''' order; only the first row is read.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsOrderTemplate)
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					Return New DbSmsOrderTemplate(drReader)
				End If
				Return Nothing
			Finally
				drReader.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' Returns an empty list rather than Nothing when no rows come back.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsOrderTemplate))
		Dim lstResults As New List(Of DbSmsOrderTemplate)
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync
					lstResults.Add(New DbSmsOrderTemplate(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using
		Return lstResults
	End Function

	''' <summary>
	''' COUNT(*) without GROUP BY always returns one row, so the conversion always receives a value.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using scCommand As SqlCommand = DbSmsOrderTemplate.CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using
	End Function

	''' <summary>
	''' Loads every row with no filter and no ORDER BY.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrderTemplate))
		Using scCommand As SqlCommand = DbSmsOrderTemplate.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

	''' <summary>
	''' Returns Nothing when no row has the given ID.
	''' </summary>
	Public Shared Async Function LoadByIDAsync(intOrderTemplateID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrderTemplate)
		Using scCommand As SqlCommand = DbSmsOrderTemplate.CreateSelect(
		 New String() {"[OrderTemplateID] = @OrderTemplateID"},
		 New SqlParameter() {
		 CreateParam("@OrderTemplateID", SqlDbType.Int, intOrderTemplateID)}, Nothing,
		 scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function

	''' <summary>
	''' Same flow as Save: insert for a new record, update for a dirty one, nothing otherwise. The
	''' flags are cleared only after the awaited command completes.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
					Try
						If Await drReader.ReadAsync() Then
							Me.OrderTemplateID = CInt(drReader(0))
						End If
					Finally
						drReader.Close()
					End Try
				End Using
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Function

	''' <summary>
	''' Skips records that were never saved, as Delete does, and leaves the flags unchanged.
	''' </summary>
	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If m_blnIsNew Then Exit Function
		Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(scCommand)
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Filters to new or dirty records as Save does, then awaits a merge that inserts and updates
	''' but never deletes.
	''' </summary>
	Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsOrderTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Dim lnkChanged As New LinkedList(Of DbSmsOrderTemplate)
		For Each t_DbSmsOrderTemplate As DbSmsOrderTemplate In lstRecords
			If Not t_DbSmsOrderTemplate.m_blnIsNew AndAlso Not t_DbSmsOrderTemplate.m_blnIsDirty Then Continue For
			lnkChanged.AddLast(t_DbSmsOrderTemplate)
		Next

		Return Await BulkMergeAsync(lnkChanged.ToArray, True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Like Sync, removes every table row whose ID is not in the list and clears the flags of every
	''' record passed in.
	''' </summary>
	Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsOrderTemplate), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
	End Function

#End Region

End Class
