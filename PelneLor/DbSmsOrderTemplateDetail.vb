' Maps rows of the OrderTemplatesDetails table, keyed by the pair OrderTemplateID and ProductID,
' to objects that raise change notifications and track whether they are new or edited.
' Single-record calls build parameterised INSERT, UPDATE or DELETE commands and fill their
' parameters by position from the fields. List calls copy records into a session temp table named
' #Source with SqlBulkCopy, run one MERGE or joined DELETE against it, then drop it. The temp
' table must be created before the upload and dropped afterwards, so only one bulk operation can
' use a connection at a time. Every synchronous path has an Async twin that follows the same steps
' with awaited calls.
Imports System.Data.SqlClient
Imports System.ComponentModel

''' <summary>
''' Each instance holds one row; m_blnIsNew and m_blnIsDirty decide whether the single-record Save
''' inserts, updates or does nothing, and a successful bulk merge clears both flags on every record
''' passed in.
''' </summary>
Public Class DbSmsOrderTemplateDetail
    Implements INotifyPropertyChanged

#Region "Members"

    ''' <summary>
    ''' Assigned to SqlCommand.CommandTimeout, which counts seconds, so every command built here may
    ''' run for 30000 s, about 8 h 20 min, before timing out.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Name of the extra bit column shared by the merge DataTable and #Source; the MERGE updates a
    ''' matched row only when this column is 1 for its source row.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracketed column names in the same order as the SELECT list, the reader ordinals 0 to 6 and
    ''' the parameter positions; FieldLengths and FieldPrecisions are read by the same index.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields() As String = {
        "[OrderTemplateID]", _
        "[ProductID]", _
        "[OrderTemplateQty]", _
        "[OrderTemplatePrice]", _
        "[OrderTemplateNote]", _
        "[OrderTemplateItemType]", _
        "[OrderTemplatesOrder]"
    }

    ''' <summary>
    ''' Entry i is the maximum length recorded for column i of EscapedSelectFields; Nothing means no
    ''' limit is recorded, so only OrderTemplateItemType at index 5 carries a length of 50.
    ''' </summary>
    Public Shared ReadOnly FieldLengths() As Integer? = {
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        50, _
        Nothing
    }

    ''' <summary>
    ''' Runs in parallel with EscapedSelectFields; no column here has a precision recorded.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions() As Integer? = {
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing
    }

    ''' <summary>
    ''' Same limit as FieldLengths(5); neither the setter nor the parameter code checks it, so
    ''' longer text reaches the database as is.
    ''' </summary>
    Public Shared ReadOnly FieldLength_OrderTemplateItemType As Integer = 50

