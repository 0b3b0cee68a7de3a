Imports System.Data.SqlClient

Public Class DbIxrorioPosShopifyOrderPickItem
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' Only this constructor sets the new flag, so a record built in code is included by Save
        ' even if no property is changed afterwards.
        m_blnIsNew = True
        ' A fresh key is assigned here so the MERGE can match the record by OrderPickItemID before
        ' it has ever been stored.
        m_gOrderPickItemID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' DirectCast to Guid, and CLng, CBool and CDec below, throw on a NULL column value, so
        ' only positions 3 and 7 may hold NULL.
        m_gOrderPickItemID = DirectCast(drReader(0), Guid)
        m_gOrderPickID = DirectCast(drReader(1), Guid)
        m_lngOrderPickItemShopifyID = CLng(drReader(2))
        ' A NULL here becomes Nothing, and SetRowMerge turns Nothing back into DBNull when the
        ' record is staged again.
        m_strProductCode = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))
        m_blnOrderPickItemWeightBased = CBool(drReader(4))
        m_decOrderPickItemQuantity = CDec(drReader(5))
        m_decOrderPickItemWeight = CDec(drReader(6))
        m_strOrderPickItemNotes = CStr(If(drReader.IsDBNull(7), Nothing, drReader(7)))
        m_blnOrderPickItemTaxable = CBool(drReader(8))
        m_decOrderPickItemUnitPriceIncTax = CDec(drReader(9))
        m_decOrderPickItemUnitPriceTax = CDec(drReader(10))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every setter calls this after updating its field, so a handler that reads the property sees
    ''' the new value.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' CommandTimeout is read in seconds, so each command built here may run for up to 30000
    ''' seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' The same column name appears in the #Source column list, in CreateBulkMergeTable and in the
    ''' MERGE update condition, and all three must agree.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    Private m_gOrderPickItemID As Guid
    Private m_gOrderPickID As Guid
    Private m_lngOrderPickItemShopifyID As Long
    Private m_strProductCode As String
    Private m_blnOrderPickItemWeightBased As Boolean
    Private m_decOrderPickItemQuantity As Decimal
    Private m_decOrderPickItemWeight As Decimal
    Private m_strOrderPickItemNotes As String
    Private m_blnOrderPickItemTaxable As Boolean
    Private m_decOrderPickItemUnitPriceIncTax As Decimal
    Private m_decOrderPickItemUnitPriceTax As Decimal
    ''' <summary>
    ''' Set only by the parameterless constructor, and cleared by BulkMerge after a merge succeeds.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except OrderPickItemID's. It is uploaded as the __MODIFIED__ column that
    ''' decides whether a matched row is updated.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Property OrderPickItemID As Guid
        Get
            Return m_gOrderPickItemID
        End Get
        Set(value As Guid)
            ' This setter does not mark the record dirty, so changing only the key of a loaded
            ' record leaves it out of Save.
            If Not Object.Equals(m_gOrderPickItemID, value) Then
                m_gOrderPickItemID = value
                RaisePropertyChanged("OrderPickItemID")
            End If
        End Set
    End Property

    Public Property OrderPickID As Guid
        Get
            Return m_gOrderPickID
        End Get
        Set(value As Guid)
            If Not Object.Equals(m_gOrderPickID, value) Then
                m_gOrderPickID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickID")
            End If
        End Set
    End Property

    Public Property OrderPickItemShopifyID As Long
        Get
            Return m_lngOrderPickItemShopifyID
        End Get
        Set(value As Long)
            If Not Object.Equals(m_lngOrderPickItemShopifyID, value) Then
                m_lngOrderPickItemShopifyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickItemShopifyID")
            End If
        End Set
    End Property

    Public Property ProductCode As String
        Get
            Return m_strProductCode
        End Get
        Set(value As String)
            ' Object.Equals treats Nothing and an empty string as different, so setting "" over
            ' Nothing marks the record dirty and later stores an empty string instead of NULL.
            If Not Object.Equals(m_strProductCode, value) Then
                m_strProductCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCode")
            End If
        End Set
    End Property

    Public Property OrderPickItemWeightBased As Boolean
        Get
            Return m_blnOrderPickItemWeightBased
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderPickItemWeightBased, value) Then
                m_blnOrderPickItemWeightBased = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickItemWeightBased")
            End If
        End Set
    End Property

    Public Property OrderPickItemQuantity As Decimal
        Get
            Return m_decOrderPickItemQuantity
        End Get
        Set(value As Decimal)
            ' Decimal equality ignores scale, so setting 1.50 over 1.5 counts as no change and
            ' raises no event.
            If Not Object.Equals(m_decOrderPickItemQuantity, value) Then
                m_decOrderPickItemQuantity = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickItemQuantity")
            End If
        End Set
    End Property

    Public Property OrderPickItemWeight As Decimal
        Get
            Return m_decOrderPickItemWeight
        End Get
        Set(value As Decimal)
            If Not Object.Equals(m_decOrderPickItemWeight, value) Then
                m_decOrderPickItemWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickItemWeight")
            End If
        End Set
    End Property

    Public Property OrderPickItemNotes As String
        Get
            Return m_strOrderPickItemNotes
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPickItemNotes, value) Then
                m_strOrderPickItemNotes = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickItemNotes")
            End If
        End Set
    End Property

    Public Property OrderPickItemTaxable As Boolean
        Get
            Return m_blnOrderPickItemTaxable
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderPickItemTaxable, value) Then
                m_blnOrderPickItemTaxable = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickItemTaxable")
            End If
        End Set
    End Property

    Public Property OrderPickItemUnitPriceIncTax As Decimal
        Get
            Return m_decOrderPickItemUnitPriceIncTax
        End Get
        Set(value As Decimal)
            If Not Object.Equals(m_decOrderPickItemUnitPriceIncTax, value) Then
                m_decOrderPickItemUnitPriceIncTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickItemUnitPriceIncTax")
            End If
        End Set
    End Property

    Public Property OrderPickItemUnitPriceTax As Decimal
        Get
            Return m_decOrderPickItemUnitPriceTax
        End Get
        Set(value As Decimal)
            If Not Object.Equals(m_decOrderPickItemUnitPriceTax, value) Then
                m_decOrderPickItemUnitPriceTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickItemUnitPriceTax")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Total is computed once in the constructor, so assigning a count field afterwards leaves it
    ''' unchanged. For example, New Changes(2, 1, 0) gives Total 3.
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

    Public Shared Function Save(lstRecords As Generic.List(Of DbIxrorioPosShopifyOrderPickItem), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim llstDirtyRecords As New Generic.LinkedList(Of DbIxrorioPosShopifyOrderPickItem), dbRecord As DbIxrorioPosShopifyOrderPickItem
        For Each dbRecord In lstRecords
            ' A record loaded from the reader and never changed is skipped. For a list holding a
            ' new record, a dirty record and an untouched loaded one, two records are uploaded.
            If dbRecord.m_blnIsNew OrElse dbRecord.m_blnIsDirty Then llstDirtyRecords.AddLast(dbRecord)
        Next dbRecord
        ' Insert and update are enabled but delete is not, so table rows missing from the list are
        ' kept. An empty selection still creates, merges and drops #Source, and returns Changes(0,
        ' 0, 0).
        Return BulkMerge(llstDirtyRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    Protected Sub SetRowMerge(drRow As DataRow)
        ' Indexes 0 to 11 follow the column order of CreateBulkMergeTable, and the bulk copy then
        ' maps those columns to #Source by name.
        drRow.Item(0) = m_gOrderPickItemID
        drRow.Item(1) = m_gOrderPickID
        drRow.Item(2) = m_lngOrderPickItemShopifyID
        drRow.Item(3) = If(m_strProductCode, DBNull.Value)
        drRow.Item(4) = m_blnOrderPickItemWeightBased
        drRow.Item(5) = m_decOrderPickItemQuantity
        drRow.Item(6) = m_decOrderPickItemWeight
        drRow.Item(7) = If(m_strOrderPickItemNotes, DBNull.Value)
        drRow.Item(8) = m_blnOrderPickItemTaxable
        drRow.Item(9) = m_decOrderPickItemUnitPriceIncTax
        drRow.Item(10) = m_decOrderPickItemUnitPriceTax
        ' A new record that was never changed carries False here. It is still inserted when no row
        ' matches, but it would not update an existing row with the same key.
        drRow.Item(11) = m_blnIsDirty
    End Sub

    Protected Shared Function BulkMerge(atRecords() As DbIxrorioPosShopifyOrderPickItem, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        ' Assigned only inside the Try, and every failure path rethrows before the value is
        ' returned.
        Dim oChanges As Changes
        Dim exError As Exception = Nothing
        ' This runs before the Try, so a failed CREATE leaves nothing to drop. __RecordIndex__ is
        ' absent from the DataTable, so the server numbers the uploaded rows 0, 1, 2 and so on in
        ' upload order.
        CreateSourceTempTable("[OrderPickItemID] UNIQUEIDENTIFIER, [OrderPickID] UNIQUEIDENTIFIER, [OrderPickItemShopifyID] BIGINT, [ProductCode] NVARCHAR(MAX), [OrderPickItemWeightBased] BIT, [OrderPickItemQuantity] MONEY, [OrderPickItemWeight] MONEY, [OrderPickItemNotes] NVARCHAR(MAX), [OrderPickItemTaxable] BIT, [OrderPickItemUnitPriceIncTax] MONEY, [OrderPickItemUnitPriceTax] MONEY, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL", scConnection, stTransaction)
        Try
            ' The lambda lets the shared upload routine fill each row through the instance method
            ' SetRowMerge.
            UploadToTemp(CreateBulkMergeTable(), atRecords, Sub(dbRecord, drRow) dbRecord.SetRowMerge(drRow), scConnection, stTransaction)
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, scConnection, stTransaction)
                oChanges = ProcessMerge(atRecords, scMerge)
            End Using 'scMerge
        Catch ex As Exception
            exError = ex
        Finally
            ' On failure inside a caller's transaction no further command is sent.
            If exError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try
        If exError IsNot Nothing Then Throw exError
        ' Flags are cleared only after both the merge and the DROP have succeeded. After any
        ' exception the records keep their flags, so a retry sends them again.
        For Each dbRecord In atRecords
            dbRecord.m_blnIsNew = False
            dbRecord.m_blnIsDirty = False
        Next dbRecord
        Return oChanges
    End Function

    Protected Shared Function ProcessMerge(atRecords() As DbIxrorioPosShopifyOrderPickItem, scMerge As SqlCommand) As Changes
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read
                    ' The first column holds the MERGE action text, compared in lower case. Other
                    ' values are ignored, and a NULL makes CStr throw. For example, rows INSERT,
                    ' INSERT, UPDATE give Changes(2, 1, 0).
                    Select Case (CStr(drReader(0))).ToLower
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                End While
            Finally
                ' Closing the reader before returning frees the connection for the DROP TABLE that
                ' BulkMerge sends next.
                drReader.Close()
            End Try
        End Using
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Column names equal the #Source column names, as the bulk copy maps columns by name.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtMerge As New DataTable("PosShopifyOrderPickItem")
        dtMerge.Columns.Add("OrderPickItemID", GetType(Guid))
        dtMerge.Columns.Add("OrderPickID", GetType(Guid))
        dtMerge.Columns.Add("OrderPickItemShopifyID", GetType(Long))
        dtMerge.Columns.Add("ProductCode", GetType(String))
        dtMerge.Columns.Add("OrderPickItemWeightBased", GetType(Boolean))
        dtMerge.Columns.Add("OrderPickItemQuantity", GetType(Decimal))
        dtMerge.Columns.Add("OrderPickItemWeight", GetType(Decimal))
        dtMerge.Columns.Add("OrderPickItemNotes", GetType(String))
        dtMerge.Columns.Add("OrderPickItemTaxable", GetType(Boolean))
        dtMerge.Columns.Add("OrderPickItemUnitPriceIncTax", GetType(Decimal))
        dtMerge.Columns.Add("OrderPickItemUnitPriceTax", GetType(Decimal))
        ' This is the last column, index 11. SetRowMerge fills it from the dirty flag, and #Source
        ' declares it NOT NULL, so it must never be left empty.
        dtMerge.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtMerge
    End Function

    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Besides equal keys, the ON clause pairs a NULL key in #Source with a NULL key in the
        ' table, which plain equality would never match.
        Dim sql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
            "MERGE INTO [PosShopifyOrderPickItem] AS d" & vbNewLine &
            "USING [#Source] AS s" & vbNewLine &
            "ON (((d.[OrderPickItemID] IS NOT NULL AND s.[OrderPickItemID] IS NOT NULL AND d.[OrderPickItemID] = s.[OrderPickItemID]) OR (d.[OrderPickItemID] IS NULL AND s.[OrderPickItemID] IS NULL)))" & vbNewLine
        If blnInsert Then
            sql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            sql &= "    THEN INSERT ([OrderPickItemID], [OrderPickID], [OrderPickItemShopifyID], [ProductCode], [OrderPickItemWeightBased], [OrderPickItemQuantity], [OrderPickItemWeight], [OrderPickItemNotes], [OrderPickItemTaxable], [OrderPickItemUnitPriceIncTax], [OrderPickItemUnitPriceTax])" & vbNewLine
            sql &= "    VALUES (s.[OrderPickItemID], s.[OrderPickID], s.[OrderPickItemShopifyID], s.[ProductCode], s.[OrderPickItemWeightBased], s.[OrderPickItemQuantity], s.[OrderPickItemWeight], s.[OrderPickItemNotes], s.[OrderPickItemTaxable], s.[OrderPickItemUnitPriceIncTax], s.[OrderPickItemUnitPriceTax])" & vbNewLine
        End If
        ' With delete switched on, every table row whose key is absent from #Source is removed,
        ' not only rows belonging to one order pick.
        If blnDelete Then sql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine & "    THEN DELETE" & vbNewLine
        If blnUpdate Then
            ' Only staged rows uploaded with the dirty flag set update a matching row. A matched
            ' clean row produces no action and no output row.
            sql &= "WHEN MATCHED AND [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] = 1" & vbNewLine
            sql &= "    THEN UPDATE SET d.[OrderPickID] = s.[OrderPickID], d.[OrderPickItemShopifyID] = s.[OrderPickItemShopifyID], d.[ProductCode] = s.[ProductCode], d.[OrderPickItemWeightBased] = s.[OrderPickItemWeightBased], d.[OrderPickItemQuantity] = s.[OrderPickItemQuantity], d.[OrderPickItemWeight] = s.[OrderPickItemWeight], d.[OrderPickItemNotes] = s.[OrderPickItemNotes], d.[OrderPickItemTaxable] = s.[OrderPickItemTaxable], d.[OrderPickItemUnitPriceIncTax] = s.[OrderPickItemUnitPriceIncTax], d.[OrderPickItemUnitPriceTax] = s.[OrderPickItemUnitPriceTax]" & vbNewLine
        End If
        ' Each action is captured into @Output and returned by the SELECT that follows. $action is
        ' INSERT, UPDATE or DELETE, and for a deleted row s.[__RecordIndex__] is NULL because no
        ' source row exists.
        sql &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        sql &= "SELECT * FROM @Output"
        Return New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    Protected Shared Sub CreateSourceTempTable(strColumns As String, scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' #Source is a local temporary table tied to this connection. The CREATE fails if a table
        ' of that name is still present, such as one left after a failure inside a caller's
        ' transaction.
        Using scCreateTemp As New SqlCommand("CREATE TABLE [#Source] (" & strColumns & ")", scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
            scCreateTemp.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub UploadToTemp(dtSource As DataTable, atRecords() As DbIxrorioPosShopifyOrderPickItem, SetRow As Action(Of DbIxrorioPosShopifyOrderPickItem, DataRow), scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' The Using disposes the DataTable passed in once the upload ends, so each call needs a
        ' fresh table.
        Using dtSource
            For Each dbRecord In atRecords
                Dim drRow As DataRow = dtSource.NewRow
                SetRow(dbRecord, drRow)
                dtSource.Rows.Add(drRow)
            Next dbRecord
            ' The bulk copy joins the caller's transaction when one is given, so the staged rows
            ' are visible to the MERGE that follows on the same connection. No BulkCopyTimeout is
            ' set, so the upload runs under SqlBulkCopy's default.
            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtSource.Columns
                    ' Because columns are mapped by name, the DataTable column order need not
                    ' match #Source, but every DataTable column name must exist there.
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next dcColumn
                sbcCopy.WriteToServer(dtSource)
            End Using 'sbcCopy
        End Using 'dtSource
    End Sub

    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using scDropTemp As New SqlCommand("DROP TABLE [#Source]", scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
            scDropTemp.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Columns 0 to 10 here are the positions the reader constructor reads, so this list and
        ' that constructor must change together.
        Dim sql As String = "SELECT [OrderPickItemID], [OrderPickID], [OrderPickItemShopifyID], [ProductCode], [OrderPickItemWeightBased], [OrderPickItemQuantity], [OrderPickItemWeight], [OrderPickItemNotes], [OrderPickItemTaxable], [OrderPickItemUnitPriceIncTax], [OrderPickItemUnitPriceTax]" & vbNewLine & "FROM [PosShopifyOrderPickItem]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is wrapped in parentheses and ANDed. For example, {"[OrderPickID] =
            ' @id", "a = 1 OR b = 2"} becomes WHERE ([OrderPickID] = @id) AND (a = 1 OR b = 2).
            ' The condition texts are inserted as written, so values belong in aspParams.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort expressions are joined with commas and inserted as text. Without any, the row order
        ' is not defined.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' The parameter objects join this command's collection, so they cannot be added to another
        ' command afterwards.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbIxrorioPosShopifyOrderPickItem
