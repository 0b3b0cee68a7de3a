Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class DbSmsSpotlessLog

#Region "INotifyPropertyChanged"
  Implements INotifyPropertyChanged
  ''' <summary>
  ''' Raised through RaisePropertyChanged only when a setter receives a value that differs from the
  ''' stored one.
  ''' </summary>
  Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Constants"
  ''' <summary>
  ''' Assigned to SqlCommand.CommandTimeout, which counts seconds, on the commands this class
  ''' builds.
  ''' </summary>
  Public Const SQLTIMEOUT As Integer = 30000
  ''' <summary>
  ''' Name of the extra bit column in #Source and in the merge DataTable; the MERGE updates a
  ''' matched row only when this column is 1, so unchanged records uploaded by Sync are matched but
  ''' left as they are.
  ''' </summary>
  Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"
#End Region

#Region "Structures"
  ''' <summary>
  ''' Tally of the actions reported by the MERGE OUTPUT rows, filled in by ProcessMerge.
  ''' </summary>
  Public Structure Changes
    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer
    ''' <summary>
    ''' Total is computed once here, so New(2, 1, 0) gives Total 3, and a later change to a field
    ''' does not update Total.
    ''' </summary>
    Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
      Total = intInserted + intUpdated + intDeleted
      Inserted = intInserted
      Updated = intUpdated
      Deleted = intDeleted
    End Sub
  End Structure

  ''' <summary>
  ''' Resolves column positions by name once per reader, so the ordinal-based constructor can read
  ''' result sets whose columns are in a different order or are only a subset.
  ''' </summary>
  Public NotInheritable Class Ordinals

#Region "Properties"
    Public FieldSpotlessLogID As Integer
    Public FieldTimestamp As Integer
    Public FieldRequestXml As Integer
    Public FieldSpotlessOrderID As Integer
    Public FieldSpotlessOrderDate As Integer
    Public FieldSpotlessDeliveryDate As Integer
    Public FieldOrderSite As Integer
    Public FieldOrderID As Integer
    Public FieldError As Integer
    Public FieldReported As Integer

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Reader names are lowered before comparison but the prefix is not, so a prefix must be passed
    ''' in lowercase; prefix "log_" looks for "log_spotlesslogid" and so on.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
      Dim lstNames As New List(Of String)
      ' If a result set repeats a name, IndexOf returns the first position that matches.
      For intID As Integer = 0 To drReader.FieldCount - 1
        lstNames.Add(drReader.GetName(intID).ToLower)
      Next intID

      ' IndexOf gives -1 for a missing column, and the reader constructor then leaves that field
      ' at its default.
      FieldSpotlessLogID = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "spotlesslogid"))
      FieldTimestamp = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "timestamp"))
      FieldRequestXml = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "requestxml"))
      FieldSpotlessOrderID = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "spotlessorderid"))
      FieldSpotlessOrderDate = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "spotlessorderdate"))
      FieldSpotlessDeliveryDate = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "spotlessdeliverydate"))
      FieldOrderSite = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "ordersite"))
      FieldOrderID = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "orderid"))
      FieldError = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "error"))
      FieldReported = lstNames.IndexOf((If(strFieldPrefix, String.Empty) & "reported"))

    End Sub

#End Region

  End Class

#End Region

#Region "Escaped Fields"
  ''' <summary>
  ''' Bracketed column names in the same order as the SELECT list and the reader positions 0 to 9.
  ''' </summary>
  Public Shared ReadOnly EscapedSelectFields As String() = New String() {
      "[SpotlessLogID]", "[Timestamp]", "[RequestXml]", "[SpotlessOrderID]", "[SpotlessOrderDate]", "[SpotlessDeliveryDate]",
      "[OrderSite]", "[OrderID]", "[Error]", "[Reported]"
    }
#End Region

#Region "Field Lengths"
  ''' <summary>
  ''' Entries line up by position with EscapedSelectFields; Nothing marks a column with no length
  ''' value.
  ''' </summary>
  Public Shared ReadOnly FieldLengths As Nullable(Of Integer)() = {
      Nothing, 3, Nothing, 20, 0, 0,
      20, Nothing, Nothing, Nothing
    }
  ''' <summary>
  ''' Also aligned by position with EscapedSelectFields, and every entry is Nothing.
  ''' </summary>
  Public Shared ReadOnly FieldPrecisions As Nullable(Of Integer)() = {
      Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
      Nothing, Nothing, Nothing, Nothing
    }

  ''' <summary>
  ''' Named copies of the FieldLengths entries that are not Nothing, taken from the same positions.
  ''' </summary>
  Public Shared ReadOnly FieldLength_Timestamp As Integer = 3
  Public Shared ReadOnly FieldLength_SpotlessOrderID As Integer = 20
  Public Shared ReadOnly FieldLength_SpotlessOrderDate As Integer = 0
  Public Shared ReadOnly FieldLength_SpotlessDeliveryDate As Integer = 0
  Public Shared ReadOnly FieldLength_OrderSite As Integer = 20
#End Region

