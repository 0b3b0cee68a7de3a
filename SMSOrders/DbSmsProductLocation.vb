' Maps rows of the ProductLocation table to change-tracked objects and reads and writes them
' through SqlClient, in both blocking and Async forms. Single records go through parameterised
' SELECT, INSERT, UPDATE and DELETE commands, and the m_blnIsNew and m_blnIsDirty flags decide
' whether Save inserts, updates or does nothing. Lists go through a session temp table named
' #Source: records are bulk-copied into it, then one MERGE or joined DELETE runs against
' ProductLocation, and the temp table is dropped in a Finally block so it can be created again on
' the same connection. MERGE output rows are read back to copy generated IDs onto the uploaded
' objects and to count inserts, updates and deletes.
Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders
''' <summary>
''' Each instance holds one row; instances made with New() count as new until saved, while those
''' built from a reader start neither new nor dirty.
''' </summary>
Public Class DbSmsProductLocation
  Implements ComponentModel.INotifyPropertyChanged

  Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' CommandTimeout is measured in seconds, so every command built here may run up to 30000 seconds
  ''' before timing out.
  ''' </summary>
  Public Const SQLTIMEOUT As Integer = 30000

  Private m_intProductLocationID As Integer
  Private m_strProductLocationDescription As String
  Private m_blnProductLocationActive As Boolean

  ''' <summary>
  ''' True from the public constructor until an insert or bulk merge succeeds; it decides whether
  ''' Save inserts and whether the instance Delete sends anything at all.
  ''' </summary>
  Private m_blnIsNew As Boolean
  ''' <summary>
  ''' Set by the description and active setters and cleared by any successful save; Save issues an
  ''' UPDATE only when this is True and the record isn't new.
  ''' </summary>
  Private m_blnIsDirty As Boolean

