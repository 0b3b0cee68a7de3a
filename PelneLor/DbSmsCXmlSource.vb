' Maps rows of the [CXmlSources] SQL Server table to objects that track whether they are new or
' edited, and reads and writes them through ADO.NET. Single records use parameterized SELECT,
' INSERT, UPDATE and DELETE commands, and the new and dirty flags decide between insert and
' update. Lists go through a session temp table [#Source]: rows are bulk copied into it, a MERGE
' or a joined DELETE runs against the real table, and the temp table is then dropped, so the
' caller's connection must stay open for all of these steps. Column order is shared by position
' between the select list, the reader constructor, the parameter setters and the DataTable
' builders. The public count, load, save, sync and delete methods each have an Async version that
' follows the same steps.
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class DbSmsCXmlSource
	Implements INotifyPropertyChanged

	' Generic
	Public Const SQLTIMEOUT As Integer = 30000
	''' <summary>
	''' Extra column in the merge DataTable and in #Source that carries each record's dirty flag.
	''' The MERGE update branch fires only where this column is 1, so unchanged records that are
	''' already in the table are left alone.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	' Property changed event
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	' Ordinals
	Public Structure Changes
		''' <summary>
		''' Total is worked out once here as the sum of the three counts; for example, 1 inserted, 1
		''' updated and 2 deleted gives a Total of 4.
		''' </summary>
		Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub

		''' <summary>
		''' Total is a plain field set only by the constructor, so changing Inserted, Updated or
		''' Deleted later leaves Total at its old value.
		''' </summary>
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer
	End Structure

	' Escaped column names
	Public Shared ReadOnly EscapedSelectFields As String() = {
	 "[CXmlSourceID]", _
	 "[CXmlSourceName]", _
	 "[CXmlSourceUploadPayloadDomain]", _
	 "[CXmlSourceUploadEndpoint]", _
	 "[CXmlSourceUploadUsername]", _
	 "[CXmlSourceUploadPassword]", _
	 "[CXmlSourceCompanyCodeXPath]", _
	 "[CXmlSourceCompanyCodePrefix]", _
	 "[CXmlSourceCompanyCodeTarget]", _
	 "[CXmlSourceProductMatchField]", _
	 "[CXmlSourceSuccessSavePath]", _
	 "[CXmlSourceErrorSavePath]", _
	 "[CXmlSourceOrderSourceValue]", _
	 "[CXmlSourceOrderCreationSourceValue]", _
	 "[CXmlSourceFreightProducts]", _
	 "[CXmlSourceEnabled]"}

	' Field Length
	Public Shared ReadOnly FieldLengths As Integer?() = {
	 Nothing, _
	 100, _
	 250, _
	 500, _
	 100, _
	 100, _
	 250, _
	 10, _
	 50, _
	 200, _
	 500, _
	 500, _
	 50, _
	 50, _
	 200, _
	 Nothing}

	' Field precision
	Public Shared ReadOnly FieldPrecisions As Integer?() = {
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing, _
	 Nothing}

	' Fields
	Public Shared ReadOnly FieldLength_CXmlSourceName As Integer = 100
	''' <summary>
	''' These per-column constants hold the same numbers as the matching FieldLengths entries; for
	''' example, the payload domain is 250 here and at index 2 of FieldLengths.
	''' </summary>
	Public Shared ReadOnly FieldLength_CXmlSourceUploadPayloadDomain As Integer = 250
	Public Shared ReadOnly FieldLength_CXmlSourceUploadEndpoint As Integer = 500
	Public Shared ReadOnly FieldLength_CXmlSourceUploadUsername As Integer = 100
	Public Shared ReadOnly FieldLength_CXmlSourceUploadPassword As Integer = 100
	Public Shared ReadOnly FieldLength_CXmlSourceCompanyCodeXPath As Integer = 250
	Public Shared ReadOnly FieldLength_CXmlSourceCompanyCodePrefix As Integer = 10
	Public Shared ReadOnly FieldLength_CXmlSourceCompanyCodeTarget As Integer = 50
	Public Shared ReadOnly FieldLength_CXmlSourceProductMatchField As Integer = 200
	Public Shared ReadOnly FieldLength_CXmlSourceSuccessSavePath As Integer = 500
	Public Shared ReadOnly FieldLength_CXmlSourceErrorSavePath As Integer = 500
	Public Shared ReadOnly FieldLength_CXmlSourceOrderSourceValue As Integer = 50
	Public Shared ReadOnly FieldLength_CXmlSourceOrderCreationSourceValue As Integer = 50
	Public Shared ReadOnly FieldLength_CXmlSourceFreightProducts As Integer = 200

	''' <summary>
	''' Primary key of the record. The parameterless constructor fills it with a fresh Guid, and the
	''' reader constructors copy it from the row.
	''' </summary>
	Private m_gCXmlSourceID As Guid
	''' <summary>
	''' Unlike the other setters, this one does not set m_blnIsDirty. Changing only the ID of a
	''' loaded record therefore makes Save issue no command. The ID is also the WHERE key for update
	''' and delete.
	''' </summary>
	Public Property CXmlSourceID As Guid
		Get
			Return m_gCXmlSourceID
		End Get
		Set(ByVal value As Guid)
			If ((Object.Equals(m_gCXmlSourceID, value))) Then Return
			m_gCXmlSourceID = value
			RaisePropertyChanged("CXmlSourceID")
		End Set
	End Property

	Private m_strCXmlSourceName As String
	''' <summary>
	''' Each setter returns early when Object.Equals finds the value unchanged, so there is no event
	''' and no dirty mark. Strings compare by content, but Nothing and "" are different: setting ""
	''' on a Nothing field marks the record dirty.
	''' </summary>
	Public Property CXmlSourceName As String
		Get
			Return m_strCXmlSourceName
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceName, value))) Then Return
			m_strCXmlSourceName = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceName")
		End Set
	End Property

	Private m_strCXmlSourceUploadPayloadDomain As String
	Public Property CXmlSourceUploadPayloadDomain As String
		Get
			Return m_strCXmlSourceUploadPayloadDomain
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceUploadPayloadDomain, value))) Then Return
			m_strCXmlSourceUploadPayloadDomain = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceUploadPayloadDomain")
		End Set
	End Property

	Private m_strCXmlSourceUploadEndpoint As String
	Public Property CXmlSourceUploadEndpoint As String
		Get
			Return m_strCXmlSourceUploadEndpoint
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceUploadEndpoint, value))) Then Return
			m_strCXmlSourceUploadEndpoint = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceUploadEndpoint")
		End Set
	End Property

	''' <summary>
	''' Username, password, company code prefix and both save paths are the nullable columns.
	''' Nothing in these fields becomes DBNull when written, and DBNull becomes Nothing when read.
	''' </summary>
	Private m_strCXmlSourceUploadUsername As String
	Public Property CXmlSourceUploadUsername As String
		Get
			Return m_strCXmlSourceUploadUsername
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceUploadUsername, value))) Then Return
			m_strCXmlSourceUploadUsername = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceUploadUsername")
		End Set
	End Property

	Private m_strCXmlSourceUploadPassword As String
	Public Property CXmlSourceUploadPassword As String
		Get
			Return m_strCXmlSourceUploadPassword
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceUploadPassword, value))) Then Return
			m_strCXmlSourceUploadPassword = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceUploadPassword")
		End Set
	End Property

	Private m_strCXmlSourceCompanyCodeXPath As String
	Public Property CXmlSourceCompanyCodeXPath As String
		Get
			Return m_strCXmlSourceCompanyCodeXPath
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceCompanyCodeXPath, value))) Then Return
			m_strCXmlSourceCompanyCodeXPath = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceCompanyCodeXPath")
		End Set
	End Property

	Private m_strCXmlSourceCompanyCodePrefix As String
	Public Property CXmlSourceCompanyCodePrefix As String
		Get
			Return m_strCXmlSourceCompanyCodePrefix
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceCompanyCodePrefix, value))) Then Return
			m_strCXmlSourceCompanyCodePrefix = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceCompanyCodePrefix")
		End Set
	End Property

	Private m_strCXmlSourceCompanyCodeTarget As String
	Public Property CXmlSourceCompanyCodeTarget As String
		Get
			Return m_strCXmlSourceCompanyCodeTarget
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceCompanyCodeTarget, value))) Then Return
			m_strCXmlSourceCompanyCodeTarget = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceCompanyCodeTarget")
		End Set
	End Property

	Private m_strCXmlSourceProductMatchField As String
	Public Property CXmlSourceProductMatchField As String
		Get
			Return m_strCXmlSourceProductMatchField
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceProductMatchField, value))) Then Return
			m_strCXmlSourceProductMatchField = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceProductMatchField")
		End Set
	End Property

	Private m_strCXmlSourceSuccessSavePath As String
	Public Property CXmlSourceSuccessSavePath As String
		Get
			Return m_strCXmlSourceSuccessSavePath
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceSuccessSavePath, value))) Then Return
			m_strCXmlSourceSuccessSavePath = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceSuccessSavePath")
		End Set
	End Property

	Private m_strCXmlSourceErrorSavePath As String
	Public Property CXmlSourceErrorSavePath As String
		Get
			Return m_strCXmlSourceErrorSavePath
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceErrorSavePath, value))) Then Return
			m_strCXmlSourceErrorSavePath = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceErrorSavePath")
		End Set
	End Property

	Private m_strCXmlSourceOrderSourceValue As String
	Public Property CXmlSourceOrderSourceValue As String
		Get
			Return m_strCXmlSourceOrderSourceValue
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceOrderSourceValue, value))) Then Return
			m_strCXmlSourceOrderSourceValue = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceOrderSourceValue")
		End Set
	End Property

	Private m_strCXmlSourceOrderCreationSourceValue As String
	Public Property CXmlSourceOrderCreationSourceValue As String
		Get
			Return m_strCXmlSourceOrderCreationSourceValue
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceOrderCreationSourceValue, value))) Then Return
			m_strCXmlSourceOrderCreationSourceValue = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceOrderCreationSourceValue")
		End Set
	End Property

	Private m_strCXmlSourceFreightProducts As String
	Public Property CXmlSourceFreightProducts As String
		Get
			Return m_strCXmlSourceFreightProducts
		End Get
		Set(ByVal value As String)
			If ((Object.Equals(m_strCXmlSourceFreightProducts, value))) Then Return
			m_strCXmlSourceFreightProducts = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceFreightProducts")
		End Set
	End Property

	Private m_blnCXmlSourceEnabled As Boolean
	''' <summary>
	''' Object.Equals compares the boxed Boolean values, so setting the same True or False again is
	''' ignored.
	''' </summary>
	Public Property CXmlSourceEnabled As Boolean
		Get
			Return m_blnCXmlSourceEnabled
		End Get
		Set(ByVal value As Boolean)
			If ((Object.Equals(m_blnCXmlSourceEnabled, value))) Then Return
			m_blnCXmlSourceEnabled = value
			m_blnIsDirty = True
			RaisePropertyChanged("CXmlSourceEnabled")
		End Set
	End Property

	' New/dirty flags
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by every setter except the ID setter. It is cleared after a successful Save or bulk
	''' merge, and it is copied into the merge flag column by SetRowMerge.
	''' </summary>
	Private m_blnIsDirty As Boolean

	''' <summary>
	''' A new record gets a new Guid and m_blnIsNew = True while dirty stays False. Save inserts it
	''' whatever the dirty state, and the shared Save picks it up because it is new.
	''' </summary>
	Public Sub New()

		' Init
		m_gCXmlSourceID = Guid.NewGuid()

		' New record
		m_blnIsNew = True

	End Sub

	''' <summary>
	''' Reads columns by position 0 to 15, so the reader must return them in the exact order of
	''' CreateSelect's column list. The record ends up neither new nor dirty, so Save does nothing
	''' until a property changes.
	''' </summary>
	Protected Sub New(ByVal drReader As SqlDataReader)

		' Load values
		m_gCXmlSourceID = drReader.Item(0)
		m_strCXmlSourceName = drReader.Item(1)
		m_strCXmlSourceUploadPayloadDomain = drReader.Item(2)
		m_strCXmlSourceUploadEndpoint = drReader.Item(3)
		' Only columns 4, 5, 7, 10 and 11 are checked for DBNull. The other columns are assigned
		' directly, and a DBNull in one of them makes the implicit conversion throw.
		m_strCXmlSourceUploadUsername = If(drReader.IsDBNull(4), Nothing, drReader.Item(4))
		m_strCXmlSourceUploadPassword = If(drReader.IsDBNull(5), Nothing, drReader.Item(5))
		m_strCXmlSourceCompanyCodeXPath = drReader.Item(6)
		m_strCXmlSourceCompanyCodePrefix = If(drReader.IsDBNull(7), Nothing, drReader.Item(7))
		m_strCXmlSourceCompanyCodeTarget = drReader.Item(8)
		m_strCXmlSourceProductMatchField = drReader.Item(9)
		m_strCXmlSourceSuccessSavePath = If(drReader.IsDBNull(10), Nothing, drReader.Item(10))
		m_strCXmlSourceErrorSavePath = If(drReader.IsDBNull(11), Nothing, drReader.Item(11))
		m_strCXmlSourceOrderSourceValue = drReader.Item(12)
		m_strCXmlSourceOrderCreationSourceValue = drReader.Item(13)
		m_strCXmlSourceFreightProducts = drReader.Item(14)
		m_blnCXmlSourceEnabled = drReader.Item(15)

	End Sub

	''' <summary>
	''' Fills only the fields whose ordinal is not -1, so it can read a result set with fewer or
	''' renamed columns. Missing fields keep their defaults: the ID stays Guid.Empty, strings stay
	''' Nothing and Enabled stays False. The flags stay False, so the record counts as existing and
	''' clean.
	''' </summary>
	Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)

		' Load ordinals
		If oOrdinals.FieldCXmlSourceID > -1 Then m_gCXmlSourceID = drReader.Item(oOrdinals.FieldCXmlSourceID)
		If oOrdinals.FieldCXmlSourceName > -1 Then m_strCXmlSourceName = drReader.Item(oOrdinals.FieldCXmlSourceName)
		If oOrdinals.FieldCXmlSourceUploadPayloadDomain > -1 Then m_strCXmlSourceUploadPayloadDomain = drReader.Item(oOrdinals.FieldCXmlSourceUploadPayloadDomain)
		If oOrdinals.FieldCXmlSourceUploadEndpoint > -1 Then m_strCXmlSourceUploadEndpoint = drReader.Item(oOrdinals.FieldCXmlSourceUploadEndpoint)
		If oOrdinals.FieldCXmlSourceUploadUsername > -1 Then m_strCXmlSourceUploadUsername = If(drReader.IsDBNull(oOrdinals.FieldCXmlSourceUploadUsername), Nothing, drReader.Item(oOrdinals.FieldCXmlSourceUploadUsername))
		If oOrdinals.FieldCXmlSourceUploadPassword > -1 Then m_strCXmlSourceUploadPassword = If(drReader.IsDBNull(oOrdinals.FieldCXmlSourceUploadPassword), Nothing, drReader.Item(oOrdinals.FieldCXmlSourceUploadPassword))
		If oOrdinals.FieldCXmlSourceCompanyCodeXPath > -1 Then m_strCXmlSourceCompanyCodeXPath = drReader.Item(oOrdinals.FieldCXmlSourceCompanyCodeXPath)
		If oOrdinals.FieldCXmlSourceCompanyCodePrefix > -1 Then m_strCXmlSourceCompanyCodePrefix = If(drReader.IsDBNull(oOrdinals.FieldCXmlSourceCompanyCodePrefix), Nothing, drReader.Item(oOrdinals.FieldCXmlSourceCompanyCodePrefix))
		If oOrdinals.FieldCXmlSourceCompanyCodeTarget > -1 Then m_strCXmlSourceCompanyCodeTarget = drReader.Item(oOrdinals.FieldCXmlSourceCompanyCodeTarget)
		If oOrdinals.FieldCXmlSourceProductMatchField > -1 Then m_strCXmlSourceProductMatchField = drReader.Item(oOrdinals.FieldCXmlSourceProductMatchField)
		If oOrdinals.FieldCXmlSourceSuccessSavePath > -1 Then m_strCXmlSourceSuccessSavePath = If(drReader.IsDBNull(oOrdinals.FieldCXmlSourceSuccessSavePath), Nothing, drReader.Item(oOrdinals.FieldCXmlSourceSuccessSavePath))
		If oOrdinals.FieldCXmlSourceErrorSavePath > -1 Then m_strCXmlSourceErrorSavePath = If(drReader.IsDBNull(oOrdinals.FieldCXmlSourceErrorSavePath), Nothing, drReader.Item(oOrdinals.FieldCXmlSourceErrorSavePath))
		If oOrdinals.FieldCXmlSourceOrderSourceValue > -1 Then m_strCXmlSourceOrderSourceValue = drReader.Item(oOrdinals.FieldCXmlSourceOrderSourceValue)
		If oOrdinals.FieldCXmlSourceOrderCreationSourceValue > -1 Then m_strCXmlSourceOrderCreationSourceValue = drReader.Item(oOrdinals.FieldCXmlSourceOrderCreationSourceValue)
		If oOrdinals.FieldCXmlSourceFreightProducts > -1 Then m_strCXmlSourceFreightProducts = drReader.Item(oOrdinals.FieldCXmlSourceFreightProducts)
		If oOrdinals.FieldCXmlSourceEnabled > -1 Then m_blnCXmlSourceEnabled = drReader.Item(oOrdinals.FieldCXmlSourceEnabled)

	End Sub

	''' <summary>
	''' Sends PropertyChanged with the given name. The setters pass their own property names as
	''' literal strings, so renaming a property means changing the string too.
	''' </summary>
	Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

		' Raise event
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))

	End Sub


	''' <summary>
	''' Fills parameters by index, so the indices must match the order in which CreateInsert adds
	''' them (ID first, Enabled at 15). Nothing in a nullable field is sent as DBNull.Value.
	''' </summary>
	Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)

		' Set params
		scCommand.Parameters(0).Value = m_gCXmlSourceID
		scCommand.Parameters(1).Value = m_strCXmlSourceName
		scCommand.Parameters(2).Value = m_strCXmlSourceUploadPayloadDomain
		scCommand.Parameters(3).Value = m_strCXmlSourceUploadEndpoint
		scCommand.Parameters(4).Value = If(m_strCXmlSourceUploadUsername Is Nothing, DBNull.Value, CType(m_strCXmlSourceUploadUsername, Object))
		scCommand.Parameters(5).Value = If(m_strCXmlSourceUploadPassword Is Nothing, DBNull.Value, CType(m_strCXmlSourceUploadPassword, Object))
		scCommand.Parameters(6).Value = m_strCXmlSourceCompanyCodeXPath
		scCommand.Parameters(7).Value = If(m_strCXmlSourceCompanyCodePrefix Is Nothing, DBNull.Value, CType(m_strCXmlSourceCompanyCodePrefix, Object))
		scCommand.Parameters(8).Value = m_strCXmlSourceCompanyCodeTarget
		scCommand.Parameters(9).Value = m_strCXmlSourceProductMatchField
		scCommand.Parameters(10).Value = If(m_strCXmlSourceSuccessSavePath Is Nothing, DBNull.Value, CType(m_strCXmlSourceSuccessSavePath, Object))
		scCommand.Parameters(11).Value = If(m_strCXmlSourceErrorSavePath Is Nothing, DBNull.Value, CType(m_strCXmlSourceErrorSavePath, Object))
		scCommand.Parameters(12).Value = m_strCXmlSourceOrderSourceValue
		scCommand.Parameters(13).Value = m_strCXmlSourceOrderCreationSourceValue
		scCommand.Parameters(14).Value = m_strCXmlSourceFreightProducts
		scCommand.Parameters(15).Value = m_blnCXmlSourceEnabled

	End Sub

	''' <summary>
	''' Uses the same index order as CreateUpdate's parameter list, where the ID is parameter 0 and
	''' is used only in the WHERE clause.
	''' </summary>
	Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)

		' Set params
		scCommand.Parameters(0).Value = m_gCXmlSourceID
		scCommand.Parameters(1).Value = m_strCXmlSourceName
		scCommand.Parameters(2).Value = m_strCXmlSourceUploadPayloadDomain
		scCommand.Parameters(3).Value = m_strCXmlSourceUploadEndpoint
		scCommand.Parameters(4).Value = If(m_strCXmlSourceUploadUsername Is Nothing, DBNull.Value, CType(m_strCXmlSourceUploadUsername, Object))
		scCommand.Parameters(5).Value = If(m_strCXmlSourceUploadPassword Is Nothing, DBNull.Value, CType(m_strCXmlSourceUploadPassword, Object))
		scCommand.Parameters(6).Value = m_strCXmlSourceCompanyCodeXPath
		scCommand.Parameters(7).Value = If(m_strCXmlSourceCompanyCodePrefix Is Nothing, DBNull.Value, CType(m_strCXmlSourceCompanyCodePrefix, Object))
		scCommand.Parameters(8).Value = m_strCXmlSourceCompanyCodeTarget
		scCommand.Parameters(9).Value = m_strCXmlSourceProductMatchField
		scCommand.Parameters(10).Value = If(m_strCXmlSourceSuccessSavePath Is Nothing, DBNull.Value, CType(m_strCXmlSourceSuccessSavePath, Object))
		scCommand.Parameters(11).Value = If(m_strCXmlSourceErrorSavePath Is Nothing, DBNull.Value, CType(m_strCXmlSourceErrorSavePath, Object))
		scCommand.Parameters(12).Value = m_strCXmlSourceOrderSourceValue
		scCommand.Parameters(13).Value = m_strCXmlSourceOrderCreationSourceValue
		scCommand.Parameters(14).Value = m_strCXmlSourceFreightProducts
		scCommand.Parameters(15).Value = m_blnCXmlSourceEnabled

	End Sub

	''' <summary>
	''' Parameter 0 is the only one CreateDelete adds.
	''' </summary>
	Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)

		' Set params
		scCommand.Parameters(0).Value = m_gCXmlSourceID

	End Sub

	''' <summary>
	''' Writes the record into a row built by CreateBulkMergeTable using column positions 0 to 16,
	''' so the column order of that table and of this method must stay the same.
	''' </summary>
	Protected Sub SetRowMerge(ByVal drRow As DataRow)

		' Set row values
		drRow(0) = m_gCXmlSourceID
		drRow(1) = m_strCXmlSourceName
		drRow(2) = m_strCXmlSourceUploadPayloadDomain
		drRow(3) = m_strCXmlSourceUploadEndpoint
		drRow(4) = If(m_strCXmlSourceUploadUsername Is Nothing, DBNull.Value, CType(m_strCXmlSourceUploadUsername, Object))
		drRow(5) = If(m_strCXmlSourceUploadPassword Is Nothing, DBNull.Value, CType(m_strCXmlSourceUploadPassword, Object))
		drRow(6) = m_strCXmlSourceCompanyCodeXPath
		drRow(7) = If(m_strCXmlSourceCompanyCodePrefix Is Nothing, DBNull.Value, CType(m_strCXmlSourceCompanyCodePrefix, Object))
		drRow(8) = m_strCXmlSourceCompanyCodeTarget
		drRow(9) = m_strCXmlSourceProductMatchField
		drRow(10) = If(m_strCXmlSourceSuccessSavePath Is Nothing, DBNull.Value, CType(m_strCXmlSourceSuccessSavePath, Object))
		drRow(11) = If(m_strCXmlSourceErrorSavePath Is Nothing, DBNull.Value, CType(m_strCXmlSourceErrorSavePath, Object))
		drRow(12) = m_strCXmlSourceOrderSourceValue
		drRow(13) = m_strCXmlSourceOrderCreationSourceValue
		drRow(14) = m_strCXmlSourceFreightProducts
		drRow(15) = m_blnCXmlSourceEnabled
		' Position 16 is the modified flag column. A new record that was never edited writes False
		' here, which does not stop the MERGE insert, because the flag is checked only on matched
		' rows.
		drRow(16) = m_blnIsDirty

	End Sub

	''' <summary>
	''' Only the key is needed; the bulk delete joins on CXmlSourceID alone.
	''' </summary>
	Protected Sub SetRowDelete(ByVal drRow As DataRow)

		' Set row values
		drRow(0) = m_gCXmlSourceID

	End Sub

	''' <summary>
	''' Runs SELECT COUNT(*) over the whole table without filters and converts the scalar result
	''' with CInt.
	''' </summary>
	Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

		' Load record count with datareader
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

			' Load from scalar
			Return CInt(LoadFromScalar(scCommand))

		End Using

	End Function

	''' <summary>
	''' Reads every row with no filter or sort, so the list order is whatever order the server
	''' returns.
	''' </summary>
	Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCXmlSource)

		' Load records with datareader
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

			' Load from command
			Return LoadFromCommandList(scCommand)

		End Using

	End Function

	''' <summary>
	''' Filters on the ID through a parameter and returns Nothing when no row matches. If several
	''' rows matched, only the first one read would be returned.
	''' </summary>
	Public Shared Function LoadByID(ByVal gCXmlSourceID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCXmlSource

		' Load record with datareader
		Using scCommand As SqlCommand = CreateSelect({"[CXmlSourceID] = @CXmlSourceID"},
		 {
		 CreateParam("@CXmlSourceID", SqlDbType.UniqueIdentifier, gCXmlSourceID)
		 },
		 Nothing, scConnection, stTransaction)

			' Load from command
			Return LoadFromCommand(scCommand)

		End Using

	End Function

	''' <summary>
	''' Inserts when the record is new and updates when it is dirty; a record that is neither new
	''' nor dirty sends nothing. The flags are cleared only after ExecuteNonQuery returns, so if the
	''' command throws, the record stays new or dirty and a retry repeats the same command.
	''' </summary>
	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

		' New
		If (m_blnIsNew) Then

			' Create insert command
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

				' Create Params
				SetParamsInsert(scCommand)

				' Execute
				scCommand.ExecuteNonQuery()

				' Not new
				m_blnIsNew = False

				' Not dirty
				m_blnIsDirty = False

			End Using

			' Dirty
		ElseIf m_blnIsDirty Then

			' Create update command
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

				' Create Params
				SetParamsUpdate(scCommand)

				' Execute
				scCommand.ExecuteNonQuery()

				' Not new
				m_blnIsNew = False

				' Not dirty
				m_blnIsDirty = False

			End Using

		End If

	End Sub

	''' <summary>
	''' Runs a DELETE by ID only for records that are not new, because a new one has no row yet. The
	''' instance's flags are left as they are afterwards.
	''' </summary>
	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

		' Live
		If Not m_blnIsNew Then

			' Create delete command
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

				' Create Params
				SetParamsDelete(scCommand)

				' Execute
				scCommand.ExecuteNonQuery()

			End Using

		End If

	End Sub

	''' <summary>
	''' Passes on only new or dirty records, with delete turned off, so rows missing from the list
	''' are kept. With an empty selection the temp table round trip still runs and returns all zero
	''' counts.
	''' </summary>
	Public Shared Function Save(ByVal lstRecords As List(Of DbSmsCXmlSource), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

		' Create changed records list
		Dim lstChanged As New LinkedList(Of DbSmsCXmlSource)

		' Get changes
		For Each oRecord As DbSmsCXmlSource In lstRecords

			' Check for changes
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then lstChanged.AddLast(oRecord)

		Next

		' Bulk merge into database
		Return BulkMerge(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Makes the table match the list: all records are sent and rows missing from the list are
	''' deleted. For example, if the table holds A, B and C and the list holds A (dirty) and D
	''' (new), the result is 1 inserted, 1 updated and 2 deleted. An empty list deletes every row.
	''' </summary>
	Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsCXmlSource), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

		' Bulk merge into database
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Deletes by ID through the temp table and returns the count the DELETE statement reports. The
	''' records' flags are not changed.
	''' </summary>
	Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsCXmlSource), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

		' Bulk delete from database
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

	End Function

	''' <summary>
	''' Runs in order: create #Source, bulk copy the records, run the MERGE and count its output,
	''' then drop #Source. Records are marked clean only after all of this succeeds, so a failure
	''' leaves every flag as it was.
	''' </summary>
	Protected Shared Function BulkMerge(ByVal atRecords As DbSmsCXmlSource(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes

		' Merge results
		Dim cChanges As Changes

		' Error catching
		Dim exError As Exception = Nothing

		' Create temp table
		CreateMergeSourceTempTable(scConnection, stTransaction)

		' The temp table is created before the Try, so if that CREATE fails the exception passes
		' straight out and no drop is tried on a table that does not exist.
		Try

			' Load records into temp table
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Create merge command
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				' Process results
				cChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)

			End Using

		Catch ex As Exception
			' The exception is kept so the Finally can decide about the drop, and it is rethrown
			' afterwards. The drop runs after success, or after a failure when no transaction was
			' given. After a failure inside a caller's transaction, #Source is not dropped here.
			exError = ex

		Finally

			' Drop temp table
			If exError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)

		End Try

		' Rethrow exception
		If Not exError Is Nothing Then Throw exError

		' Update flags
		For Each oRecord As DbSmsCXmlSource In atRecords
			' Every record passed in is marked clean and not new, including records the MERGE left
			' unchanged because their flag was 0.
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return cChanges

	End Function

	''' <summary>
	''' Same temp table pattern as BulkMerge, but #Source holds only IDs and an inner-join DELETE
	''' removes the matching rows. The integer result is the row count that ExecuteNonQuery returns
	''' for that DELETE.
	''' </summary>
	Protected Shared Function BulkDelete(ByVal atRecords As DbSmsCXmlSource(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer

		' Error catching
		Dim exError As Exception = Nothing

		' Create temp table
		CreateDeleteSourceTempTable(scConnection, stTransaction)

		Try

			' Create bulk delete table
			Using dtBulkDelete As DataTable = CreateBulkDeleteTable()

				' Create bulk delete rows
				For Each oRecord As DbSmsCXmlSource In atRecords

					' Create row
					Dim drRow As DataRow = dtBulkDelete.NewRow()

					' Update values
					oRecord.SetRowDelete(drRow)

					' Add to datatable
					dtBulkDelete.Rows.Add(drRow)

				Next

				' Bulk copy deleted rows into temp table
				Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					' Init
					sbcCopy.DestinationTableName = "#Source"

					' Add column mappings
					For Each dcColumn As DataColumn In dtBulkDelete.Columns
						' Columns are mapped by name, so the DataTable column names must match the
						' #Source column names exactly.
						sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next

					' Upload to server
					sbcCopy.WriteToServer(dtBulkDelete)

				End Using

			End Using

			' Create delete command
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

				' Delete records
				Return CInt(scDelete.ExecuteNonQuery())

			End Using

		Catch ex As Exception
			exError = ex

		Finally

			' Drop temp table
			If exError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)

		End Try

		' Rethrow exception
		If Not exError Is Nothing Then Throw exError

	End Function

	Protected Shared Function ProcessMerge(ByVal atRecords As DbSmsCXmlSource(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes

		' Init
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		' Load merge results
		Using drReader As SqlDataReader = scMerge.ExecuteReader()
			Dim strAction As String

			' Process results
			Try
				Do While drReader.Read()

					' Get action
					strAction = CStr(drReader(0)).ToLower()

					' Check action
					Select Case strAction

						Case "insert"
							intInserted += 1

						Case "update"
							intUpdated += 1

						Case "delete"
							intDeleted += 1

					End Select

				Loop

			Finally
				' Closing in Finally frees the connection for the drop command that BulkMerge runs
				' next, even if reading fails.
				drReader.Close()
			End Try

		End Using

		' Return changes
		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function

	''' <summary>
	''' Builds one DataTable row per record with SetRowMerge and bulk copies them into #Source on
	''' the caller's connection and transaction. The table must be created on that same session
	''' first, because a local temp table exists only for its own session.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbSmsCXmlSource(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' Create bulk merge table
		Using dtBulkMerge As DataTable = CreateBulkMergeTable()
			Dim drRow As DataRow

			' Create datatable
			For Each oRecord As DbSmsCXmlSource In atRecords

				' Create row
				drRow = dtBulkMerge.NewRow()

				' Update values
				oRecord.SetRowMerge(drRow)

				' Add to datatable
				dtBulkMerge.Rows.Add(drRow)

			Next

			' Upload into temp table
			Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

				' Init
				sbcCopy.DestinationTableName = "#Source"

				' Add column mappings
				For Each dcColumn As DataColumn In dtBulkMerge.Columns
					' The DataTable has no __RecordIndex__ column, so it is left unmapped and the
					' server fills it from the IDENTITY.
					sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next

				' Upload to server
				sbcCopy.WriteToServer(dtBulkMerge)

			End Using

		End Using

	End Sub

	''' <summary>
	''' All text columns are NVARCHAR(MAX) whatever their lengths in the real table. __RecordIndex__
	''' numbers the copied rows from 0 in upload order, and that number is what the MERGE OUTPUT
	''' reports. The modified flag is NOT NULL, so every uploaded row must carry a Boolean there.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' Init
		Dim strSQL As String = "CREATE TABLE [#Source] ([CXmlSourceID] UNIQUEIDENTIFIER, [CXmlSourceName] NVARCHAR(MAX), [CXmlSourceUploadPayloadDomain] NVARCHAR(MAX), [CXmlSourceUploadEndpoint] NVARCHAR(MAX), [CXmlSourceUploadUsername] NVARCHAR(MAX), [CXmlSourceUploadPassword] NVARCHAR(MAX), [CXmlSourceCompanyCodeXPath] NVARCHAR(MAX), [CXmlSourceCompanyCodePrefix] NVARCHAR(MAX), [CXmlSourceCompanyCodeTarget] NVARCHAR(MAX), [CXmlSourceProductMatchField] NVARCHAR(MAX), [CXmlSourceSuccessSavePath] NVARCHAR(MAX), [CXmlSourceErrorSavePath] NVARCHAR(MAX), [CXmlSourceOrderSourceValue] NVARCHAR(MAX), [CXmlSourceOrderCreationSourceValue] NVARCHAR(MAX), [CXmlSourceFreightProducts] NVARCHAR(MAX), [CXmlSourceEnabled] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"

		' Create command
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

			' Create temp table
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()

		End Using

	End Sub

	''' <summary>
	''' Uses the same #Source name as the merge table, so the two cannot exist together on one
	''' session.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' Init
		Dim strSQL As String = "CREATE TABLE [#Source] ([CXmlSourceID] UNIQUEIDENTIFIER)"

		' Create command
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

			' Create temp table
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()

		End Using

	End Sub

	''' <summary>
	''' Shared by merge and delete; dropping #Source lets the next bulk call on the same session
	''' create it again.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' Init
		Dim strSQL As String = "DROP TABLE [#Source]"

		' Create command
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

			' Drop temp table
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()

		End Using

	End Sub

	''' <summary>
	''' Column names must match #Source for the name-based bulk copy mapping, and column positions
	''' must match SetRowMerge.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable

		' Init datatable
		Dim dtTable As DataTable = New DataTable("CXmlSources")
		With dtTable.Columns
			.Add("CXmlSourceID", GetType(Guid))
			.Add("CXmlSourceName", GetType(String))
			.Add("CXmlSourceUploadPayloadDomain", GetType(String))
			.Add("CXmlSourceUploadEndpoint", GetType(String))
			.Add("CXmlSourceUploadUsername", GetType(String))
			.Add("CXmlSourceUploadPassword", GetType(String))
			.Add("CXmlSourceCompanyCodeXPath", GetType(String))
			.Add("CXmlSourceCompanyCodePrefix", GetType(String))
			.Add("CXmlSourceCompanyCodeTarget", GetType(String))
			.Add("CXmlSourceProductMatchField", GetType(String))
			.Add("CXmlSourceSuccessSavePath", GetType(String))
			.Add("CXmlSourceErrorSavePath", GetType(String))
			.Add("CXmlSourceOrderSourceValue", GetType(String))
			.Add("CXmlSourceOrderCreationSourceValue", GetType(String))
			.Add("CXmlSourceFreightProducts", GetType(String))
			.Add("CXmlSourceEnabled", GetType(Boolean))
			' Added last, so it sits at position 16, where SetRowMerge writes the dirty flag.
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With

		Return dtTable

	End Function

	Protected Shared Function CreateBulkDeleteTable() As DataTable

		' Init datatable
		Dim dtTable As DataTable = New DataTable("CXmlSources")
		With dtTable.Columns
			.Add("CXmlSourceID", GetType(Guid))
		End With

		Return dtTable

	End Function

	''' <summary>
	''' Returns the raw first cell; callers convert it, as GetCount does with CInt.
	''' </summary>
	Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object

		' Load from scalar
		Return scCommand.ExecuteScalar()

	End Function

	''' <summary>
	''' Builds at most one record from the first row read and returns Nothing when the reader has no
	''' rows.
	''' </summary>
	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsCXmlSource

		' Load from command
		Dim oRecord As DbSmsCXmlSource = Nothing
		Using drReader As SqlDataReader = scCommand.ExecuteReader()

			' Read record
			Try
				' Uses the positional constructor, so the command must select columns in
				' CreateSelect's order.
				If drReader.Read() Then oRecord = New DbSmsCXmlSource(drReader)
			Finally
				drReader.Close()
			End Try

		End Using

		' Return custom class
		Return oRecord

	End Function

	''' <summary>
	''' Reads every row into a new record; an empty result gives an empty list, not Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsCXmlSource)

		' Load from command
		Dim lstRecords As New List(Of DbSmsCXmlSource)
		Using drReader As SqlDataReader = scCommand.ExecuteReader()

			' Read records
			Try
				Do While drReader.Read()
					lstRecords.Add(New DbSmsCXmlSource(drReader))
				Loop
			Finally
				drReader.Close()
			End Try

		End Using

		' Return custom classes
		Return lstRecords

	End Function

	''' <summary>
	''' Changes non-Unicode string types to their Unicode forms (Char to NChar, VarChar to NVarChar,
	''' Text to NText) before building the parameter; all other types pass through unchanged.
	''' </summary>
	Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter

		' Create param
		Select Case sdtType

			Case SqlDbType.Char
				sdtType = SqlDbType.NChar

			Case SqlDbType.VarChar
				sdtType = SqlDbType.NVarChar

			Case SqlDbType.Text
				sdtType = SqlDbType.NText

		End Select

		Dim spNew As New SqlParameter(strName, sdtType)
		spNew.Value = objValue
		Return spNew

	End Function

	Protected Shared Function CreateCount(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Init
		Dim strSQL As String

		' Create select
		strSQL = "SELECT COUNT(*)" & vbNewLine &
		 "FROM [CXmlSources]"

		' Check for filters
		If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

		' Set timeout
		scCommand.CommandTimeout = SQLTIMEOUT

		' Set params
		If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

		Return scCommand

	End Function

	Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Same WHERE building as CreateCount, plus an optional ORDER BY joined with commas. A limit
	''' below 0 means no TOP clause.
	''' </summary>
	Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Init
		Dim strSQL As String

		' Create select
		If intLimit < 0 Then
			strSQL = "SELECT "
		Else
			' A limit of 5 gives SELECT TOP (5). A limit of 0 gives TOP (0), which returns no
			' rows. intLimit is an Integer, so only a number reaches the SQL text.
			strSQL = "SELECT TOP (" & CType(intLimit, String) & ") "
		End If
		' This column order is the positional contract that the reader constructor relies on.
		strSQL &= "[CXmlSourceID], [CXmlSourceName], [CXmlSourceUploadPayloadDomain], [CXmlSourceUploadEndpoint], [CXmlSourceUploadUsername], [CXmlSourceUploadPassword], [CXmlSourceCompanyCodeXPath], [CXmlSourceCompanyCodePrefix], [CXmlSourceCompanyCodeTarget], [CXmlSourceProductMatchField], [CXmlSourceSuccessSavePath], [CXmlSourceErrorSavePath], [CXmlSourceOrderSourceValue], [CXmlSourceOrderCreationSourceValue], [CXmlSourceFreightProducts], [CXmlSourceEnabled]" & vbNewLine &
		 "FROM [CXmlSources]"

		' Check for filters
		If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"

		' Check for sort
		If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

		' Set timeout
		scCommand.CommandTimeout = SQLTIMEOUT

		' Set params
		If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

		Return scCommand

	End Function

	''' <summary>
	''' Parameters are added with types but no values; SetParamsInsert fills them by index before
	''' the command runs.
	''' </summary>
	Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Init
		Dim strSQL As String

		' Create insert
		strSQL = "INSERT INTO [CXmlSources] ([CXmlSourceID], [CXmlSourceName], [CXmlSourceUploadPayloadDomain], [CXmlSourceUploadEndpoint], [CXmlSourceUploadUsername], [CXmlSourceUploadPassword], [CXmlSourceCompanyCodeXPath], [CXmlSourceCompanyCodePrefix], [CXmlSourceCompanyCodeTarget], [CXmlSourceProductMatchField], [CXmlSourceSuccessSavePath], [CXmlSourceErrorSavePath], [CXmlSourceOrderSourceValue], [CXmlSourceOrderCreationSourceValue], [CXmlSourceFreightProducts], [CXmlSourceEnabled])" & vbNewLine &
		 "VALUES (@CXmlSourceID, @CXmlSourceName, @CXmlSourceUploadPayloadDomain, @CXmlSourceUploadEndpoint, @CXmlSourceUploadUsername, @CXmlSourceUploadPassword, @CXmlSourceCompanyCodeXPath, @CXmlSourceCompanyCodePrefix, @CXmlSourceCompanyCodeTarget, @CXmlSourceProductMatchField, @CXmlSourceSuccessSavePath, @CXmlSourceErrorSavePath, @CXmlSourceOrderSourceValue, @CXmlSourceOrderCreationSourceValue, @CXmlSourceFreightProducts, @CXmlSourceEnabled)"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

		' Set timeout
		scCommand.CommandTimeout = SQLTIMEOUT

		' Add params
		With scCommand.Parameters
			' The order of these Add calls sets the indices that SetParamsInsert uses.
			.Add("@CXmlSourceID", SqlDbType.UniqueIdentifier)
			.Add("@CXmlSourceName", SqlDbType.NVarChar)
			.Add("@CXmlSourceUploadPayloadDomain", SqlDbType.NVarChar)
			.Add("@CXmlSourceUploadEndpoint", SqlDbType.NVarChar)
			.Add("@CXmlSourceUploadUsername", SqlDbType.NVarChar)
			.Add("@CXmlSourceUploadPassword", SqlDbType.NVarChar)
			.Add("@CXmlSourceCompanyCodeXPath", SqlDbType.NVarChar)
			.Add("@CXmlSourceCompanyCodePrefix", SqlDbType.NVarChar)
			.Add("@CXmlSourceCompanyCodeTarget", SqlDbType.NVarChar)
			.Add("@CXmlSourceProductMatchField", SqlDbType.NVarChar)
			.Add("@CXmlSourceSuccessSavePath", SqlDbType.NVarChar)
			.Add("@CXmlSourceErrorSavePath", SqlDbType.NVarChar)
			.Add("@CXmlSourceOrderSourceValue", SqlDbType.NVarChar)
			.Add("@CXmlSourceOrderCreationSourceValue", SqlDbType.NVarChar)
			.Add("@CXmlSourceFreightProducts", SqlDbType.NVarChar)
			.Add("@CXmlSourceEnabled", SqlDbType.Bit)
		End With

		Return scCommand

	End Function

	''' <summary>
	''' Updates every column except the key, which is used only in the WHERE clause. If no row has
	''' the ID, the update changes nothing and no error is raised.
	''' </summary>
	Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Init
		Dim strSQL As String

		' Create update
		strSQL = "UPDATE [CXmlSources]" & vbNewLine &
		 "SET [CXmlSourceName] = @CXmlSourceName, [CXmlSourceUploadPayloadDomain] = @CXmlSourceUploadPayloadDomain, [CXmlSourceUploadEndpoint] = @CXmlSourceUploadEndpoint, [CXmlSourceUploadUsername] = @CXmlSourceUploadUsername, [CXmlSourceUploadPassword] = @CXmlSourceUploadPassword, [CXmlSourceCompanyCodeXPath] = @CXmlSourceCompanyCodeXPath, [CXmlSourceCompanyCodePrefix] = @CXmlSourceCompanyCodePrefix, [CXmlSourceCompanyCodeTarget] = @CXmlSourceCompanyCodeTarget, [CXmlSourceProductMatchField] = @CXmlSourceProductMatchField, [CXmlSourceSuccessSavePath] = @CXmlSourceSuccessSavePath, [CXmlSourceErrorSavePath] = @CXmlSourceErrorSavePath, [CXmlSourceOrderSourceValue] = @CXmlSourceOrderSourceValue, [CXmlSourceOrderCreationSourceValue] = @CXmlSourceOrderCreationSourceValue, [CXmlSourceFreightProducts] = @CXmlSourceFreightProducts, [CXmlSourceEnabled] = @CXmlSourceEnabled" & vbNewLine &
		 "WHERE ([CXmlSourceID] = @CXmlSourceID)"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

		' Set timeout
		scCommand.CommandTimeout = SQLTIMEOUT

		' Add params
		With scCommand.Parameters
			' The ID is added first even though the SQL text uses it last; SqlClient binds text
			' parameters by name, so only SetParamsUpdate's indices depend on this order.
			.Add("@CXmlSourceID", SqlDbType.UniqueIdentifier)
			.Add("@CXmlSourceName", SqlDbType.NVarChar)
			.Add("@CXmlSourceUploadPayloadDomain", SqlDbType.NVarChar)
			.Add("@CXmlSourceUploadEndpoint", SqlDbType.NVarChar)
			.Add("@CXmlSourceUploadUsername", SqlDbType.NVarChar)
			.Add("@CXmlSourceUploadPassword", SqlDbType.NVarChar)
			.Add("@CXmlSourceCompanyCodeXPath", SqlDbType.NVarChar)
			.Add("@CXmlSourceCompanyCodePrefix", SqlDbType.NVarChar)
			.Add("@CXmlSourceCompanyCodeTarget", SqlDbType.NVarChar)
			.Add("@CXmlSourceProductMatchField", SqlDbType.NVarChar)
			.Add("@CXmlSourceSuccessSavePath", SqlDbType.NVarChar)
			.Add("@CXmlSourceErrorSavePath", SqlDbType.NVarChar)
			.Add("@CXmlSourceOrderSourceValue", SqlDbType.NVarChar)
			.Add("@CXmlSourceOrderCreationSourceValue", SqlDbType.NVarChar)
			.Add("@CXmlSourceFreightProducts", SqlDbType.NVarChar)
			.Add("@CXmlSourceEnabled", SqlDbType.Bit)
		End With

		Return scCommand

	End Function

	''' <summary>
	''' Deletes at most the rows whose ID equals the parameter that SetParamsDelete sets.
	''' </summary>
	Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Init
		Dim strSQL As String

		' Create delete
		strSQL = "DELETE FROM [CXmlSources]" & vbNewLine &
		 "WHERE [CXmlSourceID] = @CXmlSourceID"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

		' Set timeout
		scCommand.CommandTimeout = SQLTIMEOUT

		' Add params
		With scCommand.Parameters
			.Add("@CXmlSourceID", SqlDbType.UniqueIdentifier)
		End With

		Return scCommand

	End Function

	''' <summary>
	''' Builds one batch: declare a table variable, MERGE #Source into the table, send each action
	''' with its __RecordIndex__ into the variable, then select the variable so ProcessMerge can
	''' read it. The ON clause matches equal IDs, or rows where both IDs are NULL. Optional
	''' partition fields add equality conditions on both sides.
	''' </summary>
	Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		'Init
		Dim strSQL As String

		' Declare output table and create basic merge statement
		strSQL = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
		 "MERGE INTO [CXmlSources] AS d" & vbNewLine &
		 "USING [#Source] AS s" & vbNewLine &
		 "ON (((d.[CXmlSourceID] IS NOT NULL AND s.[CXmlSourceID] IS NOT NULL AND d.[CXmlSourceID] = s.[CXmlSourceID]) OR (d.[CXmlSourceID] IS NULL AND s.[CXmlSourceID] IS NULL)))" & vbNewLine

		' Check for partitions
		If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then strSQL &= "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine

		' Create insert command
		If blnInsert Then

			' Source rows with no matching ID are inserted with all 16 columns.
			strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine

			' Insert new record
			strSQL &= "    THEN INSERT ([CXmlSourceID], [CXmlSourceName], [CXmlSourceUploadPayloadDomain], [CXmlSourceUploadEndpoint], [CXmlSourceUploadUsername], [CXmlSourceUploadPassword], [CXmlSourceCompanyCodeXPath], [CXmlSourceCompanyCodePrefix], [CXmlSourceCompanyCodeTarget], [CXmlSourceProductMatchField], [CXmlSourceSuccessSavePath], [CXmlSourceErrorSavePath], [CXmlSourceOrderSourceValue], [CXmlSourceOrderCreationSourceValue], [CXmlSourceFreightProducts], [CXmlSourceEnabled])" & vbNewLine &
			 "    VALUES (s.[CXmlSourceID], s.[CXmlSourceName], s.[CXmlSourceUploadPayloadDomain], s.[CXmlSourceUploadEndpoint], s.[CXmlSourceUploadUsername], s.[CXmlSourceUploadPassword], s.[CXmlSourceCompanyCodeXPath], s.[CXmlSourceCompanyCodePrefix], s.[CXmlSourceCompanyCodeTarget], s.[CXmlSourceProductMatchField], s.[CXmlSourceSuccessSavePath], s.[CXmlSourceErrorSavePath], s.[CXmlSourceOrderSourceValue], s.[CXmlSourceOrderCreationSourceValue], s.[CXmlSourceFreightProducts], s.[CXmlSourceEnabled])" & vbNewLine

		End If

		' Create delete source command
		If blnDelete Then

			' Check for partitions
			If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
				' With partitions, only target rows whose partition columns equal parameters named
				' "@" plus the field name are deleted; the command built here does not add those
				' parameters, so the caller must.
				strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
			Else
				' Without partitions, every table row whose ID is absent from #Source is deleted,
				' which is how Sync removes rows missing from the list.
				strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
			End If

			' Delete record
			strSQL &= "    THEN DELETE" & vbNewLine

		End If

		' Create update command
		If blnUpdate Then

			' Update existing record
			strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine &
			 "    THEN UPDATE SET d.[CXmlSourceName] = s.[CXmlSourceName], d.[CXmlSourceUploadPayloadDomain] = s.[CXmlSourceUploadPayloadDomain], d.[CXmlSourceUploadEndpoint] = s.[CXmlSourceUploadEndpoint], d.[CXmlSourceUploadUsername] = s.[CXmlSourceUploadUsername], d.[CXmlSourceUploadPassword] = s.[CXmlSourceUploadPassword], d.[CXmlSourceCompanyCodeXPath] = s.[CXmlSourceCompanyCodeXPath], d.[CXmlSourceCompanyCodePrefix] = s.[CXmlSourceCompanyCodePrefix], d.[CXmlSourceCompanyCodeTarget] = s.[CXmlSourceCompanyCodeTarget], d.[CXmlSourceProductMatchField] = s.[CXmlSourceProductMatchField], d.[CXmlSourceSuccessSavePath] = s.[CXmlSourceSuccessSavePath], d.[CXmlSourceErrorSavePath] = s.[CXmlSourceErrorSavePath], d.[CXmlSourceOrderSourceValue] = s.[CXmlSourceOrderSourceValue], d.[CXmlSourceOrderCreationSourceValue] = s.[CXmlSourceOrderCreationSourceValue], d.[CXmlSourceFreightProducts] = s.[CXmlSourceFreightProducts], d.[CXmlSourceEnabled] = s.[CXmlSourceEnabled]" & vbNewLine

		End If

		' Add output and terminator
		strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
		' The OUTPUT INTO line above ends with the semicolon that ends the MERGE statement. For
		' deleted rows the source index is NULL, and only the action column is counted.
		strSQL &= "SELECT * FROM @Output"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

		' Set timeout
		scCommand.CommandTimeout = SQLTIMEOUT

		' Finally, return our command
		Return scCommand

	End Function

	''' <summary>
	''' Deletes the table rows whose ID matches an ID uploaded to #Source; IDs with no row delete
	''' nothing.
	''' </summary>
	Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		'Init
		Dim strSQL As String

		' Assemble delete statement
		strSQL = "DELETE d" & vbNewLine &
		 "FROM [CXmlSources] d" & vbNewLine &
		 "INNER JOIN [#Source] s ON (((d.[CXmlSourceID] IS NOT NULL AND s.[CXmlSourceID] IS NOT NULL AND d.[CXmlSourceID] = s.[CXmlSourceID]) OR (d.[CXmlSourceID] IS NULL AND s.[CXmlSourceID] IS NULL)))"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

		' Set timeout
		scCommand.CommandTimeout = SQLTIMEOUT

		' Finally, return our command
		Return scCommand

	End Function

	''' <summary>
	''' Wraps a name in brackets and doubles any closing bracket, so "a]b" becomes "[a]]b]".
	''' </summary>
	Protected Shared Function EscapeSqlName(ByVal strName As String) As String

		Return "[" & strName.Replace("]", "]]") & "]"

	End Function


	''' <summary>
	''' Holds the column positions of a reader so the ordinal constructor can read result sets whose
	''' columns are in any order or carry a prefix.
	''' </summary>
	Public NotInheritable Class Ordinals

		Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)

			' Init names collection
			Dim lstNames As New List(Of String)

			' Fetch column names
			For intPos As Integer = 0 To drReader.FieldCount - 1
				' Names are lowered before the search, so a prefix must be lower case to match.
				' Nothing as the prefix concatenates as an empty string, so the plain column names
				' are searched.
				lstNames.Add(drReader.GetName(intPos).ToLower())
			Next

			' Set field ordinals
			FieldCXmlSourceID = lstNames.IndexOf((strFieldPrefix & "cxmlsourceid"))
			FieldCXmlSourceName = lstNames.IndexOf((strFieldPrefix & "cxmlsourcename"))
			FieldCXmlSourceUploadPayloadDomain = lstNames.IndexOf((strFieldPrefix & "cxmlsourceuploadpayloaddomain"))
			FieldCXmlSourceUploadEndpoint = lstNames.IndexOf((strFieldPrefix & "cxmlsourceuploadendpoint"))
			FieldCXmlSourceUploadUsername = lstNames.IndexOf((strFieldPrefix & "cxmlsourceuploadusername"))
			FieldCXmlSourceUploadPassword = lstNames.IndexOf((strFieldPrefix & "cxmlsourceuploadpassword"))
			FieldCXmlSourceCompanyCodeXPath = lstNames.IndexOf((strFieldPrefix & "cxmlsourcecompanycodexpath"))
			FieldCXmlSourceCompanyCodePrefix = lstNames.IndexOf((strFieldPrefix & "cxmlsourcecompanycodeprefix"))
			FieldCXmlSourceCompanyCodeTarget = lstNames.IndexOf((strFieldPrefix & "cxmlsourcecompanycodetarget"))
			FieldCXmlSourceProductMatchField = lstNames.IndexOf((strFieldPrefix & "cxmlsourceproductmatchfield"))
			FieldCXmlSourceSuccessSavePath = lstNames.IndexOf((strFieldPrefix & "cxmlsourcesuccesssavepath"))
			FieldCXmlSourceErrorSavePath = lstNames.IndexOf((strFieldPrefix & "cxmlsourceerrorsavepath"))
			FieldCXmlSourceOrderSourceValue = lstNames.IndexOf((strFieldPrefix & "cxmlsourceordersourcevalue"))
			FieldCXmlSourceOrderCreationSourceValue = lstNames.IndexOf((strFieldPrefix & "cxmlsourceordercreationsourcevalue"))
			FieldCXmlSourceFreightProducts = lstNames.IndexOf((strFieldPrefix & "cxmlsourcefreightproducts"))
			FieldCXmlSourceEnabled = lstNames.IndexOf((strFieldPrefix & "cxmlsourceenabled"))

		End Sub

		''' <summary>
		''' Each field is -1 when its column was not found; otherwise it is the zero-based column
		''' position in the reader.
		''' </summary>
		Public FieldCXmlSourceID As Integer

		Public FieldCXmlSourceName As Integer

		Public FieldCXmlSourceUploadPayloadDomain As Integer

		Public FieldCXmlSourceUploadEndpoint As Integer

		Public FieldCXmlSourceUploadUsername As Integer

		Public FieldCXmlSourceUploadPassword As Integer

		Public FieldCXmlSourceCompanyCodeXPath As Integer

		Public FieldCXmlSourceCompanyCodePrefix As Integer

		Public FieldCXmlSourceCompanyCodeTarget As Integer

		Public FieldCXmlSourceProductMatchField As Integer

		Public FieldCXmlSourceSuccessSavePath As Integer

		Public FieldCXmlSourceErrorSavePath As Integer

		Public FieldCXmlSourceOrderSourceValue As Integer

		Public FieldCXmlSourceOrderCreationSourceValue As Integer

		Public FieldCXmlSourceFreightProducts As Integer

		Public FieldCXmlSourceEnabled As Integer

	End Class


#Region "Async Methods"

	''' <summary>
	''' Same count query as GetCount, awaited with ExecuteScalarAsync.
	''' </summary>
	Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		' Load record count with datareader
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

			' Load from scalar
			Return CInt(Await LoadFromScalarAsync(scCommand))

		End Using

	End Function

	''' <summary>
	''' Same full-table read as LoadAll, using the async reader.
	''' </summary>
	Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCXmlSource))

		' Load records with datareader
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

			' Load from command
			Return Await LoadFromCommandListAsync(scCommand)

		End Using

	End Function

	''' <summary>
	''' Same ID lookup as LoadByID, returning Nothing when no row matches.
	''' </summary>
	Public Shared Async Function LoadByIDAsync(ByVal gCXmlSourceID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCXmlSource)

		' Load record with datareader
		Using scCommand As SqlCommand = CreateSelect({"[CXmlSourceID] = @CXmlSourceID"},
		 {
		 CreateParam("@CXmlSourceID", SqlDbType.UniqueIdentifier, gCXmlSourceID)
		 },
		 Nothing, scConnection, stTransaction)

			' Load from command
			Return Await LoadFromCommandAsync(scCommand)

		End Using

	End Function

	''' <summary>
	''' Same insert-or-update choice as Save. The flags are cleared only after the awaited command
	''' completes, so an exception leaves them set.
	''' </summary>
	Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

		' New
		If (m_blnIsNew) Then

			' Create insert command
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

				' Create Params
				SetParamsInsert(scCommand)

				' Execute
				Await scCommand.ExecuteNonQueryAsync()

				' Not new
				m_blnIsNew = False

				' Not dirty
				m_blnIsDirty = False

			End Using

			' Dirty
		ElseIf m_blnIsDirty Then

			' Create update command
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

				' Create Params
				SetParamsUpdate(scCommand)

				' Execute
				Await scCommand.ExecuteNonQueryAsync()

				' Not new
				m_blnIsNew = False

				' Not dirty
				m_blnIsDirty = False

			End Using

		End If

	End Function

	''' <summary>
	''' As with Delete, new records send nothing and the flags are left as they are.
	''' </summary>
	Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

		' Live
		If Not m_blnIsNew Then

			' Create delete command
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

				' Create Params
				SetParamsDelete(scCommand)

				' Execute
				Await scCommand.ExecuteNonQueryAsync()

			End Using

		End If

	End Function

	''' <summary>
	''' Chooses new or dirty records exactly as the synchronous Save does, with delete turned off.
	''' </summary>
	Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsCXmlSource), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		' Create changed records list
		Dim lstChanged As New LinkedList(Of DbSmsCXmlSource)

		' Get changes
		For Each oRecord As DbSmsCXmlSource In lstRecords

			' Check for changes
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then lstChanged.AddLast(oRecord)

		Next

		' Bulk merge into database
		Return Await BulkMergeAsync(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Sends all records with delete turned on, so rows missing from the list are removed, just
	''' like Sync.
	''' </summary>
	Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsCXmlSource), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		' Bulk merge into database
		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Awaits the temp table delete path and returns the count of deleted rows.
	''' </summary>
	Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsCXmlSource), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		' Bulk delete from database
		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)

	End Function

	''' <summary>
	''' Same sequence as BulkMerge, with the create, upload and merge steps awaited. Records are
	''' marked clean only after success.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync(ByVal atRecords As DbSmsCXmlSource(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)

		' Merge results
		Dim cChanges As Changes

		' Error catching
		Dim exError As Exception = Nothing

		' Create temp table
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

		Try

			' Load records into temp table
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			' Create merge command
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				' Process results
				cChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)

			End Using

		Catch ex As Exception
			' The Finally calls the synchronous DropSourceTempTable, so the drop blocks the
			' calling thread. The same transaction rule as in BulkMerge decides whether it runs.
			exError = ex

		Finally

			' Drop temp table
			If exError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)

		End Try

		' Rethrow exception
		If Not exError Is Nothing Then Throw exError

		' Update flags
		For Each oRecord As DbSmsCXmlSource In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return cChanges

	End Function

	''' <summary>
	''' Same steps as BulkDelete with awaited create, copy and delete. The drop in Finally is
	''' synchronous.
	''' </summary>
	Protected Shared Async Function BulkDeleteAsync(ByVal atRecords As DbSmsCXmlSource(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)

		' Error catching
		Dim exError As Exception = Nothing

		' Create temp table
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

		Try

			' Create bulk delete table
			Using dtBulkDelete As DataTable = CreateBulkDeleteTable()

				' Create bulk delete rows
				For Each oRecord As DbSmsCXmlSource In atRecords

					' Create row
					Dim drRow As DataRow = dtBulkDelete.NewRow()

					' Update values
					oRecord.SetRowDelete(drRow)

					' Add to datatable
					dtBulkDelete.Rows.Add(drRow)

				Next

				' Bulk copy deleted rows into temp table
				Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					' Init
					sbcCopy.DestinationTableName = "#Source"

					' Add column mappings
					For Each dcColumn As DataColumn In dtBulkDelete.Columns
						' Name-based mapping, so the single ID column must match #Source's column
						' name.
						sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next

					' Upload to server
					Await sbcCopy.WriteToServerAsync(dtBulkDelete)

				End Using

			End Using

			' Create delete command
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

				' Delete records
				Return CInt(Await scDelete.ExecuteNonQueryAsync())

			End Using

		Catch ex As Exception
			exError = ex

		Finally

			' Drop temp table
			If exError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)

		End Try

		' Rethrow exception
		If Not exError Is Nothing Then Throw exError

	End Function

	''' <summary>
	''' Counts MERGE output actions like ProcessMerge, using the async reader; the action text is
	''' lowered before matching.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(ByVal atRecords As DbSmsCXmlSource(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)

		' Init
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		' Load merge results
		Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Dim strAction As String

			' Process results
			Try
				' Each awaited read returns one output row; the loop stops once ReadAsync returns
				' False.
				Do While Await drReader.ReadAsync()

					' Get action
					strAction = CStr(drReader(0)).ToLower()

					' Check action
					Select Case strAction

						Case "insert"
							intInserted += 1

						Case "update"
							intUpdated += 1

						Case "delete"
							intDeleted += 1

					End Select

				Loop

			Finally
				' Closed in Finally so the connection is free for the following drop command even
				' when reading throws.
				drReader.Close()
			End Try

		End Using

		' Return changes
		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function

	''' <summary>
	''' Builds the same DataTable as UploadMergeRecordsToTemp and awaits WriteToServerAsync into
	''' #Source on the caller's session.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbSmsCXmlSource(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

		' Create bulk merge table
		Using dtBulkMerge As DataTable = CreateBulkMergeTable()
			Dim drRow As DataRow

			' Create datatable
			For Each oRecord As DbSmsCXmlSource In atRecords

				' Create row
				drRow = dtBulkMerge.NewRow()

				' Update values
				oRecord.SetRowMerge(drRow)

				' Add to datatable
				dtBulkMerge.Rows.Add(drRow)

			Next

			' Upload into temp table
			Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

				' Init
				sbcCopy.DestinationTableName = "#Source"

				' Add column mappings
				For Each dcColumn As DataColumn In dtBulkMerge.Columns
					' __RecordIndex__ stays unmapped here too, so the server's IDENTITY numbers
					' the rows from 0.
					sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next

				' Upload to server
				Await sbcCopy.WriteToServerAsync(dtBulkMerge)

			End Using

		End Using

	End Function

	''' <summary>
	''' Creates the same #Source layout as CreateMergeSourceTempTable; the two column lists must
	''' stay identical.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

		' Init
		Dim strSQL As String = "CREATE TABLE [#Source] ([CXmlSourceID] UNIQUEIDENTIFIER, [CXmlSourceName] NVARCHAR(MAX), [CXmlSourceUploadPayloadDomain] NVARCHAR(MAX), [CXmlSourceUploadEndpoint] NVARCHAR(MAX), [CXmlSourceUploadUsername] NVARCHAR(MAX), [CXmlSourceUploadPassword] NVARCHAR(MAX), [CXmlSourceCompanyCodeXPath] NVARCHAR(MAX), [CXmlSourceCompanyCodePrefix] NVARCHAR(MAX), [CXmlSourceCompanyCodeTarget] NVARCHAR(MAX), [CXmlSourceProductMatchField] NVARCHAR(MAX), [CXmlSourceSuccessSavePath] NVARCHAR(MAX), [CXmlSourceErrorSavePath] NVARCHAR(MAX), [CXmlSourceOrderSourceValue] NVARCHAR(MAX), [CXmlSourceOrderCreationSourceValue] NVARCHAR(MAX), [CXmlSourceFreightProducts] NVARCHAR(MAX), [CXmlSourceEnabled] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"

		' Create command
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

			' Create temp table
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()

		End Using

	End Function

	''' <summary>
	''' One-column #Source holding only the IDs to delete.
	''' </summary>
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

		' Init
		Dim strSQL As String = "CREATE TABLE [#Source] ([CXmlSourceID] UNIQUEIDENTIFIER)"

		' Create command
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

			' Create temp table
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()

		End Using

	End Function

	''' <summary>
	''' Async form of the #Source drop.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

		' Init
		Dim strSQL As String = "DROP TABLE [#Source]"

		' Create command
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

			' Drop temp table
			scCommand.CommandTimeout = SQLTIMEOUT
			Await scCommand.ExecuteNonQueryAsync()

		End Using

	End Function

	''' <summary>
	''' Returns the first cell of the first row for the caller to convert.
	''' </summary>
	Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)

		' Load from scalar
		Return Await scCommand.ExecuteScalarAsync()

	End Function

	''' <summary>
	''' Returns a record from the first row or Nothing when there are no rows, and relies on
	''' CreateSelect's column order.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsCXmlSource)

		' Load from command
		Dim oRecord As DbSmsCXmlSource = Nothing
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

			' Read record
			Try
				If Await drReader.ReadAsync() Then oRecord = New DbSmsCXmlSource(drReader)
			Finally
				drReader.Close()
			End Try

		End Using

		' Return custom class
		Return oRecord

	End Function

	''' <summary>
	''' Collects every row into a list, which is empty when the command returns no rows.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsCXmlSource))

		' Load from command
		Dim lstRecords As New List(Of DbSmsCXmlSource)
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

			' Read records
			Try
				' Each record is built with the positional constructor, so the same column order
				' applies as for the synchronous list loader.
				Do While Await drReader.ReadAsync()
					lstRecords.Add(New DbSmsCXmlSource(drReader))
				Loop
			Finally
				drReader.Close()
			End Try

		End Using

		' Return custom classes
		Return lstRecords

	End Function


#End Region

End Class