#Region "Class Variables"

    Private m_intOrderTemplateID As Integer
    Private m_intProductID As Integer
    Private m_decOrderTemplateQty As Decimal
    Private m_decOrderTemplatePrice As Decimal
    Private m_strOrderTemplateNote As String
    Private m_strOrderTemplateItemType As String
    ''' <summary>
    ''' Nullable so a NULL OrderTemplatesOrder survives a load and is written back as DBNull by the
    ''' parameter and row fillers.
    ''' </summary>
    Private m_intOrderTemplatesOrder As Integer?
    ''' <summary>
    ''' True only after the public parameterless constructor; objects built from a reader start
    ''' False, so their first Save runs UPDATE rather than INSERT.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by the five non-key setters and cleared after any successful save; also copied into the
    ''' __MODIFIED__ column so the bulk MERGE can skip unchanged rows.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Properties"

    ''' <summary>
    ''' Key setters raise PropertyChanged but leave m_blnIsDirty alone; since UPDATE and DELETE
    ''' locate the row by the current key values, changing a key on a loaded record points later
    ''' saves at the row with the new keys.
    ''' </summary>
    Public Property OrderTemplateID() As Integer
        Get
            Return m_intOrderTemplateID
        End Get
        Set(ByVal value As Integer)
            ' Object.Equals on the boxed values means assigning the value already held raises no
            ' event, e.g. setting 7 when the field is 7.
            If Not Object.Equals(m_intOrderTemplateID, value) Then
                m_intOrderTemplateID = value
                RaisePropertyChanged("OrderTemplateID")
            End If
        End Set
    End Property

    Public Property ProductID() As Integer
        Get
            Return m_intProductID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intProductID, value) Then
                m_intProductID = value
                RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    Public Property OrderTemplateQty() As Decimal
        Get
            Return m_decOrderTemplateQty
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality is numeric, so changing 5.00 to 5.0 counts as no change and leaves
            ' the record clean; any real change marks it dirty so Save issues an UPDATE.
            If Not Object.Equals(m_decOrderTemplateQty, value) Then
                m_decOrderTemplateQty = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTemplateQty")
            End If
        End Set
    End Property

    Public Property OrderTemplatePrice() As Decimal
        Get
            Return m_decOrderTemplatePrice
        End Get
        Set(ByVal value As Decimal)
            ' Values are stored unrounded here; they are only limited when sent as SMALLMONEY,
            ' where numbers outside that type's range make the command fail.
            If Not Object.Equals(m_decOrderTemplatePrice, value) Then
                m_decOrderTemplatePrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTemplatePrice")
            End If
        End Set
    End Property

    Public Property OrderTemplateNote() As String
        Get
            Return m_strOrderTemplateNote
        End Get
        Set(ByVal value As String)
            ' String comparison through Object.Equals is ordinal and case-sensitive, so "abc" to
            ' "ABC" marks the record dirty, while Nothing to Nothing does not.
            If Not Object.Equals(m_strOrderTemplateNote, value) Then
                m_strOrderTemplateNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTemplateNote")
            End If
        End Set
    End Property

    Public Property OrderTemplateItemType() As String
        Get
            Return m_strOrderTemplateItemType
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing here is kept as Nothing and later sent as DBNull, not as an empty
            ' string.
            If Not Object.Equals(m_strOrderTemplateItemType, value) Then
                m_strOrderTemplateItemType = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTemplateItemType")
            End If
        End Set
    End Property

    Public Property OrderTemplatesOrder() As Integer?
        Get
            Return m_intOrderTemplatesOrder
        End Get
        Set(ByVal value As Integer?)
            ' Comparing boxed Integer? values treats Nothing and Nothing as equal but Nothing and
            ' 0 as different, so clearing a value of 0 marks the record dirty.
            If Not Object.Equals(m_intOrderTemplatesOrder, value) Then
                m_intOrderTemplatesOrder = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTemplatesOrder")
            End If
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Only this constructor marks the record new, so the first Save of an object built in code
    ''' runs INSERT.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads fixed ordinals 0 to 6, which only line up with commands whose column list matches
    ''' CreateSelect; the record is not new and not dirty, so Save does nothing until a non-key
    ''' property changes.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        m_intOrderTemplateID = drReader(0)
        m_intProductID = drReader(1)
        m_decOrderTemplateQty = drReader(2)
        m_decOrderTemplatePrice = drReader(3)
        m_strOrderTemplateNote = drReader(4)
        ' A NULL item type becomes Nothing instead of DBNull, which could not be stored in the
        ' String field.
        m_strOrderTemplateItemType = If(drReader.IsDBNull(5), Nothing, drReader(5))
        ' CType(Nothing, Integer?) forces the If to yield Integer?; with a bare Nothing the result
        ' type would be Integer and NULL would turn into 0.
        m_intOrderTemplatesOrder = If(drReader.IsDBNull(6), CType(Nothing, Integer?), CInt(drReader(6)))
    End Sub

    ''' <summary>
    ''' Reads result sets whose columns appear in any order; an ordinal of -1 means the column was
    ''' not found, and the field then keeps its default (0 or Nothing).
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        If oOrdinals.FieldOrderTemplateID > -1 Then
            m_intOrderTemplateID = drReader(oOrdinals.FieldOrderTemplateID)
        End If

        If oOrdinals.FieldProductID > -1 Then
            m_intProductID = drReader(oOrdinals.FieldProductID)
        End If

        If oOrdinals.FieldOrderTemplateQty > -1 Then
            m_decOrderTemplateQty = drReader(oOrdinals.FieldOrderTemplateQty)
        End If

        If oOrdinals.FieldOrderTemplatePrice > -1 Then
            m_decOrderTemplatePrice = drReader(oOrdinals.FieldOrderTemplatePrice)
        End If

        If oOrdinals.FieldOrderTemplateNote > -1 Then
            m_strOrderTemplateNote = drReader(oOrdinals.FieldOrderTemplateNote)
        End If

        If oOrdinals.FieldOrderTemplateItemType > -1 Then
            m_strOrderTemplateItemType = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateItemType), Nothing, drReader(oOrdinals.FieldOrderTemplateItemType))
        End If

        If oOrdinals.FieldOrderTemplatesOrder > -1 Then
            m_intOrderTemplatesOrder = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplatesOrder), CType(Nothing, Integer?), CInt(drReader(oOrdinals.FieldOrderTemplatesOrder)))
        End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Handlers run synchronously inside the setter, after the field already holds the new value.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Fills parameters by position, so the order must match the Add order in CreateInsert: 0
    ''' OrderTemplateID, 1 ProductID, 2 Qty, 3 Price, 4 Note, 5 ItemType, 6 TemplatesOrder.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        With scCommand.Parameters
            .Item(0).Value = m_intOrderTemplateID
            .Item(1).Value = m_intProductID
            .Item(2).Value = m_decOrderTemplateQty
            .Item(3).Value = m_decOrderTemplatePrice
            .Item(4).Value = m_strOrderTemplateNote
            ' If with two operands returns DBNull.Value when the string is Nothing, so ADO.NET
            ' sends SQL NULL rather than omitting the value.
            .Item(5).Value = If(m_strOrderTemplateItemType, DBNull.Value)
            .Item(6).Value = If(m_intOrderTemplatesOrder, DBNull.Value)
        End With
    End Sub

    ''' <summary>
    ''' The UPDATE text lists the SET columns before the keys, but SQL binds by name; only the
    ''' positions here must match the Add order in CreateUpdate.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        With scCommand.Parameters
            .Item(0).Value = m_intOrderTemplateID
            .Item(1).Value = m_intProductID
            .Item(2).Value = m_decOrderTemplateQty
            .Item(3).Value = m_decOrderTemplatePrice
            .Item(4).Value = m_strOrderTemplateNote
            .Item(5).Value = If(m_strOrderTemplateItemType, DBNull.Value)
            .Item(6).Value = If(m_intOrderTemplatesOrder, DBNull.Value)
        End With
    End Sub

    ''' <summary>
    ''' Only the two key parameters exist on the DELETE command, so only positions 0 and 1 are
    ''' filled.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        With scCommand.Parameters
            .Item(0).Value = m_intOrderTemplateID
            .Item(1).Value = m_intProductID
        End With
    End Sub

    ''' <summary>
    ''' Column indexes follow the order of CreateBulkMergeTable; index 7 is the __MODIFIED__ flag
    ''' column.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = m_intOrderTemplateID
        drRow(1) = m_intProductID
        drRow(2) = m_decOrderTemplateQty
        drRow(3) = m_decOrderTemplatePrice
        drRow(4) = m_strOrderTemplateNote
        drRow(5) = If(m_strOrderTemplateItemType, DBNull.Value)
        drRow(6) = If(m_intOrderTemplatesOrder, DBNull.Value)
        ' A new record whose properties were never set has the flag False, so if its key pair
        ' already exists in the table the MERGE leaves that row unchanged.
        drRow(7) = CBool(m_blnIsDirty)
    End Sub

    ''' <summary>
    ''' Only the key pair is needed because CreateBulkDelete joins on those two columns alone.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_intOrderTemplateID
        drRow(1) = m_intProductID
    End Sub

#End Region

#Region "CRUD Operations"

#Region "Single Instance"

    ''' <summary>
    ''' Counts every row in the table, with no filter; the Object from ExecuteScalar is converted to
    ''' Integer on return.
    ''' </summary>
    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' returns Integer
        Using scSelect As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromScalar(scSelect)
        End Using
    End Function

    ''' <summary>
    ''' No filter and no ORDER BY, so the order of the returned list is whatever the server
    ''' produces.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsOrderTemplateDetail)
        Using scSelect As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scSelect)
        End Using
    End Function

    ''' <summary>
    ''' Filters on both key columns; LoadFromCommand returns Nothing when no row matches, so callers
    ''' must check for Nothing.
    ''' </summary>
    Public Shared Function LoadByID(ByVal intOrderTemplateID As Integer, ByVal intProductID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsOrderTemplateDetail
        Using scSelect As SqlCommand = CreateSelect( _
            New String() {"[OrderTemplateID] = @OrderTemplateID", _
            "[ProductID] = @ProductID"}, _
            New SqlParameter() { _
            CreateParam("@OrderTemplateID", SqlDbType.Int, intOrderTemplateID), _
            CreateParam("@ProductID", SqlDbType.Int, intProductID)}, _
        Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scSelect)
        End Using
    End Function

    ''' <summary>
    ''' New records are inserted, dirty loaded records are updated, and clean loaded records cause
    ''' no database call.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scInsert)
                scInsert.ExecuteNonQuery()
                ' Flags are cleared only after ExecuteNonQuery returns; if it throws, they stay
                ' set so a retry takes the same branch.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scUpdate)
                ' The number of affected rows is not checked, so an UPDATE that matches no row
                ' still clears the flags.
                scUpdate.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' A record that was never inserted has no row to remove, so no command is sent.
        If m_blnIsNew Then
            Return
        End If

        ' Deleting leaves both flags as they are; the object is not marked new again.
        Using scDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
            SetParamsDelete(scDelete)
            scDelete.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "Multiple Instance"

    ''' <summary>
    ''' Uploads only new or dirty records and merges with insert and update but no delete; e.g. a
    ''' list of 5 with 2 new and 1 dirty sends 3 rows, and the other 2 keep their flags.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbSmsOrderTemplateDetail), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' updating or inserting
        Dim lstModified As New LinkedList(Of DbSmsOrderTemplateDetail)
        For Each otRecord As DbSmsOrderTemplateDetail In lstRecords
            ' Class code can read another instance's private flags, so the filter uses the fields
            ' directly.
            If otRecord.m_blnIsNew OrElse otRecord.m_blnIsDirty Then
                lstModified.AddLast(otRecord)
            End If
        Next

        ' An empty filtered list still creates, merges and drops #Source and returns a Changes of
        ' all zeros.
        Return DbSmsOrderTemplateDetail.BulkMerge(lstModified.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Uploads every record and enables delete with no partition fields, so any row in the whole
    ''' table whose key pair is absent from the list is deleted; an empty list deletes every row.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsOrderTemplateDetail), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' inserting updating and deleting
        Return DbSmsOrderTemplateDetail.BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Returns the rows-affected count of the joined DELETE, so key pairs with no matching row add
    ''' nothing.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsOrderTemplateDetail), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' deleting
        Return DbSmsOrderTemplateDetail.BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