#Region "Columnae"

  Public Property ProductLocationID As Integer
    Get
      Return m_intProductLocationID
    End Get
    Set(value As Integer)
      ' Object.Equals compares the boxed values, so assigning the same ID raises no event; unlike
      ' the other two setters this one leaves m_blnIsDirty untouched, so changing only the ID does
      ' not make Save issue an update.
      If Not Object.Equals(Me.m_intProductLocationID, value) Then
        m_intProductLocationID = value
        RaisePropertyChanged("ProductLocationID")
      End If
    End Set
  End Property

  Public Property ProductLocationDescription As String
    Get
      Return m_strProductLocationDescription
    End Get
    Set(value As String)
      ' Strings compare by value and case, so assigning an equal string neither raises
      ' PropertyChanged nor marks the record dirty; Nothing compared with Nothing also counts as
      ' equal.
      If Not Object.Equals(Me.m_strProductLocationDescription, value) Then
        m_strProductLocationDescription = value
        m_blnIsDirty = True
        RaisePropertyChanged("ProductLocationDescription")
      End If
    End Set
  End Property

  Public Property ProductLocationActive As Boolean
    Get
      Return m_blnProductLocationActive
    End Get
    Set(value As Boolean)
      If Not Object.Equals(Me.m_blnProductLocationActive, value) Then
        m_blnProductLocationActive = value
        m_blnIsDirty = True
        RaisePropertyChanged("ProductLocationActive")
      End If
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Shared by all three setters; passing the property name lets bound listeners refresh just that
  ''' value.
  ''' </summary>
  Private Sub RaisePropertyChanged(strPropertyName As String)
    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))
  End Sub

  ''' <summary>
  ''' m_blnIsDirty stays False here, but Save still inserts because m_blnIsNew is checked first.
  ''' </summary>
  Public Sub New()
    m_blnIsNew = True
  End Sub

  ''' <summary>
  ''' Reads by position, so the Ordinals constants must match the column order of the SELECT built
  ''' in CreateSelect; the flags keep their False defaults, so a loaded record is neither new nor
  ''' dirty and Save does nothing until a column property changes.
  ''' </summary>
  Protected Sub New(drReader As SqlDataReader)
    m_intProductLocationID = drReader(Ordinals.ProductLocationID)
    m_strProductLocationDescription = drReader(Ordinals.ProductLocationDescription)
    m_blnProductLocationActive = drReader(Ordinals.ProductLocationActive)
  End Sub

  ''' <summary>
  ''' Parameters are set by index, so this order must match the order CreateInsert adds them:
  ''' description at 0, active at 1; the ID is left for the database to generate.
  ''' </summary>
  Private Sub SetParamsInsert(scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_strProductLocationDescription
    scCommand.Parameters(1).Value = m_blnProductLocationActive
  End Sub

  ''' <summary>
  ''' Index 2 is the WHERE key, matching the third parameter added in CreateUpdate.
  ''' </summary>
  Private Sub SetParamsUpdate(scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_strProductLocationDescription
    scCommand.Parameters(1).Value = m_blnProductLocationActive
    scCommand.Parameters(2).Value = m_intProductLocationID
  End Sub

  Private Sub SetParamsDelete(scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_intProductLocationID
  End Sub

  ''' <summary>
  ''' Positions 0 to 2 follow the column order of CreateBulkMergeTable; a new record writes its
  ''' current ID, 0 by default, which the MERGE treats as not matched unless a row with that ID
  ''' already exists.
  ''' </summary>
  Private Sub SetRowMerge(drRow As DataRow)
    drRow(0) = Me.m_intProductLocationID
    drRow(1) = Me.m_strProductLocationDescription
    drRow(2) = Me.m_blnProductLocationActive
  End Sub

  Private Sub SetRowDelete(drRow As DataRow)
    drRow(0) = Me.m_intProductLocationID
  End Sub

  ''' <summary>
  ''' Runs the unfiltered, unsorted SELECT and returns every row; an empty table gives an empty
  ''' list, not Nothing.
  ''' </summary>
  Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsProductLocation)
    Using scCommand As SqlCommand = DbSmsProductLocation.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return DbSmsProductLocation.LoadFromCommandList(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' The ID travels as an Int parameter rather than in the SQL text; the result is Nothing when no
  ''' row has that ID.
  ''' </summary>
  Public Shared Function LoadByID(intProductLocationID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsProductLocation
    Using scCommand As SqlCommand = DbSmsProductLocation.CreateSelect({
                                                      "[ProductLocationID] = @ProductLocationID"
                                                      },
                                                      {
                                                      DbSmsProductLocation.CreateParam("@ProductLocationID", SqlDbType.Int, intProductLocationID)
                                                      },
                                                      Nothing,
                                                      scConnection, stTransaction)
      Return DbSmsProductLocation.LoadFromCommand(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' New records are inserted and take their ID from the INSERT's OUTPUT; otherwise an UPDATE runs
  ''' only if a column property changed, and a clean record causes no round trip.
  ''' </summary>
  Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
    If m_blnIsNew Then
      Using scCommand As SqlCommand = DbSmsProductLocation.CreateInsert(scConnection, stTransaction)
        Me.SetParamsInsert(scCommand)
        ' ExecuteScalar returns the first column of the first row of SELECT * FROM @Output, which
        ' is the identity value the database generated; assigning through the property raises
        ' PropertyChanged for the ID.
        Me.ProductLocationID = scCommand.ExecuteScalar()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using scCommand As SqlCommand = DbSmsProductLocation.CreateUpdate(scConnection, stTransaction)
        Me.SetParamsUpdate(scCommand)
        ' The UPDATE outputs the ID of the row it changed, which is the ID this instance already
        ' holds.
        Me.ProductLocationID = scCommand.ExecuteScalar()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Sub

  ''' <summary>
  ''' A record that was never saved has no row in the table, so no command is sent for it.
  ''' </summary>
  Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
    If Not Me.m_blnIsNew Then
      Using scCommand As SqlCommand = DbSmsProductLocation.CreateDelete(scConnection, stTransaction)
        Me.SetParamsDelete(scCommand)
        scCommand.ExecuteNonQuery()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Only new or dirty records are sent, and the merge is built with inserts and updates but no
  ''' deletes, so rows missing from the list stay in the table; an empty or all-clean list still
  ''' creates, fills and drops #Source and returns zero counts.
  ''' </summary>
  Public Shared Function Save(lstRecords As List(Of DbSmsProductLocation), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsProductLocation.Changes
    Dim lstChanges As New LinkedList(Of DbSmsProductLocation)
    ' Filtering keeps the original list order, which matters because each record's array position
    ' becomes the __RecordIndex__ the merge reports back.
    For Each tRecords In lstRecords
      If tRecords.m_blnIsNew OrElse tRecords.m_blnIsDirty Then
        lstChanges.AddLast(tRecords)
      End If
    Next
    Return DbSmsProductLocation.BulkMerge(lstChanges.ToArray(), True, True, False, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Sends every record with deletes enabled and no partition fields, so WHEN NOT MATCHED BY SOURCE
  ''' removes every ProductLocation row whose ID isn't in the list; with IDs 1, 2 and 3 in the table
  ''' and records 1 and 2 in the list, row 3 is deleted and counted in Deleted. An empty list
  ''' deletes every row.
  ''' </summary>
  Public Shared Function Sync(lstRecords As List(Of DbSmsProductLocation), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsProductLocation.Changes
    Return DbSmsProductLocation.BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Deletes by ID through #Source and a joined DELETE, returning the row count that DELETE
  ''' reports, so records with no matching row add nothing.
  ''' </summary>
  Public Shared Function Delete(lstRecords As List(Of DbSmsProductLocation), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
    Return DbSmsProductLocation.BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Order matters: #Source must exist before the upload, the upload must finish before the MERGE
  ''' reads it, and the Finally drop frees the name for the next call on this session. An exception
  ''' skips the flag reset below, so failed records keep their new or dirty state and can be saved
  ''' again.
  ''' </summary>
  Private Shared Function BulkMerge(atRecords() As DbSmsProductLocation, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As DbSmsProductLocation.Changes
    DbSmsProductLocation.CreateMergeSourceTempTable(scConnection, stTransaction)
    Dim fccChanges As Changes
    Try
      DbSmsProductLocation.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
      Using scMerge As SqlCommand = DbSmsProductLocation.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        fccChanges = DbSmsProductLocation.ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Finally
      DbSmsProductLocation.DropSourceTempTable(scConnection, stTransaction)
    End Try
    ' Clears the flags on every record passed in, including those the MERGE left untouched because
    ' their values already matched.
    For Each tRecords In atRecords
      tRecords.m_blnIsNew = False
      tRecords.m_blnIsDirty = False
    Next
    Return fccChanges
  End Function

  ''' <summary>
  ''' Uses its own one-column #Source; the drop in Finally runs whether or not the upload or the
  ''' delete throws.
  ''' </summary>
  Private Shared Function BulkDelete(atRecords() As DbSmsProductLocation, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
    DbSmsProductLocation.CreateDeleteSourceTempTable(scConnection, stTransaction)
    Try
      Using dtSource As DataTable = DbSmsProductLocation.CreateBulkDeleteTable()
        For Each tRecords In atRecords
          Dim drRow As DataRow = dtSource.NewRow()
          tRecords.SetRowDelete(drRow)
          dtSource.Rows.Add(drRow)
        Next
        Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          scBulk.DestinationTableName = "#Source"
          For Each dcColumn As DataColumn In dtSource.Columns
            ' Mapping by name instead of by position lines the DataTable columns up with the temp
            ' table columns.
            scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next
          scBulk.WriteToServer(dtSource)
        End Using
      End Using

      Using scDelete As SqlCommand = DbSmsProductLocation.CreateBulkDelete(scConnection, stTransaction)
        Return scDelete.ExecuteNonQuery()
      End Using
    Finally
      DbSmsProductLocation.DropSourceTempTable(scConnection, stTransaction)
    End Try
  End Function

  ''' <summary>
  ''' Each MERGE output row carries the affected ID, the action and the __RecordIndex__ of the
  ''' source row. Deleted rows have no source row, so column 2 is NULL and no object is touched;
  ''' inserted and updated rows use column 2 as an index into atRecords to copy the ID back. With
  ''' three records uploaded, a new record at position 1 gets index 1, and an output row (57,
  ''' INSERT, 1) sets atRecords(1).ProductLocationID to 57.
  ''' </summary>
  Private Shared Function ProcessMerge(atRecords() As DbSmsProductLocation, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As DbSmsProductLocation.Changes
    Dim intInsert As Integer
    Dim intUpdate As Integer
    Dim intDelete As Integer
    Using drReader As SqlDataReader = scMerge.ExecuteReader()
      Try
        Do While drReader.Read()
          If Not drReader.IsDBNull(2) Then
            ' The code relies on __RecordIndex__, which starts at 0 and steps by 1, numbering rows
            ' in the order they were uploaded from atRecords.
            atRecords(drReader(2)).ProductLocationID = drReader(0)
          End If
          ' $action yields upper-case INSERT, UPDATE or DELETE; lowering it matches the cases
          ' below, and any other text is not counted.
          Select Case CStr(drReader(1)).ToLower()
            Case "insert"
              intInsert += 1
            Case "update"
              intUpdate += 1
            Case "delete"
              intDelete += 1
          End Select
        Loop
      Finally
        drReader.Close()
      End Try
    End Using

    ' Total is derived in the Changes constructor as the sum of the three counts.
    Return New DbSmsProductLocation.Changes(intInsert, intUpdate, intDelete)
  End Function

  ''' <summary>
  ''' Builds an in-memory table with one row per record, in array order, and bulk-copies it into
  ''' #Source inside the caller's transaction.
  ''' </summary>
  Private Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsProductLocation, scConnection As SqlConnection, stTransaction As SqlTransaction)
    Using dtSource As DataTable = DbSmsProductLocation.CreateBulkMergeTable()
      For Each tRecords In atRecords
        Dim drRow As DataRow = dtSource.NewRow()
        tRecords.SetRowMerge(drRow)
        dtSource.Rows.Add(drRow)
      Next
      Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        scBulk.DestinationTableName = "#Source"
        ' Mapping by name is needed because #Source has a fourth column, __RecordIndex__, that the
        ' DataTable lacks; with KeepIdentity not set, the server fills that identity column
        ' itself.
        For Each dcColumn As DataColumn In dtSource.Columns
          scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
        Next
        scBulk.WriteToServer(dtSource)
      End Using
    End Using
  End Sub

  Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
    ' __RecordIndex__ is an IDENTITY starting at 0, so each uploaded row gets the position of its
    ' record in atRecords; the # prefix makes the table local to this connection's session.
    Const SQL As String = "CREATE TABLE [#Source] ([ProductLocationID] INT, [ProductLocationDescription] VARCHAR(MAX), [ProductLocationActive] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1))"
    Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
    Const SQL As String = "CREATE TABLE [#Source] ([ProductLocationID] INT)"
    Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Both temp-table layouts share the name #Source, so this drop must run before either create is
  ''' called again on the same session.
  ''' </summary>
  Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
    Const SQL As String = "DROP TABLE [#Source]"
    Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Column names must equal the #Source column names because the bulk copy maps by name.
  ''' </summary>
  Private Shared Function CreateBulkMergeTable() As DataTable
    Dim dtTable As New DataTable("ProductLocation")
    dtTable.Columns.Add("ProductLocationID", GetType(Integer))
    dtTable.Columns.Add("ProductLocationDescription", GetType(String))
    dtTable.Columns.Add("ProductLocationActive", GetType(Boolean))
    Return dtTable
  End Function

  Private Shared Function CreateBulkDeleteTable() As DataTable
    Dim dtTable As New DataTable("ProductLocation")
    dtTable.Columns.Add("ProductLocationID", GetType(Integer))
    Return dtTable
  End Function

  ''' <summary>
  ''' Reads at most one row and ignores any others; returns Nothing when the command yields no rows.
  ''' </summary>
  Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsProductLocation
    Dim tResult As DbSmsProductLocation = Nothing
    Using drReader As SqlDataReader = scCommand.ExecuteReader()
      Try
        If drReader.Read() Then
          tResult = New DbSmsProductLocation(drReader)
        End If
      Finally
        drReader.Close()
      End Try
    End Using
    Return tResult
  End Function

  ''' <summary>
  ''' Builds one object per row, in the order the reader returns them.
  ''' </summary>
  Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsProductLocation)
    Dim lstResults As New List(Of DbSmsProductLocation)
    Using drReader As SqlDataReader = scCommand.ExecuteReader()
      Try
        Do While drReader.Read()
          lstResults.Add(New DbSmsProductLocation(drReader))
        Loop
      Finally
        drReader.Close()
      End Try
    End Using
    Return lstResults
  End Function

  Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
    Return New SqlParameter(strName, sdtType) With {
        .Value = objValue
      }
  End Function

  ''' <summary>
  ''' Each WHERE fragment is wrapped in parentheses and the fragments are joined with AND; for
  ''' example {"A = 1", "B = 2"} gives WHERE (A = 1) and, on the next line, AND (B = 2). Fragments
  ''' and sort terms go into the SQL as written, so values belong in aspParams. Nothing or an empty
  ''' array leaves the clause out, and the caller disposes the returned command.
  ''' </summary>
  Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Dim strSQL As String = "SELECT [ProductLocationID], [ProductLocationDescription], [ProductLocationActive]" & vbNewLine &
                           "FROM [ProductLocation]"
    If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
      strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
    End If
    If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
      strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
    End If

    Dim scSelect As New SqlCommand(strSQL, scConnection, stTransaction)
    scSelect.CommandTimeout = SQLTIMEOUT
    If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
      scSelect.Parameters.AddRange(aspParams)
    End If
    Return scSelect
  End Function

  Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    ' OUTPUT goes INTO a table variable and is then selected rather than returned directly, a form
    ' SQL Server accepts even when the target table has enabled triggers, where a bare OUTPUT
    ' clause is rejected.
    Const SQL As String = "DECLARE @Output TABLE([ProductLocationID] INT);" & vbNewLine &
                          "INSERT INTO [ProductLocation] ([ProductLocationDescription], [ProductLocationActive])" & vbNewLine &
                          "OUTPUT INSERTED.[ProductLocationID] INTO @Output" & vbNewLine &
                          "VALUES (@ProductLocationDescription, @ProductLocationActive);" & vbNewLine &
                          "SELECT * FROM @Output"
    Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction) With {
          .CommandTimeout = SQLTIMEOUT
        }
    ' Parameters are added without values; SetParamsInsert fills them by index, so the add order
    ' here must stay in step with it.
    scCommand.Parameters.Add("@ProductLocationDescription", SqlDbType.VarChar)
    scCommand.Parameters.Add("@ProductLocationActive", SqlDbType.Bit)
    Return scCommand
  End Function

  Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Const SQL As String = "DECLARE @Output TABLE([ProductLocationID] INT);" & vbNewLine &
                          "UPDATE [ProductLocation]" & vbNewLine &
                          "SET [ProductLocationDescription] = @ProductLocationDescription, [ProductLocationActive] = @ProductLocationActive" & vbNewLine &
                          "OUTPUT INSERTED.[ProductLocationID] INTO @Output" & vbNewLine &
                          "WHERE [ProductLocationID] = @ProductLocationID;" & vbNewLine &
                          "SELECT * FROM @Output"
    Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction) With {
        .CommandTimeout = SQLTIMEOUT
      }
    scCommand.Parameters.Add("@ProductLocationDescription", SqlDbType.VarChar)
    scCommand.Parameters.Add("@ProductLocationActive", SqlDbType.Bit)
    scCommand.Parameters.Add("@ProductLocationID", SqlDbType.Int)
    Return scCommand
  End Function

  ''' <summary>
  ''' Removes the rows with the given ID; SetParamsDelete fills the single parameter.
  ''' </summary>
  Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Const SQL As String = "DELETE FROM [ProductLocation]" & vbNewLine &
                          "WHERE [ProductLocationID] = @ProductLocationID"
    Dim scCommand As New SqlCommand(SQL, scConnection, stTransaction) With {
          .CommandTimeout = SQLTIMEOUT
        }
    scCommand.Parameters.Add("@ProductLocationID", SqlDbType.Int)
    Return scCommand
  End Function

  Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Const SQL As String = "DECLARE @Output TABLE([ProductLocationID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
                          "MERGE INTO [ProductLocation] AS d" & vbNewLine &
                          "USING [#Source] AS s" & vbNewLine &
                          "ON (d.[ProductLocationID] = s.[ProductLocationID])" & vbNewLine
    Dim buf As String = SQL
    If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
      buf &= "AND (" & String.Join(") AND (", astrPartitionFields.Select( _
        Function(strField) "d.[" & strField & "] = s.[" & strField & "]").ToArray()) & ")" & vbNewLine
    End If
    If blnInsert Then
      buf &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
      buf &= "    THEN INSERT ([ProductLocationDescription], [ProductLocationActive])" & vbNewLine
      buf &= "    VALUES (s.[ProductLocationDescription], s.[ProductLocationActive])" & vbNewLine
    End If
    If blnDelete Then
      If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
        buf &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select( _
          Function(strField) "d.[" & strField & "] = @" & strField).ToArray()) & ")" & vbNewLine
      Else
        buf &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
      End If
      buf &= "    THEN DELETE" & vbNewLine
    End If
    If blnUpdate Then
      ' Updates only when a column actually differs, using a NULL-safe comparison in which two
      ' NULLs count as equal, so unchanged rows produce no output and aren't counted; COLLATE
      ' DATABASE_DEFAULT puts both description values under one collation, avoiding a collation
      ' conflict between the tempdb column and the target column.
      buf &= "WHEN MATCHED AND ((NOT ((d.[ProductLocationDescription] IS NOT NULL AND s.[ProductLocationDescription] IS NOT NULL AND d.[ProductLocationDescription] COLLATE DATABASE_DEFAULT = s.[ProductLocationDescription] COLLATE DATABASE_DEFAULT) OR (d.[ProductLocationDescription] IS NULL AND s.[ProductLocationDescription] IS NULL))) OR (NOT ((d.[ProductLocationActive] IS NOT NULL AND s.[ProductLocationActive] IS NOT NULL AND d.[ProductLocationActive] = s.[ProductLocationActive]) OR (d.[ProductLocationActive] IS NULL AND s.[ProductLocationActive] IS NULL))))" & vbNewLine
      buf &= "    THEN UPDATE SET d.[ProductLocationDescription] = s.[ProductLocationDescription], d.[ProductLocationActive] = s.[ProductLocationActive]" & vbNewLine
    End If
    ' For deleted rows both s.[__RecordIndex__] and INSERTED.[ProductLocationID] are NULL, since a
    ' deletion has no source row and no inserted values.
    buf &= "OUTPUT INSERTED.[ProductLocationID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
    buf &= "SELECT * FROM @Output"
    Return New SqlCommand(buf, scConnection, stTransaction) With {
          .CommandTimeout = SQLTIMEOUT
        }
  End Function

  ''' <summary>
  ''' Joins on ID, so IDs in #Source that aren't in ProductLocation delete nothing.
  ''' </summary>
  Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Const SQL As String = "DELETE d" & vbNewLine &
                          "FROM [ProductLocation] d" & vbNewLine &
                          "INNER JOIN [#Source] s ON d.[ProductLocationID] = s.[ProductLocationID]"
    Return New SqlCommand(SQL, scConnection, stTransaction) With {
          .CommandTimeout = SQLTIMEOUT
        }
  End Function

  ''' <summary>
  ''' Runs the same unfiltered SELECT as LoadAll and keeps only the first row read, or Nothing for
  ''' an empty table; with no ORDER BY, which row comes first is up to the server.
  ''' </summary>
  Public Shared Function LoadFirst(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsProductLocation
    Using scCommand As SqlCommand = DbSmsProductLocation.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return DbSmsProductLocation.LoadFromCommand(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Column positions for the reader constructor; the private constructor keeps the class from
  ''' being instantiated.
  ''' </summary>
  Protected NotInheritable Class Ordinals
    Public Const ProductLocationID As Integer = 0
    Public Const ProductLocationDescription As Integer = 1
    Public Const ProductLocationActive As Integer = 2

    Private Sub New()
    End Sub
  End Class

  ''' <summary>
  ''' Counts returned by the bulk merges; Total is computed once in the constructor and isn't kept
  ''' in step if a field is changed later.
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

  ''' <summary>
  ''' Async counterpart of LoadAll; the command is disposed only after the awaited read finishes.
  ''' </summary>
  Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductLocation))
    Using scCommand As SqlCommand = DbSmsProductLocation.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return Await DbSmsProductLocation.LoadFromCommandListAsync(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Async counterpart of LoadByID, giving Nothing when no row has the ID.
  ''' </summary>
  Public Shared Async Function LoadByIDAsync(intProductLocationID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsProductLocation)
    Using scCommand As SqlCommand = DbSmsProductLocation.CreateSelect({
                                                      "[ProductLocationID] = @ProductLocationID"
                                                      },
                                                      {
                                                      DbSmsProductLocation.CreateParam("@ProductLocationID", SqlDbType.Int, intProductLocationID)
                                                      },
                                                      Nothing,
                                                      scConnection, stTransaction)
      Return Await DbSmsProductLocation.LoadFromCommandAsync(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Same insert-or-update logic as Save, awaiting the scalar instead of blocking.
  ''' </summary>
  Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
    If m_blnIsNew Then
      Using scCommand As SqlCommand = DbSmsProductLocation.CreateInsert(scConnection, stTransaction)
        Me.SetParamsInsert(scCommand)
        Me.ProductLocationID = Await scCommand.ExecuteScalarAsync()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using scCommand As SqlCommand = DbSmsProductLocation.CreateUpdate(scConnection, stTransaction)
        Me.SetParamsUpdate(scCommand)
        Me.ProductLocationID = Await scCommand.ExecuteScalarAsync()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Function

  ''' <summary>
  ''' Like Delete, sends nothing for a record that was never saved.
  ''' </summary>
  Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
    If Not Me.m_blnIsNew Then
      Using scCommand As SqlCommand = DbSmsProductLocation.CreateDelete(scConnection, stTransaction)
        Me.SetParamsDelete(scCommand)
        Await scCommand.ExecuteNonQueryAsync()
      End Using
    End If
  End Function

  ''' <summary>
  ''' Same filter as the blocking Save overload, keeping list order so merge indices map back to
  ''' records.
  ''' </summary>
  Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsProductLocation), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsProductLocation.Changes)
    Dim lstChanges As New LinkedList(Of DbSmsProductLocation)
    For Each tRecords In lstRecords
      If tRecords.m_blnIsNew OrElse tRecords.m_blnIsDirty Then
        lstChanges.AddLast(tRecords)
      End If
    Next
    Return Await DbSmsProductLocation.BulkMergeAsync(lstChanges.ToArray(), True, True, False, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Like Sync, deletes every table row whose ID isn't in the list.
  ''' </summary>
  Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsProductLocation), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsProductLocation.Changes)
    Return Await DbSmsProductLocation.BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
  End Function

  Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsProductLocation), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Return Await DbSmsProductLocation.BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Awaits the temp-table creation and the merge, while the upload and the drop run through the
  ''' blocking helpers; the flag reset is skipped on failure just as in BulkMerge.
  ''' </summary>
  Private Shared Async Function BulkMergeAsync(atRecords() As DbSmsProductLocation, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of DbSmsProductLocation.Changes)
    Await DbSmsProductLocation.CreateMergeSourceTempTableAsync(scConnection, stTransaction)
    Dim fccChanges As Changes
    Try
      DbSmsProductLocation.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
      Using scMerge As SqlCommand = DbSmsProductLocation.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        fccChanges = Await DbSmsProductLocation.ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Finally
      DbSmsProductLocation.DropSourceTempTable(scConnection, stTransaction)
    End Try
    For Each tRecords In atRecords
      tRecords.m_blnIsNew = False
      tRecords.m_blnIsDirty = False
    Next
    Return fccChanges
  End Function

  ''' <summary>
  ''' Mirror of BulkDelete; the returned count is the rows removed by the joined DELETE.
  ''' </summary>
  Private Shared Async Function BulkDeleteAsync(atRecords() As DbSmsProductLocation, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
    Await DbSmsProductLocation.CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
    Try
      Using dtSource As DataTable = DbSmsProductLocation.CreateBulkDeleteTable()
        For Each tRecords In atRecords
          Dim drRow As DataRow = dtSource.NewRow()
          tRecords.SetRowDelete(drRow)
          dtSource.Rows.Add(drRow)
        Next
        Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          scBulk.DestinationTableName = "#Source"
          For Each dcColumn As DataColumn In dtSource.Columns
            scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next
          scBulk.WriteToServer(dtSource)
        End Using
      End Using

      Using scDelete As SqlCommand = DbSmsProductLocation.CreateBulkDelete(scConnection, stTransaction)
        Return Await scDelete.ExecuteNonQueryAsync()
      End Using
    Finally
      DbSmsProductLocation.DropSourceTempTable(scConnection, stTransaction)
    End Try
  End Function

  ''' <summary>
  ''' Same row handling as ProcessMerge, reading the output with ReadAsync.
  ''' </summary>
  Private Shared Async Function ProcessMergeAsync(atRecords() As DbSmsProductLocation, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of DbSmsProductLocation.Changes)
    Dim intInsert As Integer
    Dim intUpdate As Integer
    Dim intDelete As Integer
    Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
      Try
        Do While Await drReader.ReadAsync()
          If Not drReader.IsDBNull(2) Then
            atRecords(drReader(2)).ProductLocationID = drReader(0)
          End If
          Select Case CStr(drReader(1)).ToLower()
            Case "insert"
              intInsert += 1
            Case "update"
              intUpdate += 1
            Case "delete"
              intDelete += 1
          End Select
        Loop
      Finally
        drReader.Close()
      End Try
    End Using

    Return New DbSmsProductLocation.Changes(intInsert, intUpdate, intDelete)
  End Function

  ''' <summary>
  ''' Must create the same layout as CreateMergeSourceTempTable, since UploadMergeRecordsToTemp and
  ''' CreateBulkMerge expect those columns.
  ''' </summary>
  Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Const SQL As String = "CREATE TABLE [#Source] ([ProductLocationID] INT, [ProductLocationDescription] VARCHAR(MAX), [ProductLocationActive] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1))"
    Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  ''' <summary>
  ''' Same one-column layout as CreateDeleteSourceTempTable, matching CreateBulkDeleteTable.
  ''' </summary>
  Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Const SQL As String = "CREATE TABLE [#Source] ([ProductLocationID] INT)"
    Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  ''' <summary>
  ''' Awaited form of DropSourceTempTable, removing the shared #Source name from the session.
  ''' </summary>
  Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Const SQL As String = "DROP TABLE [#Source]"
    Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  ''' <summary>
  ''' Async form of LoadFromCommand: reads at most one row and gives Nothing when none is read.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsProductLocation)
    Dim tResult As DbSmsProductLocation = Nothing
    Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
      Try
        If Await drReader.ReadAsync() Then
          tResult = New DbSmsProductLocation(drReader)
        End If
      Finally
        drReader.Close()
      End Try
    End Using
    Return tResult
  End Function

  ''' <summary>
  ''' Async form of LoadFromCommandList; returns an empty list when no rows are read.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsProductLocation))
    Dim lstResults As New List(Of DbSmsProductLocation)
    Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
      Try
        Do While Await drReader.ReadAsync()
          lstResults.Add(New DbSmsProductLocation(drReader))
        Loop
      Finally
        drReader.Close()
      End Try
    End Using
    Return lstResults
  End Function

End Class
End Namespace
