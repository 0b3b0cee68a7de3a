' Maps rows of the CompanyOrderGroupFilters table to in-memory records that track whether they are
' new or changed, and writes them back either one at a time or in bulk. Single-record Save and
' Delete build a parameterized command with CreateInsert, CreateUpdate or CreateDelete, fill it
' with the matching SetParams method and execute it. Bulk calls create a session temp table
' #Source and fill it with SqlBulkCopy from a DataTable built by SetRowMerge or SetRowDelete. They
' then run a MERGE or a joined DELETE against #Source and drop it in a Finally block. Loads go
' through CreateSelect and the SqlDataReader constructor, which reads columns by the fixed
' positions in Ordinals.
Imports System.Data.SqlClient
Imports System.ComponentModel

Namespace Global.Valtatia.SMSOrders
Public Class DbSmsCompanyOrderGroupFilter
    Implements INotifyPropertyChanged
#Region " Implements INotifyPropertyChanged "
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

#Region " Database Timeout "
    ''' <summary>
    ''' The same value is written as a literal to CommandTimeout on every command this class builds;
    ''' ADO.NET reads CommandTimeout in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
#End Region

#Region " Class Members "
    ''' <summary>
    ''' Primary key. It is the WHERE value for single updates and deletes, the MERGE ON key, and the
    ''' only column copied to #Source for bulk deletes.
    ''' </summary>
    Private m_gCompanyOrderGroupFilterID As Guid
    Private m_gCompanyOrderGroupID As Guid
    Private m_intCompanyOrderGroupPriority As Integer
    Private m_intCompanyID As Integer
    ''' <summary>
    ''' Nullable fields map to nullable columns; HasValue False is written as DBNull by the
    ''' SetParams and SetRow methods, and DBNull is read back as Nothing.
    ''' </summary>
    Private m_gProductCategoryID As Guid?
    Private m_intProductGroupID As Integer?
    Private m_shtSpecieCode As Short?
    ''' <summary>
    ''' Reference-typed counterpart of the nullable fields: Nothing here is sent as DBNull and read
    ''' back from DBNull.
    ''' </summary>
    Private m_strCypherType As String
    Private m_intProductTypeID As Integer?
    Private m_intProductPackagingID As Integer?
    Private m_intProductLocationID As Integer?
    Private m_intProductAreaID As Integer?
    Private m_blnCompanyOrderGroupFilterActive As Boolean
#End Region

#Region " Orinals "
    ''' <summary>
    ''' Column positions used by the reader constructor; each must match the position of the same
    ''' column in the SELECT list built by CreateSelect, or values land in the wrong fields or fail
    ''' their casts.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const CompanyOrderGroupFilterID As Integer = 0
        Public Const CompanyOrderGroupID As Integer = 1
        Public Const CompanyOrderGroupPriority As Integer = 2
        Public Const CompanyID As Integer = 3
        Public Const ProductCategoryID As Integer = 4
        Public Const ProductGroupID As Integer = 5
        Public Const SpecieCode As Integer = 6
        Public Const CypherType As Integer = 7
        Public Const ProductTypeID As Integer = 8
        Public Const ProductPackagingID As Integer = 9
        Public Const ProductLocationID As Integer = 10
        Public Const ProductAreaID As Integer = 11
        Public Const CompanyOrderGroupFilterActive As Integer = 12
        Private Sub New()
        End Sub
    End Class
#End Region

#Region " Change Tracking State "
    ''' <summary>
    ''' True only for objects made with the public constructor, until a Save or bulk merge succeeds.
    ''' Save uses it to choose INSERT over UPDATE, and Delete skips records that still have it set
    ''' because they have no row yet.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by each setter below when the value actually changes, and cleared after a successful
    ''' save; Save and the shared Save use it to skip unchanged loaded records.
    ''' </summary>
    Private m_blnIsDirty As Boolean
#End Region

#Region " Properties "
#Region " CompanyOrderGroupFilterID "
    Public Property CompanyOrderGroupFilterID As Guid
        Get
            Return m_gCompanyOrderGroupFilterID
        End Get
        Set(ByVal value As Guid)
            ' Object.Equals compares the boxed Guid values, so assigning the current value raises
            ' no event. This setter leaves m_blnIsDirty alone, so on a loaded record a change to
            ' the ID by itself gives Save nothing to write.
            If Not Object.Equals(m_gCompanyOrderGroupFilterID, value) Then
                m_gCompanyOrderGroupFilterID = value
                RaisePropertyChanged("CompanyOrderGroupFilterID")
            End If
        End Set
    End Property
#End Region

#Region " CompanyOrderGroupID "
    Public Property CompanyOrderGroupID As Guid
        Get
            Return m_gCompanyOrderGroupID
        End Get
        Set(ByVal value As Guid)
            ' The same pattern repeats in each setter below: compare, store, mark dirty, then
            ' notify, so listeners see the new value and the record is already flagged when they
            ' run.
            If Not Object.Equals(m_gCompanyOrderGroupID, value) Then
                m_gCompanyOrderGroupID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOrderGroupID")
            End If
        End Set
    End Property
#End Region

#Region " CompanyOrderGroupPriority "
    Public Property CompanyOrderGroupPriority As Integer
        Get
            Return m_intCompanyOrderGroupPriority
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intCompanyOrderGroupPriority, value) Then
                m_intCompanyOrderGroupPriority = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOrderGroupPriority")
            End If
        End Set
    End Property
#End Region

#Region " CompanyID "
    Public Property CompanyID As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property
#End Region

#Region " ProductCategoryID "
    Public Property ProductCategoryID As Guid?
        Get
            Return m_gProductCategoryID
        End Get
        Set(ByVal value As Guid?)
            ' Object.Equals on two Nullable values compares HasValue and the underlying value, so
            ' Nothing to Nothing is no change, while Nothing to a Guid marks the record dirty.
            If Not Object.Equals(m_gProductCategoryID, value) Then
                m_gProductCategoryID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCategoryID")
            End If
        End Set
    End Property
#End Region

#Region " ProductGroupID "
    Public Property ProductGroupID As Integer?
        Get
            Return m_intProductGroupID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intProductGroupID, value) Then
                m_intProductGroupID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductGroupID")
            End If
        End Set
    End Property
#End Region

#Region " SpecieCode "
    Public Property SpecieCode As Short?
        Get
            Return m_shtSpecieCode
        End Get
        Set(ByVal value As Short?)
            If Not Object.Equals(m_shtSpecieCode, value) Then
                m_shtSpecieCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("SpecieCode")
            End If
        End Set
    End Property
#End Region

#Region " CypherType "
    Public Property CypherType As String
        Get
            Return m_strCypherType
        End Get
        Set(ByVal value As String)
            ' String comparison here is by value and case-sensitive, so changing only letter case
            ' still marks the record dirty and is written on the next save.
            If Not Object.Equals(m_strCypherType, value) Then
                m_strCypherType = value
                m_blnIsDirty = True
                RaisePropertyChanged("CypherType")
            End If
        End Set
    End Property
#End Region

#Region " ProductTypeID "
    Public Property ProductTypeID As Integer?
        Get
            Return m_intProductTypeID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intProductTypeID, value) Then
                m_intProductTypeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductTypeID")
            End If
        End Set
    End Property
#End Region

#Region " ProductPackagingID "
    Public Property ProductPackagingID As Integer?
        Get
            Return m_intProductPackagingID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intProductPackagingID, value) Then
                m_intProductPackagingID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPackagingID")
            End If
        End Set
    End Property
#End Region

#Region " ProductLocationID "
    Public Property ProductLocationID As Integer?
        Get
            Return m_intProductLocationID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intProductLocationID, value) Then
                m_intProductLocationID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductLocationID")
            End If
        End Set
    End Property
#End Region

#Region " ProductAreaID "
    Public Property ProductAreaID As Integer?
        Get
            Return m_intProductAreaID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intProductAreaID, value) Then
                m_intProductAreaID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductAreaID")
            End If
        End Set
    End Property
#End Region

#Region " CompanyOrderGroupFilterActive "
    Public Property CompanyOrderGroupFilterActive As Boolean
        Get
            Return m_blnCompanyOrderGroupFilterActive
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(m_blnCompanyOrderGroupFilterActive, value) Then
                m_blnCompanyOrderGroupFilterActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOrderGroupFilterActive")
            End If
        End Set
    End Property
#End Region
#End Region

#Region " Protected Constructors "
    ''' <summary>
    ''' Records built here start as new, so their first Save issues an INSERT. The key is Guid.Empty
    ''' until the caller assigns one.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Expects the reader to be positioned on a row whose columns follow the order in Ordinals,
    ''' which holds for commands from CreateSelect. Non-nullable columns are cast directly, so a
    ''' DBNull in one of them throws InvalidCastException. m_blnIsNew is left False, so a loaded
    ''' record updates rather than inserts.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        Me.m_gCompanyOrderGroupFilterID = CType(drReader(Ordinals.CompanyOrderGroupFilterID), Guid)
        Me.m_gCompanyOrderGroupID = CType(drReader(Ordinals.CompanyOrderGroupID), Guid)
        Me.m_intCompanyOrderGroupPriority = CType(drReader(Ordinals.CompanyOrderGroupPriority), Integer)
        Me.m_intCompanyID = CType(drReader(Ordinals.CompanyID), Integer)
        ' IsDBNull is checked first because casting DBNull.Value to Guid? fails; a null column
        ' becomes a Nullable without a value.
        Me.m_gProductCategoryID = If(drReader.IsDBNull(Ordinals.ProductCategoryID), Nothing, CType(drReader(Ordinals.ProductCategoryID), Guid?))
        Me.m_intProductGroupID = If(drReader.IsDBNull(Ordinals.ProductGroupID), Nothing, CType(drReader(Ordinals.ProductGroupID), Integer?))
        Me.m_shtSpecieCode = If(drReader.IsDBNull(Ordinals.SpecieCode), Nothing, CType(drReader(Ordinals.SpecieCode), Short?))
        ' DBNull becomes Nothing before the cast, and CType of Nothing to String stays Nothing.
        Me.m_strCypherType = CType(If(drReader.IsDBNull(Ordinals.CypherType), Nothing, drReader(Ordinals.CypherType)), String)
        Me.m_intProductTypeID = If(drReader.IsDBNull(Ordinals.ProductTypeID), Nothing, CType(drReader(Ordinals.ProductTypeID), Integer?))
        Me.m_intProductPackagingID = If(drReader.IsDBNull(Ordinals.ProductPackagingID), Nothing, CType(drReader(Ordinals.ProductPackagingID), Integer?))
        Me.m_intProductLocationID = If(drReader.IsDBNull(Ordinals.ProductLocationID), Nothing, CType(drReader(Ordinals.ProductLocationID), Integer?))
        Me.m_intProductAreaID = If(drReader.IsDBNull(Ordinals.ProductAreaID), Nothing, CType(drReader(Ordinals.ProductAreaID), Integer?))
        Me.m_blnCompanyOrderGroupFilterActive = CType(drReader(Ordinals.CompanyOrderGroupFilterActive), Boolean)
    End Sub
#End Region

#Region " Property Changed "
    ''' <summary>
    ''' Raised only by the property setters, and only after the backing field already holds the new
    ''' value.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub
#End Region

#Region " Set Parameters "
    Private Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gCompanyOrderGroupFilterID
        scCommand.Parameters(1).Value = Me.m_gCompanyOrderGroupID
        scCommand.Parameters(2).Value = Me.m_intCompanyOrderGroupPriority
        scCommand.Parameters(3).Value = Me.m_intCompanyID
        ' Boxing a Nullable that has a value yields the underlying Guid; empty values are replaced
        ' with DBNull.Value, since ADO.NET does not send Nothing as SQL NULL.
        scCommand.Parameters(4).Value = If(Me.m_gProductCategoryID.HasValue = True, CType(Me.m_gProductCategoryID, Object), DBNull.Value)
        scCommand.Parameters(5).Value = If(Me.m_intProductGroupID.HasValue = True, CType(Me.m_intProductGroupID, Object), DBNull.Value)
        scCommand.Parameters(6).Value = If(Me.m_shtSpecieCode.HasValue = True, CType(Me.m_shtSpecieCode, Object), DBNull.Value)
        scCommand.Parameters(7).Value = If(CObj(Me.m_strCypherType) IsNot Nothing, CType(Me.m_strCypherType, Object), DBNull.Value)
        scCommand.Parameters(8).Value = If(Me.m_intProductTypeID.HasValue = True, CType(Me.m_intProductTypeID, Object), DBNull.Value)
        scCommand.Parameters(9).Value = If(Me.m_intProductPackagingID.HasValue = True, CType(Me.m_intProductPackagingID, Object), DBNull.Value)
        scCommand.Parameters(10).Value = If(Me.m_intProductLocationID.HasValue = True, CType(Me.m_intProductLocationID, Object), DBNull.Value)
        scCommand.Parameters(11).Value = If(Me.m_intProductAreaID.HasValue = True, CType(Me.m_intProductAreaID, Object), DBNull.Value)
        scCommand.Parameters(12).Value = Me.m_blnCompanyOrderGroupFilterActive
    End Sub

    ''' <summary>
    ''' Same values and order as SetParamsInsert, matching CreateUpdate's parameter list. Parameter
    ''' 0 feeds both the SET list and the WHERE clause, so the key column is rewritten with its own
    ''' value.
    ''' </summary>
    Private Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gCompanyOrderGroupFilterID
        scCommand.Parameters(1).Value = Me.m_gCompanyOrderGroupID
        scCommand.Parameters(2).Value = Me.m_intCompanyOrderGroupPriority
        scCommand.Parameters(3).Value = Me.m_intCompanyID
        scCommand.Parameters(4).Value = If(Me.m_gProductCategoryID.HasValue = True, CType(Me.m_gProductCategoryID, Object), DBNull.Value)
        scCommand.Parameters(5).Value = If(Me.m_intProductGroupID.HasValue = True, CType(Me.m_intProductGroupID, Object), DBNull.Value)
        scCommand.Parameters(6).Value = If(Me.m_shtSpecieCode.HasValue = True, CType(Me.m_shtSpecieCode, Object), DBNull.Value)
        scCommand.Parameters(7).Value = If(CObj(Me.m_strCypherType) IsNot Nothing, CType(Me.m_strCypherType, Object), DBNull.Value)
        scCommand.Parameters(8).Value = If(Me.m_intProductTypeID.HasValue = True, CType(Me.m_intProductTypeID, Object), DBNull.Value)
        scCommand.Parameters(9).Value = If(Me.m_intProductPackagingID.HasValue = True, CType(Me.m_intProductPackagingID, Object), DBNull.Value)
        scCommand.Parameters(10).Value = If(Me.m_intProductLocationID.HasValue = True, CType(Me.m_intProductLocationID, Object), DBNull.Value)
        scCommand.Parameters(11).Value = If(Me.m_intProductAreaID.HasValue = True, CType(Me.m_intProductAreaID, Object), DBNull.Value)
        scCommand.Parameters(12).Value = Me.m_blnCompanyOrderGroupFilterActive
    End Sub

    ''' <summary>
    ''' Only the key is needed, because CreateDelete adds a single parameter at index 0.
    ''' </summary>
    Private Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_gCompanyOrderGroupFilterID
    End Sub

    ''' <summary>
    ''' Column positions follow CreateBulkMergeTable; DataRow accepts DBNull.Value for the empty
    ''' nullable fields, which SqlBulkCopy then writes as NULL into #Source.
    ''' </summary>
    Private Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = Me.m_gCompanyOrderGroupFilterID
        drRow(1) = Me.m_gCompanyOrderGroupID
        drRow(2) = Me.m_intCompanyOrderGroupPriority
        drRow(3) = Me.m_intCompanyID
        drRow(4) = If(Me.m_gProductCategoryID.HasValue = True, CType(Me.m_gProductCategoryID, Object), DBNull.Value)
        drRow(5) = If(Me.m_intProductGroupID.HasValue = True, CType(Me.m_intProductGroupID, Object), DBNull.Value)
        drRow(6) = If(Me.m_shtSpecieCode.HasValue = True, CType(Me.m_shtSpecieCode, Object), DBNull.Value)
        drRow(7) = If(CObj(Me.m_strCypherType) IsNot Nothing, CType(Me.m_strCypherType, Object), DBNull.Value)
        drRow(8) = If(Me.m_intProductTypeID.HasValue = True, CType(Me.m_intProductTypeID, Object), DBNull.Value)
        drRow(9) = If(Me.m_intProductPackagingID.HasValue = True, CType(Me.m_intProductPackagingID, Object), DBNull.Value)
        drRow(10) = If(Me.m_intProductLocationID.HasValue = True, CType(Me.m_intProductLocationID, Object), DBNull.Value)
        drRow(11) = If(Me.m_intProductAreaID.HasValue = True, CType(Me.m_intProductAreaID, Object), DBNull.Value)
        drRow(12) = Me.m_blnCompanyOrderGroupFilterActive
    End Sub

    ''' <summary>
    ''' Fills the single column of the table from CreateBulkDeleteTable.
    ''' </summary>
    Private Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = Me.m_gCompanyOrderGroupFilterID
    End Sub
#End Region

#Region " Load By SQL "
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanyOrderGroupFilter)
        ' Passing Nothing for the filters, parameters and sort gives a plain SELECT of every row
        ' in no set order.
        Using scCommand As SqlCommand = DbSmsCompanyOrderGroupFilter.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return DbSmsCompanyOrderGroupFilter.LoadFromCommandList(scCommand)
        End Using
    End Function

    Public Shared Function LoadByID(ByVal gCompanyOrderGroupFilterID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCompanyOrderGroupFilter
        ' The WHERE text uses a parameter rather than the Guid itself, so only the parameter value
        ' differs between calls. The result is Nothing when no row has this ID.
        Using scCommand As SqlCommand = DbSmsCompanyOrderGroupFilter.CreateSelect({"[CompanyOrderGroupFilterID] = @CompanyOrderGroupFilterID"}, {DbSmsCompanyOrderGroupFilter.CreateParam("@CompanyOrderGroupFilterID", SqlDbType.UniqueIdentifier, gCompanyOrderGroupFilterID)}, Nothing, scConnection, stTransaction)
            Return DbSmsCompanyOrderGroupFilter.LoadFromCommand(scCommand)
        End Using
    End Function
#End Region

#Region " Save By SQL "
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' New records are inserted even if never changed. Loaded records are written only when
        ' dirty, and a record that is neither causes no database call.
        If Me.m_blnIsNew = True Then
            Using scCommand As SqlCommand = Me.CreateInsert(scConnection, stTransaction)
                Me.SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                ' Flags are cleared only after ExecuteNonQuery returns; if it throws, the record
                ' keeps its state and a retry takes the same branch.
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        ElseIf Me.m_blnIsDirty = True Then
            Using scCommand As SqlCommand = Me.CreateUpdate(scConnection, stTransaction)
                Me.SetParamsUpdate(scCommand)
                ' The affected row count is not checked, so an UPDATE whose ID no longer exists
                ' finishes quietly and still clears the dirty flag.
                scCommand.ExecuteNonQuery()
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        End If
    End Sub

    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' Deletes by key only. The flags are left as they are, so Save on the same object
        ' afterwards sees a loaded record and issues an UPDATE for a row that is gone, unless a
        ' setter made it dirty and that UPDATE matches nothing.
        If Me.m_blnIsNew = False Then
            Using scCommand As SqlCommand = Me.CreateDelete(scConnection, stTransaction)
                Me.SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only new or dirty records go to the merge, with inserts and updates enabled and deletes off,
    ''' so rows missing from the list stay in the table. With nothing to send, the merge runs
    ''' against an empty #Source and returns all-zero Changes.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbSmsCompanyOrderGroupFilter), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCompanyOrderGroupFilter.Changes
        Dim lnkRecords As LinkedList(Of DbSmsCompanyOrderGroupFilter) = New LinkedList(Of DbSmsCompanyOrderGroupFilter)
        For Each tRecord As DbSmsCompanyOrderGroupFilter In lstRecords
            If tRecord.m_blnIsNew = True OrElse tRecord.m_blnIsDirty = True Then lnkRecords.AddLast(tRecord)
        Next
        Return BulkMerge(lnkRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Sends every record with deletes enabled and no partition fields, making the table equal to
    ''' the list. Example: table rows A, B, C and a list holding a changed A plus a new D gives
    ''' Inserted 1, Updated 1, Deleted 2, Total 4. An empty list deletes every row.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsCompanyOrderGroupFilter), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCompanyOrderGroupFilter.Changes
        Return DbSmsCompanyOrderGroupFilter.BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes by key regardless of the records' flags, including records never saved; the return
    ''' value is the number of table rows removed.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsCompanyOrderGroupFilter), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return DbSmsCompanyOrderGroupFilter.BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' #Source is a session temp table, so every step here must use the same connection and
    ''' transaction. The create step sits outside the Try, so a failed create skips the drop; once
    ''' it exists, the Finally drops it even when the upload or merge fails.
    ''' </summary>
    Private Shared Function BulkMerge(ByVal atRecords As DbSmsCompanyOrderGroupFilter(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean,
            ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As DbSmsCompanyOrderGroupFilter.Changes
        Dim chgResult As DbSmsCompanyOrderGroupFilter.Changes
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            ' The upload must finish before the MERGE runs, because the MERGE reads #Source as its
            ' source.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' Nothing for the partition fields keeps the ON clause to the key alone and makes a
            ' delete-enabled merge cover the whole table.
            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgResult = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            ' Dropping here lets the next bulk call on this connection create #Source again;
            ' CREATE TABLE fails while a table of that name still exists in the session.
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        ' Reached only when the merge succeeded. Every record sent is marked saved, including
        ' those the MERGE left alone because they already matched the table.
        For Each tRecord As DbSmsCompanyOrderGroupFilter In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next
        Return chgResult
    End Function

    ''' <summary>
    ''' Uses the one-column #Source layout, so it cannot share a live #Source with a merge on the
    ''' same connection.
    ''' </summary>
    Private Shared Function BulkDelete(ByVal atRecords As DbSmsCompanyOrderGroupFilter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Dim drRow As DataRow
            Using dtTable As DataTable = CreateBulkDeleteTable()
                For Each tRecord As DbSmsCompanyOrderGroupFilter In atRecords
                    drRow = dtTable.NewRow()
                    tRecord.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next
                ' Passing the caller's transaction keeps the bulk copy inside it; SqlBulkCopy
                ' needs a transaction when the connection has one open.
                Using scBulkCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"
                    ' Mapping by column name makes the DataTable's column order irrelevant; only
                    ' the names must match #Source.
                    For Each tColumn As DataColumn In dtTable.Columns : scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName)) : Next
                    scBulkCopy.WriteToServer(dtTable)
                End Using
            End Using
            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Returns rows actually deleted. Example: three records where one ID is not in the
                ' table returns 2.
                Return scCommand.ExecuteNonQuery()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Counts rows of the MERGE OUTPUT by action text. Matched rows skipped by the update condition
    ''' produce no output row, so Updated can be lower than the number of records sent.
    ''' </summary>
    Private Shared Function ProcessMerge(ByVal atRecords As DbSmsCompanyOrderGroupFilter(), ByVal scMerge As SqlCommand,
            ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As DbSmsCompanyOrderGroupFilter.Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                Do While drReader.Read()
                    ' OUTPUT $action returns INSERT, UPDATE or DELETE; lower-casing matches the
                    ' Case labels, and any other text is not counted.
                    Select Case CType(drReader(0), String).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return New DbSmsCompanyOrderGroupFilter.Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Rows are added in array order, so the IDENTITY column in #Source numbers the records from 0
    ''' in that same order.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbSmsCompanyOrderGroupFilter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim drRow As DataRow
        Using dtTable As DataTable = CreateBulkMergeTable()
            For Each tRecord As DbSmsCompanyOrderGroupFilter In atRecords
                drRow = dtTable.NewRow()
                tRecord.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next
            Using scBulkCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"
                ' Only the 13 data columns are mapped, so __RecordIndex__ is left to its IDENTITY
                ' default.
                For Each tColumn As DataColumn In dtTable.Columns : scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName)) : Next
                scBulkCopy.WriteToServer(dtTable)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Column types mirror the SetParams SqlDbType choices. __RecordIndex__ BIGINT IDENTITY(0, 1)
    ''' numbers uploaded rows from 0 and is returned through the MERGE OUTPUT clause.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Const strSQL As String = "CREATE TABLE [#Source] ([CompanyOrderGroupFilterID] UNIQUEIDENTIFIER, [CompanyOrderGroupID] UNIQUEIDENTIFIER, [CompanyOrderGroupPriority] INT, [CompanyID] INT, [ProductCategoryID] UNIQUEIDENTIFIER, [ProductGroupID] INT, [SpecieCode] SMALLINT, [CypherType] VARCHAR(MAX), [ProductTypeID] INT, [ProductPackagingID] INT, [ProductLocationID] INT, [ProductAreaID] INT, [CompanyOrderGroupFilterActive] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1))"
        Using scCreate As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCreate.CommandTimeout = 30000
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Single-column layout matching CreateBulkDeleteTable; BulkDelete joins on it.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Const strSQL As String = "CREATE TABLE [#Source] ([CompanyOrderGroupFilterID] UNIQUEIDENTIFIER)"
        Using scCreate As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCreate.CommandTimeout = 30000
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Drops the temp table whichever layout created it, since both use the name #Source.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Const strSQL As String = "DROP TABLE [#Source]"
        Using scDrop As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scDrop.CommandTimeout = 30000
            scDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names must match #Source exactly for the name-based bulk copy mappings; the types
    ''' match the .NET types the SetRowMerge values carry.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("CompanyOrderGroupFilters")
        dtTable.Columns.Add("CompanyOrderGroupFilterID", GetType(Guid))
        dtTable.Columns.Add("CompanyOrderGroupID", GetType(Guid))
        dtTable.Columns.Add("CompanyOrderGroupPriority", GetType(Integer))
        dtTable.Columns.Add("CompanyID", GetType(Integer))
        dtTable.Columns.Add("ProductCategoryID", GetType(Guid))
        dtTable.Columns.Add("ProductGroupID", GetType(Integer))
        dtTable.Columns.Add("SpecieCode", GetType(Short))
        dtTable.Columns.Add("CypherType", GetType(String))
        dtTable.Columns.Add("ProductTypeID", GetType(Integer))
        dtTable.Columns.Add("ProductPackagingID", GetType(Integer))
        dtTable.Columns.Add("ProductLocationID", GetType(Integer))
        dtTable.Columns.Add("ProductAreaID", GetType(Integer))
        dtTable.Columns.Add("CompanyOrderGroupFilterActive", GetType(Boolean))
        Return dtTable
    End Function

    ''' <summary>
    ''' Holds only the key column that CreateBulkDelete joins on.
    ''' </summary>
    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("CompanyOrderGroupFilters")
        dtTable.Columns.Add("CompanyOrderGroupFilterID", GetType(Guid))
        Return dtTable
    End Function

    ''' <summary>
    ''' Reads at most the first row, ignoring any more, and returns Nothing for an empty result.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsCompanyOrderGroupFilter
        Dim tRecord As DbSmsCompanyOrderGroupFilter = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() = True Then
                    tRecord = New DbSmsCompanyOrderGroupFilter(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return tRecord
    End Function

    ''' <summary>
    ''' Builds one record per row in reader order; an empty result gives an empty list, not Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsCompanyOrderGroupFilter)
        Dim lstRecords As New List(Of DbSmsCompanyOrderGroupFilter)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                Do While drReader.Read() = True
                    lstRecords.Add(New DbSmsCompanyOrderGroupFilter(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Sets the SQL type explicitly instead of inferring it from objValue.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' astrWhere and astrSort are raw SQL text joined into the statement, so values belong in
    ''' aspParams, not in the clause strings.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT [CompanyOrderGroupFilterID], [CompanyOrderGroupID], [CompanyOrderGroupPriority], [CompanyID], [ProductCategoryID], [ProductGroupID], [SpecieCode], [CypherType], [ProductTypeID], [ProductPackagingID], [ProductLocationID], [ProductAreaID], [CompanyOrderGroupFilterActive]" & ControlChars.CrLf &
                "FROM [CompanyOrderGroupFilters]"
        ' Each clause is wrapped in parentheses and joined with AND. Example: {"A = 1", "B = 2 OR
        ' C = 3"} gives WHERE (A = 1) AND (B = 2 OR C = 3), keeping the OR inside its own group.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strSQL &= ControlChars.CrLf & "WHERE (" & String.Join(")" & ControlChars.CrLf & "AND (", astrWhere) & ")"
        ' Example: {"[CompanyID]", "[CompanyOrderGroupPriority] DESC"} gives ORDER BY [CompanyID],
        ' [CompanyOrderGroupPriority] DESC.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then strSQL &= ControlChars.CrLf & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = 30000
        ' The parameters are added to this command, so the same SqlParameter objects cannot be
        ' reused on a second command while this one holds them.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    ''' <summary>
    ''' Adds the parameters without values, so SetParamsInsert must fill all 13 by index before the
    ''' command runs.
    ''' </summary>
    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Const strSQL As String = "INSERT INTO [CompanyOrderGroupFilters] ([CompanyOrderGroupFilterID], [CompanyOrderGroupID], [CompanyOrderGroupPriority], [CompanyID], [ProductCategoryID], [ProductGroupID], [SpecieCode], [CypherType], [ProductTypeID], [ProductPackagingID], [ProductLocationID], [ProductAreaID], [CompanyOrderGroupFilterActive])" & ControlChars.CrLf &
                "VALUES (@CompanyOrderGroupFilterID, @CompanyOrderGroupID, @CompanyOrderGroupPriority, @CompanyID, @ProductCategoryID, @ProductGroupID, @SpecieCode, @CypherType, @ProductTypeID, @ProductPackagingID, @ProductLocationID, @ProductAreaID, @CompanyOrderGroupFilterActive)"
        Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = 30000
        scCommand.Parameters.Add("@CompanyOrderGroupFilterID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@CompanyOrderGroupID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@CompanyOrderGroupPriority", SqlDbType.Int)
        scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductCategoryID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@ProductGroupID", SqlDbType.Int)
        scCommand.Parameters.Add("@SpecieCode", SqlDbType.SmallInt)
        ' No size is given, so the parameter size comes from the length of the value assigned.
        scCommand.Parameters.Add("@CypherType", SqlDbType.VarChar)
        scCommand.Parameters.Add("@ProductTypeID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductPackagingID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductLocationID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductAreaID", SqlDbType.Int)
        scCommand.Parameters.Add("@CompanyOrderGroupFilterActive", SqlDbType.Bit)
        Return scCommand
    End Function

    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Const strSQL As String = "UPDATE [CompanyOrderGroupFilters]" & ControlChars.CrLf &
                "SET [CompanyOrderGroupFilterID] = @CompanyOrderGroupFilterID, [CompanyOrderGroupID] = @CompanyOrderGroupID, [CompanyOrderGroupPriority] = @CompanyOrderGroupPriority, [CompanyID] = @CompanyID, [ProductCategoryID] = @ProductCategoryID, [ProductGroupID] = @ProductGroupID, [SpecieCode] = @SpecieCode, [CypherType] = @CypherType, [ProductTypeID] = @ProductTypeID, [ProductPackagingID] = @ProductPackagingID, [ProductLocationID] = @ProductLocationID, [ProductAreaID] = @ProductAreaID, [CompanyOrderGroupFilterActive] = @CompanyOrderGroupFilterActive" & ControlChars.CrLf &
                "WHERE [CompanyOrderGroupFilterID] = @CompanyOrderGroupFilterID"
        Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = 30000
        scCommand.Parameters.Add("@CompanyOrderGroupFilterID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@CompanyOrderGroupID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@CompanyOrderGroupPriority", SqlDbType.Int)
        scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductCategoryID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@ProductGroupID", SqlDbType.Int)
        scCommand.Parameters.Add("@SpecieCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@CypherType", SqlDbType.VarChar)
        scCommand.Parameters.Add("@ProductTypeID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductPackagingID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductLocationID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductAreaID", SqlDbType.Int)
        scCommand.Parameters.Add("@CompanyOrderGroupFilterActive", SqlDbType.Bit)
        Return scCommand
    End Function

    ''' <summary>
    ''' Deletes at most one row, the one whose key matches the single parameter SetParamsDelete
    ''' fills.
    ''' </summary>
    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Const strSQL As String = "DELETE FROM [CompanyOrderGroupFilters]" & ControlChars.CrLf &
                "WHERE [CompanyOrderGroupFilterID] = @CompanyOrderGroupFilterID"
        Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = 30000
        scCommand.Parameters.Add("@CompanyOrderGroupFilterID", SqlDbType.UniqueIdentifier)
        Return scCommand
    End Function

    ''' <summary>
    ''' Builds the MERGE text from flags. The WHEN clauses appear in order insert, delete, update,
    ''' and each is left out when its flag is False.
    ''' </summary>
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(),
            ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The OUTPUT rows go into a table variable and are then selected, so ProcessMerge reads
        ' them as an ordinary result set.
        Dim strSQL As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & ControlChars.CrLf &
                "MERGE INTO [CompanyOrderGroupFilters] AS d" & ControlChars.CrLf &
                "USING [#Source] AS s" & ControlChars.CrLf &
                "ON (d.[CompanyOrderGroupFilterID] = s.[CompanyOrderGroupFilterID])" & ControlChars.CrLf
        ' Partition fields narrow the match to rows equal on both the key and each field. Each
        ' name is placed between brackets unescaped, so names must be plain column names.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSQL &= "AND (" & String.Join(") AND (",
                astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = s.[" & strField & "]").ToArray()) & ")" & ControlChars.CrLf
        End If

        ' Inserts every #Source row whose key is not in the table, taking all 13 columns from the
        ' source row.
        If blnInsert = True Then
            strSQL &= "WHEN NOT MATCHED BY TARGET" & ControlChars.CrLf &
                "    THEN INSERT ([CompanyOrderGroupFilterID], [CompanyOrderGroupID], [CompanyOrderGroupPriority], [CompanyID], [ProductCategoryID], [ProductGroupID], [SpecieCode], [CypherType], [ProductTypeID], [ProductPackagingID], [ProductLocationID], [ProductAreaID], [CompanyOrderGroupFilterActive])" & ControlChars.CrLf &
                "    VALUES (s.[CompanyOrderGroupFilterID], s.[CompanyOrderGroupID], s.[CompanyOrderGroupPriority], s.[CompanyID], s.[ProductCategoryID], s.[ProductGroupID], s.[SpecieCode], s.[CypherType], s.[ProductTypeID], s.[ProductPackagingID], s.[ProductLocationID], s.[ProductAreaID], s.[CompanyOrderGroupFilterActive])" & ControlChars.CrLf
        End If

        If blnDelete = True Then
            ' With partition fields, only table rows whose fields equal parameters named @ plus
            ' each field are deleted, so a command built that way needs those parameters added
            ' before it runs; every caller shown passes Nothing.
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (",
                    astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = @" & strField).ToArray()) & ")" & ControlChars.CrLf
            Else
                ' Without partition fields, every table row whose key is absent from #Source is
                ' deleted.
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & ControlChars.CrLf
            End If
            strSQL &= "    THEN DELETE" & ControlChars.CrLf
        End If

        If blnUpdate = True Then
            ' Each column test is a null-safe inequality: NULL equal to NULL counts as unchanged,
            ' and NULL against a value counts as changed. Example: a ProductGroupID that is NULL
            ' in both rows and a Priority of 5 in both skips the row, so it produces no output.
            ' CypherType is compared in the database default collation because the temp table's
            ' column takes the tempdb collation. If a key occurs twice in #Source and matches a
            ' table row, the MERGE raises an error.
            strSQL &= "WHEN MATCHED AND ((NOT ((d.[CompanyOrderGroupFilterID] IS NOT NULL AND s.[CompanyOrderGroupFilterID] IS NOT NULL AND d.[CompanyOrderGroupFilterID] = s.[CompanyOrderGroupFilterID]) OR (d.[CompanyOrderGroupFilterID] IS NULL AND s.[CompanyOrderGroupFilterID] IS NULL))) OR (NOT ((d.[CompanyOrderGroupID] IS NOT NULL AND s.[CompanyOrderGroupID] IS NOT NULL AND d.[CompanyOrderGroupID] = s.[CompanyOrderGroupID]) OR (d.[CompanyOrderGroupID] IS NULL AND s.[CompanyOrderGroupID] IS NULL))) OR (NOT ((d.[CompanyOrderGroupPriority] IS NOT NULL AND s.[CompanyOrderGroupPriority] IS NOT NULL AND d.[CompanyOrderGroupPriority] = s.[CompanyOrderGroupPriority]) OR (d.[CompanyOrderGroupPriority] IS NULL AND s.[CompanyOrderGroupPriority] IS NULL))) OR (NOT ((d.[CompanyID] IS NOT NULL AND s.[CompanyID] IS NOT NULL AND d.[CompanyID] = s.[CompanyID]) OR (d.[CompanyID] IS NULL AND s.[CompanyID] IS NULL))) OR (NOT ((d.[ProductCategoryID] IS NOT NULL AND s.[ProductCategoryID] IS NOT NULL AND d.[ProductCategoryID] = s.[ProductCategoryID]) OR (d.[ProductCategoryID] IS NULL AND s.[ProductCategoryID] IS NULL))) OR (NOT ((d.[ProductGroupID] IS NOT NULL AND s.[ProductGroupID] IS NOT NULL AND d.[ProductGroupID] = s.[ProductGroupID]) OR (d.[ProductGroupID] IS NULL AND s.[ProductGroupID] IS NULL))) OR (NOT ((d.[SpecieCode] IS NOT NULL AND s.[SpecieCode] IS NOT NULL AND d.[SpecieCode] = s.[SpecieCode]) OR (d.[SpecieCode] IS NULL AND s.[SpecieCode] IS NULL))) OR (NOT ((d.[CypherType] IS NOT NULL AND s.[CypherType] IS NOT NULL AND d.[CypherType] COLLATE DATABASE_DEFAULT = s.[CypherType] COLLATE DATABASE_DEFAULT) OR (d.[CypherType] IS NULL AND s.[CypherType] IS NULL))) OR (NOT ((d.[ProductTypeID] IS NOT NULL AND s.[ProductTypeID] IS NOT NULL AND d.[ProductTypeID] = s.[ProductTypeID]) OR (d.[ProductTypeID] IS NULL AND s.[ProductTypeID] IS NULL))) OR (NOT ((d.[ProductPackagingID] IS NOT NULL AND s.[ProductPackagingID] IS NOT NULL AND d.[ProductPackagingID] = s.[ProductPackagingID]) OR (d.[ProductPackagingID] IS NULL AND s.[ProductPackagingID] IS NULL))) OR (NOT ((d.[ProductLocationID] IS NOT NULL AND s.[ProductLocationID] IS NOT NULL AND d.[ProductLocationID] = s.[ProductLocationID]) OR (d.[ProductLocationID] IS NULL AND s.[ProductLocationID] IS NULL))) OR (NOT ((d.[ProductAreaID] IS NOT NULL AND s.[ProductAreaID] IS NOT NULL AND d.[ProductAreaID] = s.[ProductAreaID]) OR (d.[ProductAreaID] IS NULL AND s.[ProductAreaID] IS NULL))) OR (NOT ((d.[CompanyOrderGroupFilterActive] IS NOT NULL AND s.[CompanyOrderGroupFilterActive] IS NOT NULL AND d.[CompanyOrderGroupFilterActive] = s.[CompanyOrderGroupFilterActive]) OR (d.[CompanyOrderGroupFilterActive] IS NULL AND s.[CompanyOrderGroupFilterActive] IS NULL))))" & ControlChars.CrLf &
                "    THEN UPDATE SET d.[CompanyOrderGroupFilterID] = s.[CompanyOrderGroupFilterID], d.[CompanyOrderGroupID] = s.[CompanyOrderGroupID], d.[CompanyOrderGroupPriority] = s.[CompanyOrderGroupPriority], d.[CompanyID] = s.[CompanyID], d.[ProductCategoryID] = s.[ProductCategoryID], d.[ProductGroupID] = s.[ProductGroupID], d.[SpecieCode] = s.[SpecieCode], d.[CypherType] = s.[CypherType], d.[ProductTypeID] = s.[ProductTypeID], d.[ProductPackagingID] = s.[ProductPackagingID], d.[ProductLocationID] = s.[ProductLocationID], d.[ProductAreaID] = s.[ProductAreaID], d.[CompanyOrderGroupFilterActive] = s.[CompanyOrderGroupFilterActive]" & ControlChars.CrLf
        End If
        ' OUTPUT is required, since the final SELECT returns the action rows that ProcessMerge
        ' counts.
        strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & ControlChars.CrLf &
            "SELECT * FROM @Output"
        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = 30000}
    End Function

    ''' <summary>
    ''' Removes table rows whose key appears in #Source; #Source keys with no table row are ignored.
    ''' </summary>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Const strSQL As String = "DELETE d" & ControlChars.CrLf &
                "FROM [CompanyOrderGroupFilters] d" & ControlChars.CrLf &
                "INNER JOIN [#Source] s ON d.[CompanyOrderGroupFilterID] = s.[CompanyOrderGroupFilterID]"
        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = 30000}
    End Function

    Public Shared Function LoadAllActive(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanyOrderGroupFilter)
        ' The filter is a fixed literal, so no parameters are needed; inactive filters are
        ' excluded from the result.
        Using scCommand As SqlCommand = DbSmsCompanyOrderGroupFilter.CreateSelect({"[CompanyOrderGroupFilterActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return DbSmsCompanyOrderGroupFilter.LoadFromCommandList(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadAllActiveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyOrderGroupFilter))
        ' Same query as LoadAllActive, read through the async reader path.
        Using scCommand As SqlCommand = DbSmsCompanyOrderGroupFilter.CreateSelect({"[CompanyOrderGroupFilterActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return Await DbSmsCompanyOrderGroupFilter.LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Changes Structure "
    ''' <summary>
    ''' Result of a bulk merge. Total is computed once in the constructor, so it no longer matches
    ''' the other fields if they are changed afterwards.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            ' Example: 2 inserted, 3 updated, 1 deleted gives Total 6.
            Me.Total = intInserted + intUpdated + intDeleted
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted
        End Sub
    End Structure
#End Region

#Region " Async Functions "
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyOrderGroupFilter))
        ' The command stays alive until the awaited read finishes, because the Using block
        ' encloses the Await.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(ByVal gCompanyOrderGroupFilterID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyOrderGroupFilter)
        ' Returns Nothing when no row has this ID, as LoadByID does.
        Using scCommand As SqlCommand = CreateSelect({"[CompanyOrderGroupFilterID] = @CompanyOrderGroupFilterID"}, {CreateParam("@CompanyOrderGroupFilterID", SqlDbType.UniqueIdentifier, gCompanyOrderGroupFilterID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same branching and flag handling as Save; the flags change only after the awaited command
    ''' completes without an exception.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew = True Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                Me.SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty = True Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                Me.SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' As with Delete, records that are still new are skipped and the flags are not changed.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew = False Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                Me.SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Filters to new or dirty records as Save does, then merges with deletes off.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsCompanyOrderGroupFilter), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lnkRecords As LinkedList(Of DbSmsCompanyOrderGroupFilter) = New LinkedList(Of DbSmsCompanyOrderGroupFilter)
        For Each tRecord As DbSmsCompanyOrderGroupFilter In lstRecords
            If tRecord.m_blnIsNew = True OrElse tRecord.m_blnIsDirty = True Then lnkRecords.AddLast(tRecord)
        Next
        Return Await BulkMergeAsync(lnkRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes every table row missing from the list, as Sync does; an empty list clears the table.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsCompanyOrderGroupFilter), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyOrderGroupFilter.Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsCompanyOrderGroupFilter), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Only the create, the merge and the reading of its output are awaited; the bulk upload and
    ''' the drop in the Finally block run synchronously on the calling thread.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(ByVal atRecords As DbSmsCompanyOrderGroupFilter(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean,
            ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of DbSmsCompanyOrderGroupFilter.Changes)
        Dim chgResult As DbSmsCompanyOrderGroupFilter.Changes
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            ' Synchronous upload shared with BulkMerge; it blocks until WriteToServer returns.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgResult = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            ' The synchronous drop is used here too, so #Source is removed before the flags are
            ' reset.
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        For Each tRecord As DbSmsCompanyOrderGroupFilter In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next
        Return chgResult
    End Function

    ''' <summary>
    ''' Same steps as BulkDelete with an awaited create and final DELETE; the bulk copy and the drop
    ''' stay synchronous.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(ByVal atRecords As DbSmsCompanyOrderGroupFilter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Dim drRow As DataRow
            Using dtTable As DataTable = CreateBulkDeleteTable()
                For Each tRecord As DbSmsCompanyOrderGroupFilter In atRecords
                    drRow = dtTable.NewRow()
                    tRecord.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next
                Using scBulkCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"
                    For Each tColumn As DataColumn In dtTable.Columns : scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(tColumn.ColumnName, tColumn.ColumnName)) : Next
                    scBulkCopy.WriteToServer(dtTable)
                End Using
            End Using
            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Returning from inside the Try still runs the Finally, so #Source is dropped
                ' after the count is read.
                Return Await scCommand.ExecuteNonQueryAsync()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Async version of ProcessMerge; the action text is matched and counted the same way.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(ByVal atRecords As DbSmsCompanyOrderGroupFilter(), ByVal scMerge As SqlCommand,
            ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of DbSmsCompanyOrderGroupFilter.Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                Do While Await drReader.ReadAsync()
                    Select Case CType(drReader(0), String).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return New DbSmsCompanyOrderGroupFilter.Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Same DDL as CreateMergeSourceTempTable; the two must stay identical or the sync and async
    ''' merges would upload into different layouts.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Const strSQL As String = "CREATE TABLE [#Source] ([CompanyOrderGroupFilterID] UNIQUEIDENTIFIER, [CompanyOrderGroupID] UNIQUEIDENTIFIER, [CompanyOrderGroupPriority] INT, [CompanyID] INT, [ProductCategoryID] UNIQUEIDENTIFIER, [ProductGroupID] INT, [SpecieCode] SMALLINT, [CypherType] VARCHAR(MAX), [ProductTypeID] INT, [ProductPackagingID] INT, [ProductLocationID] INT, [ProductAreaID] INT, [CompanyOrderGroupFilterActive] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1))"
        Using scCreate As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCreate.CommandTimeout = 30000
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Same one-column DDL as CreateDeleteSourceTempTable.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Const strSQL As String = "CREATE TABLE [#Source] ([CompanyOrderGroupFilterID] UNIQUEIDENTIFIER)"
        Using scCreate As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCreate.CommandTimeout = 30000
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Drops #Source with an awaited command; the async bulk methods above use the synchronous
    ''' DropSourceTempTable.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Const strSQL As String = "DROP TABLE [#Source]"
        Using scDrop As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scDrop.CommandTimeout = 30000
            Await scDrop.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Reads only the first row and returns Nothing when the result is empty, as LoadFromCommand
    ''' does.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsCompanyOrderGroupFilter)
        Dim tRecord As DbSmsCompanyOrderGroupFilter = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() = True Then
                    tRecord = New DbSmsCompanyOrderGroupFilter(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return tRecord
    End Function

    ''' <summary>
    ''' Builds one record per row in reader order; an empty result yields an empty list.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsCompanyOrderGroupFilter))
        Dim lstRecords As New List(Of DbSmsCompanyOrderGroupFilter)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                Do While Await drReader.ReadAsync() = True
                    lstRecords.Add(New DbSmsCompanyOrderGroupFilter(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

#End Region

End Class
End Namespace