#End Region

#End Region

#Region "Nested Types"

    ''' <summary>
    ''' Column positions found by name in a reader's schema, for use with the reader-plus-ordinals
    ''' constructor; -1 marks a column that is not present.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldOrderTemplateID As Integer
        Public FieldProductID As Integer
        Public FieldOrderTemplateQty As Integer
        Public FieldOrderTemplatePrice As Integer
        Public FieldOrderTemplateNote As Integer
        Public FieldOrderTemplateItemType As Integer
        Public FieldOrderTemplatesOrder As Integer

        ''' <summary>
        ''' Names are lowercased before the search but the prefix is not, so the prefix must be
        ''' given in lower case; e.g. prefix "d_" finds a column named "D_ProductID". With duplicate
        ''' names IndexOf returns the first.
        ''' </summary>
        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intField).ToLower())
            Next

            Me.FieldOrderTemplateID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordertemplateid")
            Me.FieldProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
            Me.FieldOrderTemplateQty = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordertemplateqty")
            Me.FieldOrderTemplatePrice = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordertemplateprice")
            Me.FieldOrderTemplateNote = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordertemplatenote")
            Me.FieldOrderTemplateItemType = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordertemplateitemtype")
            Me.FieldOrderTemplatesOrder = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordertemplatesorder")
        End Sub
    End Class

    ''' <summary>
    ''' Counts of MERGE actions; Total is fixed when the structure is built and is not updated if
    ''' the other fields change later.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is the plain sum, e.g. 2 inserted, 3 updated and 1 deleted give Total 6.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            Me.Total = intInserted + intUpdated + intDeleted
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted
        End Sub
    End Structure

#End Region

#Region "Async CRUD Operations"

#Region "Single Instance"

    ''' <summary>
    ''' Same COUNT(*) command as GetCount, with the scalar awaited.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        ' returns Integer
        Using scSelect As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromScalarAsync(scSelect)
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrderTemplateDetail))
        Using scSelect As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scSelect)
        End Using
    End Function

    ''' <summary>
    ''' Same composite-key filter as LoadByID; the task's result is Nothing when no row matches.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal intOrderTemplateID As Integer, ByVal intProductID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrderTemplateDetail)
        Using scSelect As SqlCommand = CreateSelect( _
            New String() {"[OrderTemplateID] = @OrderTemplateID", _
            "[ProductID] = @ProductID"}, _
            New SqlParameter() { _
            CreateParam("@OrderTemplateID", SqlDbType.Int, intOrderTemplateID), _
            CreateParam("@ProductID", SqlDbType.Int, intProductID)}, _
        Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scSelect)
        End Using
    End Function

    ''' <summary>
    ''' Follows the same branches as Save; the flags are cleared only after the awaited command
    ''' completes without an exception.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scInsert)
                Await scInsert.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scUpdate)
                Await scUpdate.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same guard as Delete: records never inserted send no command.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Return
        End If

        Using scDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
            SetParamsDelete(scDelete)
            Await scDelete.ExecuteNonQueryAsync()
        End Using
    End Function