#Region "Properties"
  Private m_intSpotlessLogID As Integer
  ''' <summary>
  ''' The key setter raises PropertyChanged but leaves m_blnIsDirty alone, so assigning a key by
  ''' itself does not make Save issue an UPDATE; the insert and merge paths use this setter to write
  ''' back generated keys.
  ''' </summary>
  Public Property SpotlessLogID As Integer
    Get
      Return m_intSpotlessLogID
    End Get
    Set(value As Integer)
      ' Object.Equals boxes both sides and compares by value, so setting the same number again
      ' raises no event.
      If Not Object.Equals(m_intSpotlessLogID, value) Then
        m_intSpotlessLogID = value
        RaisePropertyChanged("SpotlessLogID")
      End If
    End Set
  End Property

  Private m_dTimestamp As Date
  Public Property [Timestamp] As Date
    Get
      Return m_dTimestamp
    End Get
    Set(value As Date)
      If Not Object.Equals(m_dTimestamp, value) Then
        m_dTimestamp = value

        ' Setting the dirty flag makes the instance Save run an UPDATE and the list Save include
        ' this record in the merge upload.
        m_blnIsDirty = True
        RaisePropertyChanged("Timestamp")
      End If
    End Set
  End Property

  Private m_strRequestXml As String
  Public Property RequestXml As String
    Get
      Return m_strRequestXml
    End Get
    Set(value As String)
      ' Strings compare by value, and Nothing is not equal to an empty string, so changing Nothing
      ' to "" marks the record dirty.
      If Not Object.Equals(m_strRequestXml, value) Then
        m_strRequestXml = value

        m_blnIsDirty = True
        RaisePropertyChanged("RequestXml")
      End If
    End Set
  End Property

  Private m_strSpotlessOrderID As String
  Public Property SpotlessOrderID As String
    Get
      Return m_strSpotlessOrderID
    End Get
    Set(value As String)
      If Not Object.Equals(m_strSpotlessOrderID, value) Then
        m_strSpotlessOrderID = value

        m_blnIsDirty = True
        RaisePropertyChanged("SpotlessOrderID")
      End If
    End Set
  End Property

  Private m_dSpotlessOrderDate As Date
  Public Property SpotlessOrderDate As Date
    Get
      Return m_dSpotlessOrderDate
    End Get
    Set(value As Date)
      If Not Object.Equals(m_dSpotlessOrderDate, value) Then
        m_dSpotlessOrderDate = value

        m_blnIsDirty = True
        RaisePropertyChanged("SpotlessOrderDate")
      End If
    End Set
  End Property

  Private m_dSpotlessDeliveryDate As Date
  Public Property SpotlessDeliveryDate As Date
    Get
      Return m_dSpotlessDeliveryDate
    End Get
    Set(value As Date)
      If Not Object.Equals(m_dSpotlessDeliveryDate, value) Then
        m_dSpotlessDeliveryDate = value

        m_blnIsDirty = True
        RaisePropertyChanged("SpotlessDeliveryDate")
      End If
    End Set
  End Property

  Private m_strOrderSite As String
  Public Property OrderSite As String
    Get
      Return m_strOrderSite
    End Get
    Set(value As String)
      If Not Object.Equals(m_strOrderSite, value) Then
        m_strOrderSite = value

        m_blnIsDirty = True
        RaisePropertyChanged("OrderSite")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Nothing here is written as DBNull by the parameter and merge-row setters.
  ''' </summary>
  Private m_intOrderID As Nullable(Of Integer)
  Public Property OrderID As Nullable(Of Integer)
    Get
      Return m_intOrderID
    End Get
    Set(value As Nullable(Of Integer))
      ' A Nullable without a value boxes to Nothing, and Object.Equals(Nothing, Nothing) is True,
      ' so Nothing to Nothing counts as no change.
      If Not Object.Equals(m_intOrderID, value) Then
        m_intOrderID = value

        m_blnIsDirty = True
        RaisePropertyChanged("OrderID")
      End If
    End Set
  End Property

  Private m_strError As String
  Public Property [Error] As String
    Get
      Return m_strError
    End Get
    Set(value As String)
      If Not Object.Equals(m_strError, value) Then
        m_strError = value

        m_blnIsDirty = True
        RaisePropertyChanged("Error")
      End If
    End Set
  End Property

  Private m_blnReported As Boolean
  ''' <summary>
  ''' LoadAllUnreported selects rows where this column is 0.
  ''' </summary>
  Public Property Reported As Boolean
    Get
      Return m_blnReported
    End Get
    Set(value As Boolean)
      If Not Object.Equals(m_blnReported, value) Then
        m_blnReported = value

        m_blnIsDirty = True
        RaisePropertyChanged("Reported")
      End If
    End Set
  End Property


  ' Internal fields for the state of the object 
  Private m_blnIsNew As Boolean
  Private m_blnIsDirty As Boolean

#End Region

#Region "Constructors"
  ''' <summary>
  ''' Marks the instance as unsaved, so Save inserts it and Delete does nothing.
  ''' </summary>
  Public Sub New()
    m_blnIsNew = True
  End Sub

  ''' <summary>
  ''' Reads positions 0 to 9 in the fixed order that CreateSelect produces. Only OrderSite, OrderID
  ''' and Error are checked for DBNull; the other columns are converted directly. Both flags stay
  ''' False, so a loaded record is neither new nor dirty.
  ''' </summary>
  Protected Sub New(drReader As SqlDataReader)
    m_intSpotlessLogID = CInt(drReader(0))
    m_dTimestamp = CDate(drReader(1))
    m_strRequestXml = CStr(drReader(2))
    m_strSpotlessOrderID = CStr(drReader(3))
    m_dSpotlessOrderDate = CDate(drReader(4))
    m_dSpotlessDeliveryDate = CDate(drReader(5))
    m_strOrderSite = CStr(If(drReader.IsDBNull(6), Nothing, drReader(6)))
    ' CType to Integer? gives both branches of If a nullable type; without it the Nothing branch
    ' would be typed Integer and become 0 instead of no value.
    m_intOrderID = If(drReader.IsDBNull(7), Nothing, CType(CInt(drReader(7)), Integer?))
    m_strError = CStr(If(drReader.IsDBNull(8), Nothing, drReader(8)))
    m_blnReported = CBool(drReader(9))

  End Sub

  ''' <summary>
  ''' Each field is read only when its ordinal is not -1, so columns missing from the result set
  ''' keep their defaults. Null handling matches the positional constructor. The record is treated
  ''' as existing, not new.
  ''' </summary>
  Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
    If oOrdinals.FieldSpotlessLogID > -1 Then
      m_intSpotlessLogID = CInt(drReader(oOrdinals.FieldSpotlessLogID))
    End If
    If oOrdinals.FieldTimestamp > -1 Then
      m_dTimestamp = CDate(drReader(oOrdinals.FieldTimestamp))
    End If
    If oOrdinals.FieldRequestXml > -1 Then
      m_strRequestXml = CStr(drReader(oOrdinals.FieldRequestXml))
    End If
    If oOrdinals.FieldSpotlessOrderID > -1 Then
      m_strSpotlessOrderID = CStr(drReader(oOrdinals.FieldSpotlessOrderID))
    End If
    If oOrdinals.FieldSpotlessOrderDate > -1 Then
      m_dSpotlessOrderDate = CDate(drReader(oOrdinals.FieldSpotlessOrderDate))
    End If
    If oOrdinals.FieldSpotlessDeliveryDate > -1 Then
      m_dSpotlessDeliveryDate = CDate(drReader(oOrdinals.FieldSpotlessDeliveryDate))
    End If
    If oOrdinals.FieldOrderSite > -1 Then
      m_strOrderSite = CStr(If(drReader.IsDBNull(oOrdinals.FieldOrderSite), Nothing, drReader(oOrdinals.FieldOrderSite)))
    End If
    If oOrdinals.FieldOrderID > -1 Then
      m_intOrderID = If(drReader.IsDBNull(oOrdinals.FieldOrderID), Nothing, CType(CInt(drReader(oOrdinals.FieldOrderID)), Integer?))
    End If
    If oOrdinals.FieldError > -1 Then
      m_strError = CStr(If(drReader.IsDBNull(oOrdinals.FieldError), Nothing, drReader(oOrdinals.FieldError)))
    End If
    If oOrdinals.FieldReported > -1 Then
      m_blnReported = CBool(drReader(oOrdinals.FieldReported))
    End If

  End Sub

#End Region