#End Region

#Region "Multiple Instance"

    ''' <summary>
    ''' Same filter as the synchronous Save: only new or dirty records are uploaded, and nothing is
    ''' deleted.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsOrderTemplateDetail), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' updating or inserting
        Dim lstModified As New LinkedList(Of DbSmsOrderTemplateDetail)
        For Each otRecord As DbSmsOrderTemplateDetail In lstRecords
            If otRecord.m_blnIsNew OrElse otRecord.m_blnIsDirty Then
                lstModified.AddLast(otRecord)
            End If
        Next

        Return Await DbSmsOrderTemplateDetail.BulkMergeAsync(lstModified.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Like Sync, this deletes every table row whose key pair is not among the given records,
    ''' including all rows when the list is empty.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsOrderTemplateDetail), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' inserting updating and deleting
        Return Await DbSmsOrderTemplateDetail.BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsOrderTemplateDetail), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        ' deleting
        Return Await DbSmsOrderTemplateDetail.BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

#End Region

#End Region

#Region "Private Methods"

#Region "Bulk"

    ''' <summary>
    ''' Order is fixed: create #Source, upload rows, run the MERGE and count its output, then drop
    ''' #Source; the MERGE cannot run before the upload because it reads #Source.
    ''' </summary>
    Protected Shared Function BulkMerge(ByVal atRecords() As DbSmsOrderTemplateDetail, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        Dim tcMerge As Changes
        Dim exError As Exception = Nothing

        ' Created outside the Try, so if CREATE TABLE fails, for instance because #Source already
        ' exists on this connection, the exception propagates with no drop attempted.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' No partition fields are passed, so the MERGE compares the source against the whole
            ' table.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tcMerge = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch exAny As Exception
            exError = exAny
        Finally
            ' The temp table is dropped on success, or on failure only when no transaction was
            ' supplied; after a failure inside a transaction it is left in place.
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        ' The stored exception is thrown only after the Finally cleanup has run.
        If Not exError Is Nothing Then
            Throw exError
        End If

        ' Every record passed in is marked saved, including ones the MERGE did not touch, such as
        ' unchanged matched rows.
        For Each otRecord As DbSmsOrderTemplateDetail In atRecords
            otRecord.m_blnIsNew = False
            otRecord.m_blnIsDirty = False
        Next

        Return tcMerge
    End Function

    ''' <summary>
    ''' Same create, upload, run, drop sequence as BulkMerge, but #Source holds only the two key
    ''' columns.
    ''' </summary>
    Protected Shared Function BulkDelete(ByVal atRecords() As DbSmsOrderTemplateDetail, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        Dim exError As Exception = Nothing
        Dim intDeleted As Integer

        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Using dtSource As DataTable = CreateBulkDeleteTable()
                For Each otRecord As DbSmsOrderTemplateDetail In atRecords
                    Dim drRow As DataRow = dtSource.NewRow()
                    otRecord.SetRowDelete(drRow)
                    dtSource.Rows.Add(drRow)
                Next

                ' Passing the caller's transaction lets the copy join it; SqlBulkCopy requires the
                ' transaction that the connection is already using.
                Using skBulk As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    skBulk.DestinationTableName = "#Source"

                    ' Columns are mapped by name, so the DataTable column names must match the
                    ' #Source columns exactly.
                    For Each dcColumn As DataColumn In dtSource.Columns
                        skBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    skBulk.WriteToServer(dtSource)
                End Using
            End Using

            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' ExecuteNonQuery returns the number of table rows removed; a key pair sent twice
                ' still removes its row only once.
                intDeleted = scDelete.ExecuteNonQuery()
            End Using
        Catch exAny As Exception
            exError = exAny
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If Not exError Is Nothing Then
            Throw exError
        End If

        Return intDeleted
    End Function

    Protected Shared Function ProcessMerge(ByVal atRecords() As DbSmsOrderTemplateDetail, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using srMerge As SqlDataReader = scMerge.ExecuteReader()
            Try
                While srMerge.Read()
                    ' Column 0 holds the MERGE $action text, e.g. "INSERT", lowercased to "insert"
                    ' before matching; any other value is ignored.
                    Select Case CStr(srMerge(0)).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While
            Finally
                srMerge.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Same steps and cleanup rule as BulkMerge, with the create, upload and merge awaited.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbSmsOrderTemplateDetail, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim tcMerge As Changes
        Dim exError As Exception = Nothing

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tcMerge = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch exAny As Exception
            exError = exAny
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If Not exError Is Nothing Then
            Throw exError
        End If

        For Each otRecord As DbSmsOrderTemplateDetail In atRecords
            otRecord.m_blnIsNew = False
            otRecord.m_blnIsDirty = False
        Next

        Return tcMerge
    End Function

    ''' <summary>
    ''' Same steps and cleanup rule as BulkDelete, with the create, copy and delete awaited.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbSmsOrderTemplateDetail, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Dim exError As Exception = Nothing
        Dim intDeleted As Integer

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            Using dtSource As DataTable = CreateBulkDeleteTable()
                For Each otRecord As DbSmsOrderTemplateDetail In atRecords
                    Dim drRow As DataRow = dtSource.NewRow()
                    otRecord.SetRowDelete(drRow)
                    dtSource.Rows.Add(drRow)
                Next

                Using skBulk As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    skBulk.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtSource.Columns
                        skBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    Await skBulk.WriteToServerAsync(dtSource)
                End Using
            End Using

            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intDeleted = Await scDelete.ExecuteNonQueryAsync()
            End Using
        Catch exAny As Exception
            exError = exAny
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If Not exError Is Nothing Then
            Throw exError
        End If

        Return intDeleted
    End Function

    ''' <summary>
    ''' Same tally as ProcessMerge with an awaited reader; a row whose action matches no case adds
    ''' nothing.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbSmsOrderTemplateDetail, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using srMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await srMerge.ReadAsync()
                    Select Case CStr(srMerge(0)).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While
            Finally
                srMerge.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

#End Region

#Region "Bulk Temp Tables"

    ''' <summary>
    ''' Fills a DataTable with one row per record through SetRowMerge, then bulk-copies it into
    ''' #Source in one call.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbSmsOrderTemplateDetail, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using dtSource As DataTable = CreateBulkMergeTable()
            For Each otRecord As DbSmsOrderTemplateDetail In atRecords
                Dim drRow As DataRow = dtSource.NewRow()
                otRecord.SetRowMerge(drRow)
                dtSource.Rows.Add(drRow)
            Next

            Using skBulk As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                skBulk.DestinationTableName = "#Source"

                ' __RecordIndex__ is not mapped, so the identity column numbers the rows itself,
                ' starting at 0 in upload order.
                For Each dcColumn As DataColumn In dtSource.Columns
                    skBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                skBulk.WriteToServer(dtSource)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' #Source mirrors the table columns plus an identity index and the modified flag;
    ''' NVARCHAR(MAX) means text is not cut to 50 characters at this stage.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSql As String = _
            "CREATE TABLE [#Source] " & _
            "([OrderTemplateID] INT, [ProductID] INT, [OrderTemplateQty] SMALLMONEY, [OrderTemplatePrice] SMALLMONEY, [OrderTemplateNote] NVARCHAR(MAX), [OrderTemplateItemType] NVARCHAR(MAX), [OrderTemplatesOrder] INT, " & _
            "[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
            "[__MODIFIED__] BIT NOT NULL)"

        Using scSource As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)
            scSource.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
            scSource.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Holds only the key pair that CreateBulkDelete joins on.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSql As String = _
            "CREATE TABLE [#Source] " & _
            "([OrderTemplateID] INT, [ProductID] INT)"

        Using scSource As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)
            scSource.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
            scSource.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' #Source is session-scoped, so it must be dropped before the next bulk call on the same
    ''' connection can create it again.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "DROP TABLE [#Source]"

        Using scSource As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)
            scSource.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
            scSource.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbSmsOrderTemplateDetail, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Using dtSource As DataTable = CreateBulkMergeTable()
            For Each otRecord As DbSmsOrderTemplateDetail In atRecords
                Dim drRow As DataRow = dtSource.NewRow()
                otRecord.SetRowMerge(drRow)
                dtSource.Rows.Add(drRow)
            Next

            Using skBulk As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                skBulk.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtSource.Columns
                    skBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                Await skBulk.WriteToServerAsync(dtSource)
            End Using
        End Using
    End Function

    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = _
            "CREATE TABLE [#Source] " & _
            "([OrderTemplateID] INT, [ProductID] INT, [OrderTemplateQty] SMALLMONEY, [OrderTemplatePrice] SMALLMONEY, [OrderTemplateNote] NVARCHAR(MAX), [OrderTemplateItemType] NVARCHAR(MAX), [OrderTemplatesOrder] INT, " & _
            "[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
            "[__MODIFIED__] BIT NOT NULL)"

        Using scSource As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)
            scSource.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
            Await scSource.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = _
            "CREATE TABLE [#Source] " & _
            "([OrderTemplateID] INT, [ProductID] INT)"

        Using scSource As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)
            scSource.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
            Await scSource.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "DROP TABLE [#Source]"

        Using scSource As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)
            scSource.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
            Await scSource.ExecuteNonQueryAsync()
        End Using
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Returns the first column of the first row as Object, left for the caller to convert.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Reads at most one row; any further rows in the result are ignored, and no row gives Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsOrderTemplateDetail
        Dim otRecord As DbSmsOrderTemplateDetail = Nothing

        Using srReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If srReader.Read() Then
                    otRecord = New DbSmsOrderTemplateDetail(srReader)
                End If
            Finally
                ' Closing in Finally releases the reader even when the constructor throws on a
                ' cast.
                srReader.Close()
            End Try
        End Using

        Return otRecord
    End Function

    ''' <summary>
    ''' One record per row in reader order; an empty result returns an empty list, not Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsOrderTemplateDetail)
        Dim lstRecords As New List(Of DbSmsOrderTemplateDetail)

        Using srReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While srReader.Read()
                    lstRecords.Add(New DbSmsOrderTemplateDetail(srReader))
                End While
            Finally
                srReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Awaited counterpart of LoadFromScalar; the value is still returned as Object.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    ''' <summary>
    ''' Reads at most one row, as LoadFromCommand does, and returns Nothing when there is none.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsOrderTemplateDetail)
        Dim otRecord As DbSmsOrderTemplateDetail = Nothing

        Using srReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await srReader.ReadAsync() Then
                    otRecord = New DbSmsOrderTemplateDetail(srReader)
                End If
            Finally
                srReader.Close()
            End Try
        End Using

        Return otRecord
    End Function

    ''' <summary>
    ''' Builds the list row by row with an awaited read, in the order the reader returns rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsOrderTemplateDetail))
        Dim lstRecords As New List(Of DbSmsOrderTemplateDetail)

        Using srReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await srReader.ReadAsync()
                    lstRecords.Add(New DbSmsOrderTemplateDetail(srReader))
                End While
            Finally
                srReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