#Region "Raise Property Changed"
  ''' <summary>
  ''' Handlers run synchronously on the thread that set the property.
  ''' </summary>
  Protected Sub RaisePropertyChanged(strPropertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
  End Sub
#End Region

#Region "Parameter Methods"

  ''' <summary>
  ''' Parameter indexes follow the order in which CreateInsert adds them, so the two methods must
  ''' change together. Only OrderSite, OrderID and Error are converted from Nothing to DBNull.
  ''' </summary>
  Protected Sub SetParamsInsert(scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_dTimestamp
    scCommand.Parameters(1).Value = m_strRequestXml
    scCommand.Parameters(2).Value = m_strSpotlessOrderID
    scCommand.Parameters(3).Value = m_dSpotlessOrderDate
    scCommand.Parameters(4).Value = m_dSpotlessDeliveryDate
    ' CObj makes If coalesce as Object, so a Nothing string becomes DBNull.Value.
    scCommand.Parameters(5).Value = If(CObj(m_strOrderSite), DBNull.Value)
    ' Both branches are cast to Object so that a missing value can yield DBNull.Value and a
    ' present value yields the boxed integer.
    scCommand.Parameters(6).Value = If(m_intOrderID.HasValue, CObj(m_intOrderID.Value), DBNull.Value)
    scCommand.Parameters(7).Value = If(CObj(m_strError), DBNull.Value)
    scCommand.Parameters(8).Value = m_blnReported
  End Sub

  ''' <summary>
  ''' Index 0 is the key used in the WHERE clause, matching the first parameter in CreateUpdate, so
  ''' every other value sits one position later than in SetParamsInsert.
  ''' </summary>
  Protected Sub SetParamsUpdate(scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_intSpotlessLogID
    scCommand.Parameters(1).Value = m_dTimestamp
    scCommand.Parameters(2).Value = m_strRequestXml
    scCommand.Parameters(3).Value = m_strSpotlessOrderID
    scCommand.Parameters(4).Value = m_dSpotlessOrderDate
    scCommand.Parameters(5).Value = m_dSpotlessDeliveryDate
    scCommand.Parameters(6).Value = If(CObj(m_strOrderSite), DBNull.Value)
    scCommand.Parameters(7).Value = If(m_intOrderID.HasValue, CObj(m_intOrderID.Value), DBNull.Value)
    scCommand.Parameters(8).Value = If(CObj(m_strError), DBNull.Value)
    scCommand.Parameters(9).Value = m_blnReported
  End Sub

  ''' <summary>
  ''' The only parameter of CreateDelete is the key.
  ''' </summary>
  Protected Sub SetParamsDelete(scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_intSpotlessLogID
  End Sub

  ''' <summary>
  ''' Positions follow the column order in CreateBulkMergeTable: 0 to 9 are data and 10 is the
  ''' modified flag. __RecordIndex__ is not set here because the IDENTITY column in #Source fills it
  ''' on the server.
  ''' </summary>
  Protected Sub SetRowMerge(drRow As DataRow)
    ' A new record uploads its default key 0; the MERGE inserts it when no target row has key 0.
    drRow(0) = m_intSpotlessLogID
    drRow(1) = m_dTimestamp
    drRow(2) = m_strRequestXml
    drRow(3) = m_strSpotlessOrderID
    drRow(4) = m_dSpotlessOrderDate
    drRow(5) = m_dSpotlessDeliveryDate
    drRow(6) = If(CObj(m_strOrderSite), DBNull.Value)
    drRow(7) = If(m_intOrderID.HasValue, CObj(m_intOrderID.Value), DBNull.Value)
    drRow(8) = If(CObj(m_strError), DBNull.Value)
    drRow(9) = m_blnReported
    ' The flag only gates the WHEN MATCHED update, so a new record whose flag is False is still
    ' inserted when it does not match.
    drRow(10) = m_blnIsDirty
  End Sub

  ''' <summary>
  ''' Only the key is needed, matching the single column of CreateBulkDeleteTable.
  ''' </summary>
  Protected Sub SetRowDelete(drRow As DataRow)
    drRow(0) = m_intSpotlessLogID
  End Sub

#End Region

#Region "Load Methods"

  ''' <summary>
  ''' Returns Nothing when no row has this key.
  ''' </summary>
  Public Shared Function LoadByID(intSpotlessLogID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsSpotlessLog
    ' The key value goes in as a parameter, and the WHERE text is fixed.
    Using cmd As SqlCommand = CreateSelect({"[SpotlessLogID] = @SpotlessLogID"},
                                              {CreateParam("@SpotlessLogID", SqlDbType.Int, intSpotlessLogID)},
                                              Nothing, scConnection, stTransaction)
      Return LoadFromCommand(cmd)
    End Using
  End Function

  Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsSpotlessLog)
    Using cmd As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromCommandList(cmd)
    End Using
  End Function

  ''' <summary>
  ''' Selects rows whose Reported bit is 0, i.e. False.
  ''' </summary>
  Public Shared Function LoadAllUnreported(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsSpotlessLog)
    Using cmd As SqlCommand = CreateSelect({"[Reported] = 0"}, Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromCommandList(cmd)
    End Using
  End Function

  ''' <summary>
  ''' Counts every row, since no WHERE clause is passed.
  ''' </summary>
  Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
    Using cmd As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return CInt(LoadFromScalar(cmd))
    End Using
  End Function

#End Region

#Region "Save Methods"

  ''' <summary>
  ''' New records are inserted, existing dirty ones are updated, and clean existing ones cause no
  ''' database call. The flags are cleared only after the command returns, so an exception leaves
  ''' them set and the call can be retried.
  ''' </summary>
  Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

    If m_blnIsNew Then
      Using cmd As SqlCommand = CreateInsert(scConnection, stTransaction)

        SetParamsInsert(cmd)
        ' The insert batch ends with SELECT * FROM @Output, so the reader returns one row holding
        ' the generated key.
        Using dr As SqlDataReader = cmd.ExecuteReader
          Try
            ' If no row comes back the key keeps its previous value, but the record is still
            ' marked as saved.
            If dr.Read Then
              ' Get the primary key to assign in the object
              SpotlessLogID = CInt(dr(0))
            End If
          Finally
            dr.Close()
          End Try
        End Using

        m_blnIsNew = False
        m_blnIsDirty = False

      End Using

    ElseIf m_blnIsDirty Then 'ELSE EXISTING RECORD

      Using cmd As SqlCommand = CreateUpdate(scConnection, stTransaction)

        SetParamsUpdate(cmd)
        cmd.ExecuteNonQuery()

        m_blnIsNew = False
        m_blnIsDirty = False

      End Using

    End If

  End Sub

  ''' <summary>
  ''' Uploads only records that are new or dirty and runs the merge with delete off, so rows missing
  ''' from the list are kept. An empty selection still creates #Source and runs the MERGE, returning
  ''' zero counts.
  ''' </summary>
  Public Shared Function Save(lstRecords As List(Of DbSmsSpotlessLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
    Dim dsChanges As New LinkedList(Of DbSmsSpotlessLog)
    For Each oRecord As DbSmsSpotlessLog In lstRecords
      ' Private fields of other instances are accessible here because the code is inside the same
      ' class.
      If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
        dsChanges.AddLast(oRecord)
      End If
    Next oRecord
    ' The array order sets __RecordIndex__, so returned indexes refer to positions in this
    ' filtered array; with a list [A clean, B new] the array is [B] and B gets index 0.
    Return BulkMerge(dsChanges.ToArray, True, True, False,
                    scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Uploads every record with delete on, so any table row whose key is not in the list is deleted;
  ''' an empty list deletes every row. Clean records match and are left unchanged, so they do not
  ''' appear in the counts.
  ''' </summary>
  Public Shared Function Sync(lstRecords As List(Of DbSmsSpotlessLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
    Return BulkMerge(lstRecords.ToArray, True, True, True,
                    scConnection, stTransaction)
  End Function

#End Region

#Region "Delete Methods"

  ''' <summary>
  ''' Runs only for records that came from the database; the flags are not changed afterwards.
  ''' </summary>
  Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

    If Not m_blnIsNew Then
      Using cmd As SqlCommand = CreateDelete(scConnection, stTransaction)

        SetParamsDelete(cmd)
        cmd.ExecuteNonQuery()

      End Using
    End If

  End Sub

  ''' <summary>
  ''' Uploads the key of every listed record, including new ones, and returns the number of rows
  ''' removed.
  ''' </summary>
  Public Shared Function Delete(lstRecords As List(Of DbSmsSpotlessLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
    Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
  End Function

#End Region

#Region "Internal Bulk Copy Command"

  ''' <summary>
  ''' Creates #Source, bulk-copies the records into it, runs the MERGE and reads its OUTPUT rows,
  ''' then clears the flags of every record passed. The drop must run before the rethrow, and the
  ''' flags are cleared only once the merge has succeeded.
  ''' </summary>
  Protected Shared Function BulkMerge(atRecords() As DbSmsSpotlessLog, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean,
                                      scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
    Dim oChanges As Changes
    ' Use build in error messages
    Dim ex As Exception = Nothing

    ' Create the temporary source table
    CreateMergeSourceTempTable(scConnection, stTransaction)

    ' The Try begins after the CREATE, so a failed CREATE propagates directly with no table to
    ' drop.
    Try
      ' Upload the records
      UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

      ' Perform the merge
      Using cmdMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

        ' Process the merged records
        oChanges = ProcessMerge(atRecords, cmdMerge, scConnection, stTransaction)

      End Using

    Catch oEx As Exception
      ' The exception is held rather than rethrown here so that the Finally block can test it.
      ex = oEx

    Finally
      ' Destroy the source temp table if not an explicit transaction or if the bulk copy succeeded
      If (ex Is Nothing) OrElse (stTransaction Is Nothing) Then
        ' When an error occurs inside an explicit transaction, the drop is skipped so that a
        ' failing DROP cannot replace the original exception; rolling back that transaction also
        ' removes #Source, because the CREATE ran inside it.
        DropSourceTempTable(scConnection, stTransaction)
      End If

    End Try

    ' Throw any errors up the line
    If ex IsNot Nothing Then
      ' Rethrown only after the cleanup decision has been made.
      Throw ex
    End If

    ' Every record passed in is marked as saved, including records the MERGE did not touch.
    For Each oRecord As DbSmsSpotlessLog In atRecords
      oRecord.m_blnIsNew = False
      oRecord.m_blnIsDirty = False
    Next oRecord

    Return oChanges

  End Function

  ''' <summary>
  ''' Same sequence as BulkMerge, using a single-column #Source of keys and a joined DELETE in place
  ''' of MERGE.
  ''' </summary>
  Protected Shared Function BulkDelete(atRecords() As DbSmsSpotlessLog,
                                       scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
    ' Use build in error messages
    Dim ex As Exception = Nothing

    ' Create the temporary source table
    CreateDeleteSourceTempTable(scConnection, stTransaction)

    Try

      ' Load the records into a junk table of primary keys
      Using dtDelete As DataTable = CreateBulkDeleteTable()

        ' Add all the data from the passed records
        For Each oRecord As DbSmsSpotlessLog In atRecords
          Dim drRow As DataRow
          drRow = dtDelete.NewRow
          oRecord.SetRowDelete(drRow)
          dtDelete.Rows.Add(drRow)
        Next oRecord

        ' Upload the records
        Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          ' A local temp table is visible here because the bulk copy uses the same connection, and
          ' the same transaction, as the CREATE.
          oBulkCopy.DestinationTableName = "#Source"
          ' Explicit column mapping is required
          For Each oColumn As DataColumn In dtDelete.Columns
            ' Maps source and destination columns by name rather than by position.
            oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
          Next oColumn

          ' Every row has to be uploaded before CreateBulkDelete runs, because the DELETE joins
          ' against #Source.
          oBulkCopy.WriteToServer(dtDelete)
        End Using

      End Using

      ' Perform the delete
      Using cmdDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

        ' Execute the delete
        Return cmdDelete.ExecuteNonQuery

      End Using

    Catch oEx As Exception
      ' The Return inside Try still runs the Finally block, so #Source is dropped on success as
      ' well.
      ex = oEx

    Finally
      ' Destroy the source temp table if not an explicit transaction or if the bulk copy succeeded
      If (ex Is Nothing) OrElse (stTransaction Is Nothing) Then
        DropSourceTempTable(scConnection, stTransaction)
      End If

    End Try

    ' Throw any errors up the line
    If ex IsNot Nothing Then
      Throw ex
    End If

  End Function

  ''' <summary>
  ''' Each OUTPUT row holds the key from INSERTED in column 0, the $action text in column 1 and the
  ''' source __RecordIndex__ in column 2; all three come from CreateBulkMerge.
  ''' </summary>
  Protected Shared Function ProcessMerge(atRecords As DbSmsSpotlessLog(), scMerge As SqlCommand,
                                         scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
    Dim intTotalInsert As Integer
    Dim intTotalUpdate As Integer
    Dim intTotalDelete As Integer

    ' Execute the statement and get the results
    Using dr As SqlDataReader = scMerge.ExecuteReader
      ' Retrieve the results
      Try
        Do While dr.Read
          ' Retrieve the original index of the record
          ' Change detection removes objects from the list - need to have the original index from the full list
          ' This index into the list will always be the same since the list is never modified
          If Not dr.IsDBNull(2) Then
            atRecords(CInt(dr(2))).SpotlessLogID = CInt(dr(0))
          End If
          ' Determine the action that was taken
          Select Case CStr(dr(1)).ToLower
            Case "insert"
              intTotalInsert += 1
            Case "update"
              intTotalUpdate += 1
            Case "delete"
              intTotalDelete += 1
          End Select

        Loop
      Finally
        dr.Close()
      End Try
    End Using

    ' Return the results
    Return New Changes(intTotalInsert, intTotalUpdate, intTotalDelete)
  End Function

  ''' <summary>
  ''' Builds one DataTable row per record in array order and bulk-copies the rows into #Source,
  ''' where IDENTITY(0, 1) numbers them 0, 1, 2 and so on in upload order.
  ''' </summary>
  Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsSpotlessLog, scConnection As SqlConnection, stTransaction As SqlTransaction)
    ' Load the records into a datatable
    ' Key on the index of the record in the original array to update the postback values
    Using dtMerge As DataTable = CreateBulkMergeTable()
      For Each oRecord As DbSmsSpotlessLog In atRecords
        Dim drRow As DataRow
        drRow = dtMerge.NewRow
        oRecord.SetRowMerge(drRow)
        dtMerge.Rows.Add(drRow)
      Next oRecord
      ' Create the bulk copy object and pass it the DataTable
      Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        oBulkCopy.DestinationTableName = "#Source"
        ' Explicit column mapping is required
        For Each oColumn As DataColumn In dtMerge.Columns
          ' Name mapping is needed because #Source has __RecordIndex__ between Reported and the
          ' modified flag, so matching by position would put the flag into the identity column.
          oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
        Next oColumn

        oBulkCopy.WriteToServer(dtMerge)
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' String columns are NVARCHAR(MAX), so the upload does not truncate. __RecordIndex__ starts at 0
  ''' to match array positions. The modified flag is NOT NULL, which is why SetRowMerge always fills
  ''' column 10.
  ''' </summary>
  Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
    Dim strSQL As String
    strSQL = "CREATE TABLE [#Source] ([SpotlessLogID] INT, [Timestamp] DATETIME2(7), [RequestXml] NVARCHAR(MAX), [SpotlessOrderID] NVARCHAR(MAX), [SpotlessOrderDate] DATETIME2(7), [SpotlessDeliveryDate] DATETIME2(7), [OrderSite] NVARCHAR(MAX), [OrderID] INT, [Error] NVARCHAR(MAX), [Reported] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"

    Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
      cmd.CommandTimeout = SQLTIMEOUT

      cmd.ExecuteNonQuery()

    End Using
  End Sub
  ''' <summary>
  ''' Holds only the keys to delete, and shares the name #Source with the merge table.
  ''' </summary>
  Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
    Dim strSQL As String
    strSQL = "CREATE TABLE [#Source] ([SpotlessLogID] INT)"

    Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
      cmd.CommandTimeout = SQLTIMEOUT

      cmd.ExecuteNonQuery()

    End Using
  End Sub
  ''' <summary>
  ''' Both bulk paths use this single DROP because both name the table #Source, so only one bulk
  ''' operation can have #Source open on a connection at a time.
  ''' </summary>
  Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

    Const strSQL As String = "DROP TABLE [#Source]"

    Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
      cmd.CommandTimeout = SQLTIMEOUT

      cmd.ExecuteNonQuery()

    End Using
  End Sub

  ''' <summary>
  ''' Column names must equal the #Source names for the bulk-copy mapping, and the column order must
  ''' match the positions written by SetRowMerge.
  ''' </summary>
  Protected Shared Function CreateBulkMergeTable() As DataTable
    Dim dtMerge As New DataTable("SpotlessLog")
    With dtMerge.Columns
      .Add("SpotlessLogID", GetType(Integer))
      .Add("Timestamp", GetType(Date))
      .Add("RequestXml", GetType(String))
      .Add("SpotlessOrderID", GetType(String))
      .Add("SpotlessOrderDate", GetType(Date))
      .Add("SpotlessDeliveryDate", GetType(Date))
      .Add("OrderSite", GetType(String))
      .Add("OrderID", GetType(Integer))
      .Add("Error", GetType(String))
      .Add("Reported", GetType(Boolean))
      .Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
    End With
    Return dtMerge
  End Function
  ''' <summary>
  ''' Its single column name must match the key column of the delete #Source.
  ''' </summary>
  Protected Shared Function CreateBulkDeleteTable() As DataTable
    Dim dtMerge As New DataTable("SpotlessLog")
    With dtMerge.Columns
      .Add("SpotlessLogID", GetType(Integer))
    End With
    Return dtMerge
  End Function
#End Region

#Region "Load Helper Methods"

  ''' <summary>
  ''' Returns the first column of the first row, as ExecuteScalar does.
  ''' </summary>
  Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
    Return scCommand.ExecuteScalar
  End Function

  ''' <summary>
  ''' Reads at most one row; any further rows are ignored, and the result is Nothing when no row is
  ''' returned.
  ''' </summary>
  Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsSpotlessLog
    Dim oRecord As DbSmsSpotlessLog = Nothing
    Using dr As SqlDataReader = scCommand.ExecuteReader
      Try
        If dr.Read Then
          oRecord = New DbSmsSpotlessLog(dr)
        End If
      Finally
        dr.Close()
      End Try
    End Using
    Return oRecord
  End Function

  ''' <summary>
  ''' Builds one object per row with the positional constructor, so the command must select the
  ''' CreateSelect column order.
  ''' </summary>
  Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsSpotlessLog)
    Dim lstOutput As New List(Of DbSmsSpotlessLog)
    Using dr As SqlDataReader = scCommand.ExecuteReader
      Try
        Do While dr.Read
          ' Create and Load the object
          lstOutput.Add(New DbSmsSpotlessLog(dr))
        Loop
      Finally
        dr.Close()
      End Try
    End Using
    Return lstOutput
  End Function

#End Region

#Region "Create Methods"

  ''' <summary>
  ''' Widens only non-Unicode types; for example Char becomes NChar, and every other type passes
  ''' through unchanged.
  ''' </summary>
  Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
    ' SQL Server is dumb - Widen the datatype. (Text and NText are the only widening types)
    Select Case sdtType
      Case SqlDbType.Char
        sdtType = SqlDbType.NChar
      Case SqlDbType.VarChar
        sdtType = SqlDbType.NVarChar
      Case SqlDbType.Text
        sdtType = SqlDbType.NText
    End Select
    Return New SqlParameter(strName, sdtType) With {.Value = objValue}
  End Function

  ''' <summary>
  ''' Each WHERE string is wrapped in parentheses and joined with AND, so {"a", "b"} gives WHERE (a)
  ''' AND (b). Clauses are inserted as raw SQL, so values must come in through aspParams.
  ''' </summary>
  Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Dim strSQL As String = "SELECT COUNT(*)" & vbCrLf & _
                           "FROM [SpotlessLog]"
    ' WHERE
    If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then
      strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
    End If

    Dim cmd As New SqlCommand(strSQL, scConnection, stTransaction)
    cmd.CommandTimeout = SQLTIMEOUT

    If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then
      cmd.Parameters.AddRange(aspParams)
    End If

    Return cmd
  End Function

  Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' A negative limit omits TOP, while 0 gives TOP (0), which returns no rows.
  ''' </summary>
  Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Dim strSQL As String
    If intLimit < 0 Then
      strSQL = "SELECT "
    Else
      strSQL = "SELECT TOP (" & intLimit & ") "
    End If
    ' This column order is the one the positional reader constructor reads as positions 0 to 9.
    strSQL = strSQL & "[SpotlessLogID], [Timestamp], [RequestXml], [SpotlessOrderID], [SpotlessOrderDate], [SpotlessDeliveryDate], [OrderSite], [OrderID], [Error], [Reported]" & vbCrLf & _
                      "FROM [SpotlessLog]"
    ' WHERE
    If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then
      strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
    End If

    ' SORT BY
    If (astrSort IsNot Nothing) AndAlso (astrSort.Length > 0) Then
      ' Sort strings are inserted as raw SQL, joined by commas.
      strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
    End If

    Dim cmd As New SqlCommand(strSQL, scConnection, stTransaction)
    cmd.CommandTimeout = SQLTIMEOUT

    If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then
      cmd.Parameters.AddRange(aspParams)
    End If

    Return cmd
  End Function

  ''' <summary>
  ''' OUTPUT INTO a table variable followed by SELECT returns the new key as a result set, which
  ''' Save reads with ExecuteReader.
  ''' </summary>
  Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Dim strSql As String = "DECLARE @Output TABLE([SpotlessLogID] INT);" & vbCrLf & _
                           "INSERT INTO [SpotlessLog] ([Timestamp], [RequestXml], [SpotlessOrderID], [SpotlessOrderDate], [SpotlessDeliveryDate], [OrderSite], [OrderID], [Error], [Reported])" & vbCrLf & _
                           "OUTPUT INSERTED.[SpotlessLogID] INTO @Output" & vbCrLf & _
                           "VALUES (@Timestamp, @RequestXml, @SpotlessOrderID, @SpotlessOrderDate, @SpotlessDeliveryDate, @OrderSite, @OrderID, @Error, @Reported);" & vbCrLf & _
                           "SELECT * FROM @Output"

    Dim cmd As New SqlCommand(strSql, scConnection, stTransaction)
    cmd.CommandTimeout = SQLTIMEOUT
    With cmd.Parameters
      .Add("@Timestamp", SqlDbType.DateTime2)
      .Add("@RequestXml", SqlDbType.NVarChar)
      .Add("@SpotlessOrderID", SqlDbType.NVarChar)
      .Add("@SpotlessOrderDate", SqlDbType.DateTime2)
      .Add("@SpotlessDeliveryDate", SqlDbType.DateTime2)
      .Add("@OrderSite", SqlDbType.NVarChar)
      .Add("@OrderID", SqlDbType.Int)
      .Add("@Error", SqlDbType.NVarChar)
      .Add("@Reported", SqlDbType.Bit)
    End With
    Return cmd
  End Function

  ''' <summary>
  ''' The key parameter comes first, which is why SetParamsUpdate writes it at index 0.
  ''' </summary>
  Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Dim strSql As String = "UPDATE [SpotlessLog]" & vbCrLf & _
                           "SET [Timestamp] = @Timestamp, [RequestXml] = @RequestXml, [SpotlessOrderID] = @SpotlessOrderID, [SpotlessOrderDate] = @SpotlessOrderDate, [SpotlessDeliveryDate] = @SpotlessDeliveryDate, [OrderSite] = @OrderSite, [OrderID] = @OrderID, [Error] = @Error, [Reported] = @Reported" & vbCrLf & _
                           "WHERE ([SpotlessLogID] = @SpotlessLogID)"

    Dim cmd As New SqlCommand(strSql, scConnection, stTransaction)
    cmd.CommandTimeout = SQLTIMEOUT
    With cmd.Parameters
      .Add("@SpotlessLogID", SqlDbType.Int)
      .Add("@Timestamp", SqlDbType.DateTime2)
      .Add("@RequestXml", SqlDbType.NVarChar)
      .Add("@SpotlessOrderID", SqlDbType.NVarChar)
      .Add("@SpotlessOrderDate", SqlDbType.DateTime2)
      .Add("@SpotlessDeliveryDate", SqlDbType.DateTime2)
      .Add("@OrderSite", SqlDbType.NVarChar)
      .Add("@OrderID", SqlDbType.Int)
      .Add("@Error", SqlDbType.NVarChar)
      .Add("@Reported", SqlDbType.Bit)
    End With
    Return cmd
  End Function

  ''' <summary>
  ''' Deletes by key, which SetParamsDelete supplies at index 0.
  ''' </summary>
  Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Dim strSql As String = "DELETE FROM [SpotlessLog]" & vbCrLf & _
                           "WHERE [SpotlessLogID] = @SpotlessLogID"


    Dim cmd As New SqlCommand(strSql, scConnection, stTransaction)
    cmd.CommandTimeout = SQLTIMEOUT
    With cmd.Parameters
      .Add("@SpotlessLogID", SqlDbType.Int)
    End With
    Return cmd
  End Function

  Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean,
                                            astrPartitionFields() As String,
                                            scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    ' The ON clause also treats NULL keys on both sides as a match; otherwise rows match by equal
    ' keys.
    Dim strSql As String

    ' The OUTPUT clause is only allowed directly on the MERGE statement, not on any of the actions within the statement
    strSql = "DECLARE @Output TABLE([SpotlessLogID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
             "MERGE INTO [SpotlessLog] AS d" & vbCrLf & _
             "USING [#Source] AS s" & vbCrLf & _
             "ON (((d.[SpotlessLogID] IS NOT NULL AND s.[SpotlessLogID] IS NOT NULL AND d.[SpotlessLogID] = s.[SpotlessLogID]) OR (d.[SpotlessLogID] IS NULL AND s.[SpotlessLogID] IS NULL)))" & vbCrLf

    ' If there are partition fields additional limits in the ON clause can be used here
    If (astrPartitionFields IsNot Nothing) AndAlso astrPartitionFields.Length > 0 Then
      ' Partition equalities narrow the match; BulkMerge and BulkMergeAsync both pass Nothing, so
      ' this branch is not reached from them.
      strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbCrLf
    End If
    'Insert
    If blnInsert Then
      ' Source rows with no matching key are inserted, and the table assigns the key.
      strSql &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
      strSql &= "    THEN INSERT ([Timestamp], [RequestXml], [SpotlessOrderID], [SpotlessOrderDate], [SpotlessDeliveryDate], [OrderSite], [OrderID], [Error], [Reported])" & vbCrLf
      strSql &= "    VALUES (s.[Timestamp], s.[RequestXml], s.[SpotlessOrderID], s.[SpotlessOrderDate], s.[SpotlessDeliveryDate], s.[OrderSite], s.[OrderID], s.[Error], s.[Reported])" & vbCrLf
    End If
    'Delete
    If blnDelete Then
      If (astrPartitionFields IsNot Nothing) AndAlso astrPartitionFields.Length > 0 Then
        ' Restricts deletion to the partition by using @ parameters named after the fields; this
        ' method adds no parameters to the command.
        strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbCrLf
      Else
        ' Without partitions, every target row whose key is absent from #Source is deleted.
        strSql &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
      End If
      strSql &= "    THEN DELETE" & vbCrLf
    End If
    'Update
    If blnUpdate Then
      ' Matched rows with the flag 0 are not updated and produce no OUTPUT row, so they are not
      ' counted.
      strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
      strSql &= "    THEN UPDATE SET d.[Timestamp] = s.[Timestamp], d.[RequestXml] = s.[RequestXml], d.[SpotlessOrderID] = s.[SpotlessOrderID], d.[SpotlessOrderDate] = s.[SpotlessOrderDate], d.[SpotlessDeliveryDate] = s.[SpotlessDeliveryDate], d.[OrderSite] = s.[OrderSite], d.[OrderID] = s.[OrderID], d.[Error] = s.[Error], d.[Reported] = s.[Reported]" & vbCrLf
    End If
    ' For a delete, INSERTED values and s.[__RecordIndex__] are NULL, which ProcessMerge uses to
    ' skip the key write-back.
    strSql &= "OUTPUT INSERTED.[SpotlessLogID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
    strSql &= "SELECT * FROM @Output"

    Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

  End Function
  ''' <summary>
  ''' Removes target rows whose key matches a key in #Source, and the affected-row count is what
  ''' BulkDelete returns.
  ''' </summary>
  Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Dim strSql As String

    strSql = "DELETE d" & vbCrLf & _
             "FROM [SpotlessLog] d" & vbCrLf & _
             "INNER JOIN [#Source] s ON (((d.[SpotlessLogID] IS NOT NULL AND s.[SpotlessLogID] IS NOT NULL AND d.[SpotlessLogID] = s.[SpotlessLogID]) OR (d.[SpotlessLogID] IS NULL AND s.[SpotlessLogID] IS NULL)))"

    Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

  End Function

  ''' <summary>
  ''' Doubles any closing bracket, so "a]b" becomes "[a]]b]".
  ''' </summary>
  Protected Shared Function EscapeSqlName(strName As String) As String
    Return "[" & strName.Replace("]", "]]") & "]"
  End Function

#End Region

#Region "Async Methods"
#Region "Load Methods"

  ''' <summary>
  ''' Async form of LoadByID with the same query, returning Nothing when there is no match.
  ''' </summary>
  Public Shared Async Function LoadByIDAsync(intSpotlessLogID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsSpotlessLog)
    Using cmd As SqlCommand = CreateSelect({"[SpotlessLogID] = @SpotlessLogID"},
                                              {CreateParam("@SpotlessLogID", SqlDbType.Int, intSpotlessLogID)},
                                              Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandAsync(cmd)
    End Using
  End Function

  ''' <summary>
  ''' Async form of LoadAll.
  ''' </summary>
  Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpotlessLog))
    Using cmd As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandListAsync(cmd)
    End Using
  End Function

  ''' <summary>
  ''' Async form of LoadAllUnreported, filtering on Reported = 0.
  ''' </summary>
  Public Shared Async Function LoadAllUnreportedAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpotlessLog))
    Using cmd As SqlCommand = CreateSelect({"[Reported] = 0"}, Nothing, Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandListAsync(cmd)
    End Using
  End Function

  ''' <summary>
  ''' Async form of GetCount.
  ''' </summary>
  Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Using cmd As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return CInt(Await LoadFromScalarAsync(cmd))
    End Using
  End Function
#End Region

#Region "Save Methods"

  ''' <summary>
  ''' Same insert-or-update choice and flag handling as Save, with every database call awaited.
  ''' </summary>
  Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

    If m_blnIsNew Then
      Using cmd As SqlCommand = CreateInsert(scConnection, stTransaction)

        SetParamsInsert(cmd)
        Using dr As SqlDataReader = Await cmd.ExecuteReaderAsync()
          Try
            ' The returned key is assigned through the property, so PropertyChanged fires but the
            ' dirty flag is not set.
            If Await dr.ReadAsync() Then
              ' Get the primary key to assign in the object
              SpotlessLogID = CInt(dr(0))
            End If
          Finally
            dr.Close()
          End Try
        End Using

        m_blnIsNew = False
        m_blnIsDirty = False

      End Using

    ElseIf m_blnIsDirty Then 'ELSE EXISTING RECORD

      Using cmd As SqlCommand = CreateUpdate(scConnection, stTransaction)

        SetParamsUpdate(cmd)
        Await cmd.ExecuteNonQueryAsync()

        m_blnIsNew = False
        m_blnIsDirty = False

      End Using

    End If

  End Function

  ''' <summary>
  ''' Same new-or-dirty filter as the list Save; indexes in the OUTPUT rows refer to the filtered
  ''' array.
  ''' </summary>
  Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsSpotlessLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
    Dim dsChanges As New LinkedList(Of DbSmsSpotlessLog)
    For Each oRecord As DbSmsSpotlessLog In lstRecords
      If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
        dsChanges.AddLast(oRecord)
      End If
    Next oRecord
    Return Await BulkMergeAsync(dsChanges.ToArray, True, True, False,
                    scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Same as Sync: target rows whose keys are absent from the list are deleted.
  ''' </summary>
  Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsSpotlessLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
    Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True,
                    scConnection, stTransaction)
  End Function

#End Region

#Region "Delete Methods"

  ''' <summary>
  ''' Skips new records, like Delete.
  ''' </summary>
  Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

    If Not m_blnIsNew Then
      Using cmd As SqlCommand = CreateDelete(scConnection, stTransaction)

        SetParamsDelete(cmd)
        Await cmd.ExecuteNonQueryAsync()

      End Using
    End If

  End Function

  ''' <summary>
  ''' Returns the number of deleted rows produced by BulkDeleteAsync.
  ''' </summary>
  Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsSpotlessLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
  End Function

#End Region

#Region "Internal Bulk Copy Command"

  ''' <summary>
  ''' Follows the same create, upload, merge, clean-up, rethrow and flag-clearing order as
  ''' BulkMerge.
  ''' </summary>
  Protected Shared Async Function BulkMergeAsync(atRecords() As DbSmsSpotlessLog, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean,
                                      scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
    ' Use build in error messages
    Dim ex As Exception = Nothing
    Dim oChanges As Changes

    ' Create the temporary source table
    Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

    Try
      ' Upload the records
      Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

      ' Perform the merge
      Using cmdMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

        ' Process the merged records
        oChanges = Await ProcessMergeAsync(atRecords, cmdMerge, scConnection, stTransaction)

      End Using

    Catch oEx As Exception
      ex = oEx

    Finally
      ' Destroy the source temp table if not an explicit transaction or if the bulk copy succeeded
      If (ex Is Nothing) OrElse (stTransaction Is Nothing) Then
        ' The drop runs through the synchronous DropSourceTempTable, so this call blocks the
        ' thread.
        DropSourceTempTable(scConnection, stTransaction)
      End If

    End Try

    ' Throw any errors up the line
    If ex IsNot Nothing Then
      Throw ex
    End If

    For Each oRecord As DbSmsSpotlessLog In atRecords
      oRecord.m_blnIsNew = False
      oRecord.m_blnIsDirty = False
    Next oRecord

    Return oChanges

  End Function

  Protected Shared Async Function BulkDeleteAsync(atRecords() As DbSmsSpotlessLog,
                                       scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
    ' Use build in error messages
    Dim ex As Exception = Nothing

    ' Create the temporary source table
    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

    ' Holds the count so it can be returned after the Try block, once the drop decision has been
    ' made.
    Dim intNumRows As Integer
    Try
      ' Load the records into a junk table of primary keys
      Using dtDelete As DataTable = CreateBulkDeleteTable()

        ' Add all the data from the passed records
        For Each oRecord As DbSmsSpotlessLog In atRecords
          Dim drRow As DataRow
          drRow = dtDelete.NewRow
          oRecord.SetRowDelete(drRow)
          dtDelete.Rows.Add(drRow)
        Next oRecord

        ' Upload the records
        Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          oBulkCopy.DestinationTableName = "#Source"
          ' Explicit column mapping is required
          For Each oColumn As DataColumn In dtDelete.Columns
            oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
          Next oColumn

          Await oBulkCopy.WriteToServerAsync(dtDelete)
        End Using

      End Using

      ' Perform the delete
      Using cmdDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

        ' Execute the delete
        intNumRows = Await cmdDelete.ExecuteNonQueryAsync

      End Using

    Catch oEx As Exception
      ex = oEx

    Finally
      ' Destroy the source temp table if not an explicit transaction or if the bulk copy succeeded
      If (ex Is Nothing) OrElse (stTransaction Is Nothing) Then
        DropSourceTempTable(scConnection, stTransaction)
      End If

    End Try

    ' Throw any errors up the line
    If ex IsNot Nothing Then
      Throw ex
    End If

    Return intNumRows

  End Function

  ''' <summary>
  ''' Async copy of ProcessMerge with the same OUTPUT column layout and NULL-index rule.
  ''' </summary>
  Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsSpotlessLog, scMerge As SqlCommand,
                                         scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
    Dim intTotalInsert As Integer
    Dim intTotalUpdate As Integer
    Dim intTotalDelete As Integer

    ' Execute the statement and get the results
    Using dr As SqlDataReader = Await scMerge.ExecuteReaderAsync()
      ' Retrieve the results
      Try
        Do While Await dr.ReadAsync
          ' Retrieve the original index of the record
          ' Change detection removes objects from the list - need to have the original index from the full list
          ' This index into the list will always be the same since the list is never modified
          If Not dr.IsDBNull(2) Then
            ' The BIGINT index is narrowed with CInt, so arrays of up to Integer.MaxValue records
            ' can be indexed.
            atRecords(CInt(dr(2))).SpotlessLogID = CInt(dr(0))
          End If
          ' Determine the action that was taken
          Select Case CStr(dr(1)).ToLower
            Case "insert"
              intTotalInsert += 1
            Case "update"
              intTotalUpdate += 1
            Case "delete"
              intTotalDelete += 1
          End Select

        Loop
      Finally
        dr.Close()
      End Try
    End Using

    ' Return the results
    Return New Changes(intTotalInsert, intTotalUpdate, intTotalDelete)
  End Function

  ''' <summary>
  ''' Async copy of UploadMergeRecordsToTemp; row order still sets __RecordIndex__.
  ''' </summary>
  Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsSpotlessLog, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    ' Load the records into a datatable
    ' Key on the index of the record in the original array to update the postback values
    Using dtMerge As DataTable = CreateBulkMergeTable()
      For Each oRecord As DbSmsSpotlessLog In atRecords
        Dim drRow As DataRow
        drRow = dtMerge.NewRow
        oRecord.SetRowMerge(drRow)
        dtMerge.Rows.Add(drRow)
      Next oRecord
      ' Create the bulk copy object and pass it the DataTable
      Using oBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        oBulkCopy.DestinationTableName = "#Source"
        ' Explicit column mapping is required
        For Each oColumn As DataColumn In dtMerge.Columns
          oBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
        Next oColumn

        Await oBulkCopy.WriteToServerAsync(dtMerge)
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Creates the same table definition as CreateMergeSourceTempTable; the two statements must be
  ''' kept identical.
  ''' </summary>
  Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Dim strSQL As String
    strSQL = "CREATE TABLE [#Source] ([SpotlessLogID] INT, [Timestamp] DATETIME2(7), [RequestXml] NVARCHAR(MAX), [SpotlessOrderID] NVARCHAR(MAX), [SpotlessOrderDate] DATETIME2(7), [SpotlessDeliveryDate] DATETIME2(7), [OrderSite] NVARCHAR(MAX), [OrderID] INT, [Error] NVARCHAR(MAX), [Reported] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"

    Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
      cmd.CommandTimeout = SQLTIMEOUT

      Await cmd.ExecuteNonQueryAsync()

    End Using
  End Function
  ''' <summary>
  ''' Creates the same single-key table as CreateDeleteSourceTempTable.
  ''' </summary>
  Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Dim strSQL As String
    strSQL = "CREATE TABLE [#Source] ([SpotlessLogID] INT)"

    Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
      cmd.CommandTimeout = SQLTIMEOUT

      Await cmd.ExecuteNonQueryAsync()

    End Using
  End Function
  ''' <summary>
  ''' Same DROP as DropSourceTempTable, with the command awaited.
  ''' </summary>
  Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

    Const strSQL As String = "DROP TABLE [#Source]"

    Using cmd As New SqlCommand(strSQL, scConnection, stTransaction)
      cmd.CommandTimeout = SQLTIMEOUT

      Await cmd.ExecuteNonQueryAsync()

    End Using
  End Function

  Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
    Return Await scCommand.ExecuteScalarAsync()
  End Function

  ''' <summary>
  ''' Reads at most one row, like LoadFromCommand.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsSpotlessLog)
    Dim oRecord As DbSmsSpotlessLog = Nothing
    Using dr As SqlDataReader = Await scCommand.ExecuteReaderAsync()
      Try
        If Await dr.ReadAsync() Then
          oRecord = New DbSmsSpotlessLog(dr)
        End If
      Finally
        dr.Close()
      End Try
    End Using
    Return oRecord
  End Function

  ''' <summary>
  ''' Builds the list with the positional constructor, like LoadFromCommandList.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsSpotlessLog))
    Dim lstOutput As New List(Of DbSmsSpotlessLog)
    Using dr As SqlDataReader = Await scCommand.ExecuteReaderAsync()
      Try
        Do While Await dr.ReadAsync()
          ' Create and Load the object
          lstOutput.Add(New DbSmsSpotlessLog(dr))
        Loop
      Finally
        dr.Close()
      End Try
    End Using
    Return lstOutput
  End Function
#End Region
#End Region

End Class