#End Region

#Region "Parameters and DataTable"

    ''' <summary>
    ''' Maps non-Unicode types to their Unicode forms, e.g. VarChar becomes NVarChar and Text
    ''' becomes NText; every other type passes through unchanged.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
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
    ''' Column order must match the indexes in SetRowMerge and the names must match #Source; the
    ''' DataTable's own name plays no part in the bulk copy.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtMerge As DataTable = New DataTable("OrderTemplatesDetails")
        With dtMerge.Columns
            .Add("OrderTemplateID", GetType(Integer))
            .Add("ProductID", GetType(Integer))
            .Add("OrderTemplateQty", GetType(Decimal))
            .Add("OrderTemplatePrice", GetType(Decimal))
            .Add("OrderTemplateNote", GetType(String))
            .Add("OrderTemplateItemType", GetType(String))
            .Add("OrderTemplatesOrder", GetType(Integer))
            .Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        End With
        Return dtMerge
    End Function

    ''' <summary>
    ''' Two key columns only, matching SetRowDelete and the delete version of #Source.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtDelete As DataTable = New DataTable("OrderTemplatesDetails")
        With dtDelete.Columns
            .Add("OrderTemplateID", GetType(Integer))
            .Add("ProductID", GetType(Integer))
        End With
        Return dtDelete
    End Function

#End Region

#Region "Create Commands"

    ''' <summary>
    ''' Each WHERE fragment is wrapped in parentheses and joined with AND, e.g. {"a = 1", "b = 2"}
    ''' gives WHERE (a = 1) AND (b = 2) across two lines.
    ''' </summary>
    Protected Shared Function CreateCount(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "SELECT COUNT(*)" & vbNewLine & _
            "FROM [OrderTemplatesDetails]"

        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        Dim scCount As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)

        scCount.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            ' Fragments are inserted verbatim, so any values in them should be passed through
            ' these parameters rather than written into the text.
            scCount.Parameters.AddRange(aspParams)
        End If

        Return scCount
    End Function

    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Passes -1 as the limit, which the other overload reads as no TOP clause.
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String

        ' Any negative limit returns all rows; 0 or more adds TOP, e.g. 5 gives SELECT TOP (5).
        If intLimit < 0 Then
            strSql = "SELECT "
        Else
            strSql = "SELECT TOP (" & intLimit & ") "
        End If
        ' Column order here must stay in step with the fixed ordinals in the reader-only
        ' constructor.
        strSql &= "[OrderTemplateID], [ProductID], [OrderTemplateQty], [OrderTemplatePrice], [OrderTemplateNote], [OrderTemplateItemType], [OrderTemplatesOrder]" & vbNewLine & _
            "FROM [OrderTemplatesDetails]"

        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            strSql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
            ' Sort fragments are joined with commas and inserted verbatim, e.g. {"[ProductID]
            ' DESC"}.
            strSql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scSelect As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)

        scSelect.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            scSelect.Parameters.AddRange(aspParams)
        End If

        Return scSelect
    End Function

    ''' <summary>
    ''' Inserts both key columns from the record, so the caller must supply OrderTemplateID and
    ''' ProductID before the first Save.
    ''' </summary>
    Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "INSERT INTO [OrderTemplatesDetails] ([OrderTemplateID], [ProductID], [OrderTemplateQty], [OrderTemplatePrice], [OrderTemplateNote], [OrderTemplateItemType], [OrderTemplatesOrder])" & vbNewLine & _
            "VALUES (@OrderTemplateID, @ProductID, @OrderTemplateQty, @OrderTemplatePrice, @OrderTemplateNote, @OrderTemplateItemType, @OrderTemplatesOrder)"

        Dim scInsert As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)

        scInsert.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
        ' The Add order sets the positions that SetParamsInsert writes to.
        With scInsert.Parameters
            .Add("@OrderTemplateID", SqlDbType.Int)
            .Add("@ProductID", SqlDbType.Int)
            .Add("@OrderTemplateQty", SqlDbType.SmallMoney)
            .Add("@OrderTemplatePrice", SqlDbType.SmallMoney)
            .Add("@OrderTemplateNote", SqlDbType.NVarChar)
            .Add("@OrderTemplateItemType", SqlDbType.NVarChar)
            .Add("@OrderTemplatesOrder", SqlDbType.Int)
        End With

        Return scInsert
    End Function

    ''' <summary>
    ''' Only the five non-key columns are written; the key pair selects which row changes.
    ''' </summary>
    Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "UPDATE [OrderTemplatesDetails]" & vbNewLine & _
            "SET [OrderTemplateQty] = @OrderTemplateQty, [OrderTemplatePrice] = @OrderTemplatePrice, [OrderTemplateNote] = @OrderTemplateNote, [OrderTemplateItemType] = @OrderTemplateItemType, [OrderTemplatesOrder] = @OrderTemplatesOrder" & vbNewLine & _
            "WHERE ([OrderTemplateID] = @OrderTemplateID) And ([ProductID] = @ProductID)"

        Dim scUpdate As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)

        scUpdate.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
        With scUpdate.Parameters
            .Add("@OrderTemplateID", SqlDbType.Int)
            .Add("@ProductID", SqlDbType.Int)
            .Add("@OrderTemplateQty", SqlDbType.SmallMoney)
            .Add("@OrderTemplatePrice", SqlDbType.SmallMoney)
            .Add("@OrderTemplateNote", SqlDbType.NVarChar)
            .Add("@OrderTemplateItemType", SqlDbType.NVarChar)
            .Add("@OrderTemplatesOrder", SqlDbType.Int)
        End With

        Return scUpdate
    End Function

    ''' <summary>
    ''' Removes at most the one row matching both key values.
    ''' </summary>
    Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE FROM [OrderTemplatesDetails]" & vbNewLine & _
            "WHERE [OrderTemplateID] = @OrderTemplateID AND [ProductID] = @ProductID"

        Dim scDelete As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)

        scDelete.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT
        With scDelete.Parameters
            .Add("@OrderTemplateID", SqlDbType.Int)
            .Add("@ProductID", SqlDbType.Int)
        End With

        Return scDelete
    End Function

    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The ON clause treats two keys as equal when both values are equal or both are NULL, so a
        ' NULL key in #Source would match a NULL key in the table.
        Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
            "MERGE INTO [OrderTemplatesDetails] AS d" & vbNewLine & _
            "USING [#Source] AS s" & vbNewLine & _
            "ON (((d.[OrderTemplateID] IS NOT NULL AND s.[OrderTemplateID] IS NOT NULL AND d.[OrderTemplateID] = s.[OrderTemplateID]) OR (d.[OrderTemplateID] IS NULL AND s.[OrderTemplateID] IS NULL))) AND (((d.[ProductID] IS NOT NULL AND s.[ProductID] IS NOT NULL AND d.[ProductID] = s.[ProductID]) OR (d.[ProductID] IS NULL AND s.[ProductID] IS NULL)))" & vbNewLine

        ' Extra partition columns narrow matching to d.col = s.col; both callers here pass
        ' Nothing, so this branch is skipped for them.
        If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        End If

        ' Source rows with no matching key pair in the table are inserted with all seven columns.
        If blnInsert Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSql &= "    THEN INSERT ([OrderTemplateID], [ProductID], [OrderTemplateQty], [OrderTemplatePrice], [OrderTemplateNote], [OrderTemplateItemType], [OrderTemplatesOrder])" & vbNewLine
            strSql &= "    VALUES (s.[OrderTemplateID], s.[ProductID], s.[OrderTemplateQty], s.[OrderTemplatePrice], s.[OrderTemplateNote], s.[OrderTemplateItemType], s.[OrderTemplatesOrder])" & vbNewLine
        End If

        ' Table rows with no matching source row are deleted, which makes the MERGE mirror the
        ' uploaded list.
        If blnDelete Then
            If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields, deletion is limited to rows where d.col = @col, so the
                ' caller must add a parameter named after each field.
                strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If

            strSql &= "    THEN DELETE" & vbNewLine
        End If

        ' Matched rows are updated only when their source row has __MODIFIED__ = 1; unchanged rows
        ' produce no UPDATE action and no output row.
        If blnUpdate Then
            strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSql &= "    THEN UPDATE SET d.[OrderTemplateQty] = s.[OrderTemplateQty], d.[OrderTemplatePrice] = s.[OrderTemplatePrice], d.[OrderTemplateNote] = s.[OrderTemplateNote], d.[OrderTemplateItemType] = s.[OrderTemplateItemType], d.[OrderTemplatesOrder] = s.[OrderTemplatesOrder]" & vbNewLine
        End If

        ' Each action and its source row index go into @Output, and the SELECT returns them as the
        ' result set ProcessMerge counts.
        strSql &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strSql &= "SELECT * FROM @Output"

        Dim scMerge As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)

        scMerge.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT

        Return scMerge
    End Function

    ''' <summary>
    ''' Deletes table rows joined to #Source on both keys, using the same NULL-equals-NULL matching
    ''' as the MERGE.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE d" & vbNewLine & _
            "FROM [OrderTemplatesDetails] d" & vbNewLine & _
            "INNER JOIN [#Source] s ON (((d.[OrderTemplateID] IS NOT NULL AND s.[OrderTemplateID] IS NOT NULL AND d.[OrderTemplateID] = s.[OrderTemplateID]) OR (d.[OrderTemplateID] IS NULL AND s.[OrderTemplateID] IS NULL))) And (((d.[ProductID] IS NOT NULL AND s.[ProductID] IS NOT NULL AND d.[ProductID] = s.[ProductID]) OR (d.[ProductID] IS NULL AND s.[ProductID] IS NULL)))"

        Dim scDelete As SqlCommand = New SqlCommand(strSql, scConnection, stTransaction)

        scDelete.CommandTimeout = DbSmsOrderTemplateDetail.SQLTIMEOUT

        Return scDelete
    End Function

#End Region

#Region "Utility"

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, e.g. "a]b" becomes "[a]]b]", so
    ''' the name cannot end the identifier early.
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

#End Region

#End Region

End Class
