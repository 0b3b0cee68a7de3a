' Maps rows of the CreditLines table to change-tracking objects and moves them to and from SQL
' Server, either one row at a time or in bulk. Each object records whether it is new and whether a
' setter has changed it. Save uses those flags to choose INSERT, UPDATE or nothing, and clears
' them on success. The bulk paths create a session temporary table #Source, fill it with
' SqlBulkCopy, run one MERGE or DELETE joined against it, then drop it, so #Source must not
' already exist on the connection. Reads build objects either by column position, in the order
' CreateSelect emits, or by name through Ordinals; the Async region repeats these operations with
' awaited calls in the same order.
Imports System.ComponentModel, System.Data.SqlClient, System.Runtime.CompilerServices, System.Threading.Tasks


''' <summary>
''' Implements INotifyPropertyChanged so bound views see each setter's change. Only a setter that
''' actually changes its value raises the event; the constructors write fields directly and raise
''' nothing.
''' </summary>
Public Class DbSmsCreditLine
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Assigned to CommandTimeout on every SqlCommand built in this class. SqlCommand reads that
    ''' value as seconds, so 30000 allows a little over eight hours before a command times out. The
    ''' bulk copies do not use it.
    ''' </summary>
    Public Const SQLTIMEOUT As Int32 = 30000
    ''' <summary>
    ''' Name of the extra bit column that carries each record's dirty flag into #Source. The MERGE
    ''' updates a matched row only when this column is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"


#Region " Constants "

    ''' <summary>
    ''' Bracketed column names in the same order as the positional reads in the reader constructor
    ''' and the SELECT list built by CreateSelect.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[CreditLineID]", "[CreditID]", "[ProductID]", "[RequestedQuantity]", "[RequestedItemPrice]", "[AcceptedQuantity]", "[AcceptedItemPrice]", "[Notes]", "[CreditLineQty]", "[RequestedCarton]", "[AcceptedCarton]", "[Modified]", "[ExternalLineNumber]"}
    ''' <summary>
    ''' Parallel to EscapedSelectFields: entry i gives the length of column i, or Nothing where none
    ''' applies. For example, index 3 is RequestedQuantity and holds 15.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, Nothing, Nothing, 15, 15, 15, 15, Nothing, 18, Nothing, Nothing, Nothing, Nothing}
    ''' <summary>
    ''' Also parallel to EscapedSelectFields, giving precision. The decimal columns at indexes 3, 4,
    ''' 5, 6 and 8 hold 4, and every other entry is Nothing.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing, 4, 4, 4, 4, Nothing, 4, Nothing, Nothing, Nothing, Nothing}

    ''' <summary>
    ''' Named copies of the same length and precision values, one pair for each decimal column,
    ''' matching the entries in the two arrays above.
    ''' </summary>
    Public Shared ReadOnly FieldLength_RequestedQuantity As Integer = 15
    Public Shared ReadOnly FieldPrecision_RequestedQuantity As Integer = 4
    Public Shared ReadOnly FieldLength_RequestedItemPrice As Integer = 15
    Public Shared ReadOnly FieldPrecision_RequestedItemPrice As Integer = 4
    Public Shared ReadOnly FieldLength_AcceptedQuantity As Integer = 15
    Public Shared ReadOnly FieldPrecision_AcceptedQuantity As Integer = 4
    Public Shared ReadOnly FieldLength_AcceptedItemPrice As Integer = 15
    Public Shared ReadOnly FieldPrecision_AcceptedItemPrice As Integer = 4
    Public Shared ReadOnly FieldLength_CreditLineQty As Integer = 18
    Public Shared ReadOnly FieldPrecision_CreditLineQty As Integer = 4

    ''' <summary>
    ''' Resolves column positions by name once per result set. The matching constructor can then
    ''' read a reader whose columns come in any order, or that holds only some of them.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldCreditLineID As Integer
        Public FieldCreditID As Integer
        Public FieldProductID As Integer
        Public FieldRequestedQuantity As Integer
        Public FieldRequestedItemPrice As Integer
        Public FieldAcceptedQuantity As Integer
        Public FieldAcceptedItemPrice As Integer
        Public FieldNotes As Integer
        Public FieldCreditLineQty As Integer
        Public FieldRequestedCarton As Integer
        Public FieldAcceptedCarton As Integer
        Public FieldModified As Integer
        Public FieldExternalLineNumber As Integer

        ''' <summary>
        ''' Names are lowercased before lookup, but the prefix is appended as given, so only a
        ''' lowercase prefix can match. A missing column gets -1 from IndexOf, and a duplicated name
        ''' resolves to its first position. Example: with prefix "cl_", a column named CL_ProductID
        ''' becomes "cl_productid" and its index lands in FieldProductID.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim arrNames As New List(Of String)

            For iField As Integer = 0 To drReader.FieldCount - 1
                arrNames.Add(drReader.GetName(iField).ToLower())
            Next

            ' If(strFieldPrefix, String.Empty) turns a Nothing prefix into an empty one, so the
            ' bare column name is searched.
            FieldCreditLineID = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "creditlineid")
            FieldCreditID = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "creditid")
            FieldProductID = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
            FieldRequestedQuantity = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "requestedquantity")
            FieldRequestedItemPrice = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "requesteditemprice")
            FieldAcceptedQuantity = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "acceptedquantity")
            FieldAcceptedItemPrice = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "accepteditemprice")
            FieldNotes = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "notes")
            FieldCreditLineQty = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "creditlineqty")
            FieldRequestedCarton = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "requestedcarton")
            FieldAcceptedCarton = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "acceptedcarton")
            FieldModified = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "modified")
            FieldExternalLineNumber = arrNames.IndexOf(If(strFieldPrefix, String.Empty) & "externallinenumber")
        End Sub
    End Class

#End Region

#Region " Fields "

    ''' <summary>
    ''' The constructors write these backing fields directly rather than through the setters.
    ''' Loading therefore raises no PropertyChanged events and leaves both flags clear.
    ''' </summary>
    Private m_intCreditLineID As Integer
    Private m_intCreditID As Integer
    Private m_intProductID As Integer
    Private m_decRequestedQuantity As [Decimal]
    Private m_decRequestedItemPrice As [Decimal]
    Private m_decAcceptedQuantity As [Decimal]
    Private m_decAcceptedItemPrice As [Decimal]
    Private m_strNotes As String
    ''' <summary>
    ''' The nullable fields map to columns that may hold NULL. The constructors store Nothing for
    ''' DBNull, and the parameter and row writers send DBNull.Value back for Nothing.
    ''' </summary>
    Private m_decCreditLineQty As Decimal?
    Private m_intRequestedCarton As Integer?
    Private m_intAcceptedCarton As Integer?
    Private m_dModified As Date?
    Private m_strExternalLineNumber As String

    ''' <summary>
    ''' Set only by the public parameterless constructor and cleared by a successful save. It makes
    ''' Save choose INSERT, makes Delete send nothing, and makes the bulk Save include the object.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by each setter except CreditLineID's when its value changes. Save skips an existing
    ''' record whose flag is clear, and the bulk merge copies the flag into __MODIFIED__.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region " Properties "

    ''' <summary>
    ''' Counts returned by the bulk merges. Total is the sum of the other three, fixed at
    ''' construction: New Changes(2, 1, 0) gives Total 3.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer, Inserted As Integer, Updated As Integer, Deleted As Integer

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Unlike the other setters, this one leaves the dirty flag unchanged, so assigning only a key
    ''' never makes Save issue an UPDATE. Save and ProcessMerge assign database-generated keys
    ''' through it, which raises PropertyChanged for them.
    ''' </summary>
    Public Property CreditLineID As Integer
        Get
            Return m_intCreditLineID
        End Get
        Set(value As Integer)
            ' Object.Equals compares the boxed values, so assigning the current value raises
            ' nothing. For the nullable properties, two Nothing values count as equal.
            If Not Object.Equals(m_intCreditLineID, value) Then
                m_intCreditLineID = value

                Me.RaisePropertyChanged("CreditLineID")
            End If
        End Set
    End Property

    Public Property CreditID As Integer
        Get
            Return m_intCreditID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intCreditID, value) Then
                m_intCreditID = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("CreditID")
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

                Me.RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    Public Property RequestedQuantity As [Decimal]
        Get
            Return m_decRequestedQuantity
        End Get
        Set(value As [Decimal])
            If Not Object.Equals(m_decRequestedQuantity, value) Then
                m_decRequestedQuantity = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("RequestedQuantity")
            End If
        End Set
    End Property

    Public Property RequestedItemPrice As [Decimal]
        Get
            Return m_decRequestedItemPrice
        End Get
        Set(value As [Decimal])
            If Not Object.Equals(m_decRequestedItemPrice, value) Then
                m_decRequestedItemPrice = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("RequestedItemPrice")
            End If
        End Set
    End Property

    Public Property AcceptedQuantity As [Decimal]
        Get
            Return m_decAcceptedQuantity
        End Get
        Set(value As [Decimal])
            If Not Object.Equals(m_decAcceptedQuantity, value) Then
                m_decAcceptedQuantity = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("AcceptedQuantity")
            End If
        End Set
    End Property

    Public Property AcceptedItemPrice As [Decimal]
        Get
            Return m_decAcceptedItemPrice
        End Get
        Set(value As [Decimal])
            If Not Object.Equals(m_decAcceptedItemPrice, value) Then
                m_decAcceptedItemPrice = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("AcceptedItemPrice")
            End If
        End Set
    End Property

    Public Property Notes As String
        Get
            Return m_strNotes
        End Get
        Set(value As String)
            ' Strings compare by content, so reassigning equal text does nothing. Nothing and an
            ' empty string differ, though, so switching between them marks the record dirty.
            If Not Object.Equals(m_strNotes, value) Then
                m_strNotes = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("Notes")
            End If
        End Set
    End Property

    Public Property CreditLineQty As Decimal?
        Get
            Return m_decCreditLineQty
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decCreditLineQty, value) Then
                m_decCreditLineQty = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("CreditLineQty")
            End If
        End Set
    End Property

    Public Property RequestedCarton As Integer?
        Get
            Return m_intRequestedCarton
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intRequestedCarton, value) Then
                m_intRequestedCarton = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("RequestedCarton")
            End If
        End Set
    End Property

    Public Property AcceptedCarton As Integer?
        Get
            Return m_intAcceptedCarton
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intAcceptedCarton, value) Then
                m_intAcceptedCarton = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("AcceptedCarton")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This holds only what callers assign; nothing in this class fills it in when saving.
    ''' </summary>
    Public Property Modified As Date?
        Get
            Return m_dModified
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dModified, value) Then
                m_dModified = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("Modified")
            End If
        End Set
    End Property

    Public Property ExternalLineNumber As String
        Get
            Return m_strExternalLineNumber
        End Get
        Set(value As String)
            If Not Object.Equals(m_strExternalLineNumber, value) Then
                m_strExternalLineNumber = value
                m_blnIsDirty = True

                Me.RaisePropertyChanged("ExternalLineNumber")
            End If
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' A new object starts with IsNew set and every field at its default. CreditLineID stays 0
    ''' until a save assigns the generated key.
    ''' </summary>
    Public Sub New()
        Me.m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position, so the reader's columns must come in the exact order CreateSelect emits.
    ''' The non-nullable columns are converted without a DBNull check and throw if one holds NULL.
    ''' The resulting object is neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        Me.m_intCreditLineID = CInt(drReader(0))
        Me.m_intCreditID = CInt(drReader(1))
        Me.m_intProductID = CInt(drReader(2))
        Me.m_decRequestedQuantity = CDec(drReader(3))
        Me.m_decRequestedItemPrice = CDec(drReader(4))
        Me.m_decAcceptedQuantity = CDec(drReader(5))
        Me.m_decAcceptedItemPrice = CDec(drReader(6))
        ' CStr(Nothing) gives Nothing, so a NULL Notes loads as Nothing rather than as an empty
        ' string.
        Me.m_strNotes = CStr(If(drReader.IsDBNull(7), Nothing, drReader(7)))
        ' DirectCast(Nothing, Decimal?) gives both branches of If a nullable type. With a plain
        ' Nothing, the result type would be Decimal and a NULL would load as 0.
        Me.m_decCreditLineQty = If(Not drReader.IsDBNull(8), CDec(drReader(8)), DirectCast(Nothing, Decimal?))
        Me.m_intRequestedCarton = If(Not drReader.IsDBNull(9), CInt(drReader(9)), DirectCast(Nothing, Integer?))
        Me.m_intAcceptedCarton = If(Not drReader.IsDBNull(10), CInt(drReader(10)), DirectCast(Nothing, Integer?))
        Me.m_dModified = If(Not drReader.IsDBNull(11), CDate(drReader(11)), DirectCast(Nothing, Date?))
        Me.m_strExternalLineNumber = CStr(If(drReader.IsDBNull(12), Nothing, drReader(12)))
    End Sub

    ''' <summary>
    ''' Fields whose ordinal is -1 are skipped and keep their defaults. A partial result set
    ''' therefore yields a partly filled object that still counts as existing and clean. If it is
    ''' later made dirty and saved, the UPDATE writes those defaults to every skipped column.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        If oOrdinals.FieldCreditLineID > -1 Then
            Me.m_intCreditLineID = CInt(drReader(oOrdinals.FieldCreditLineID))
        End If

        If oOrdinals.FieldCreditID > -1 Then
            Me.m_intCreditID = CInt(drReader(oOrdinals.FieldCreditID))
        End If

        If oOrdinals.FieldProductID > -1 Then
            Me.m_intProductID = CInt(drReader(oOrdinals.FieldProductID))
        End If

        If oOrdinals.FieldRequestedQuantity > -1 Then
            Me.m_decRequestedQuantity = CDec(drReader(oOrdinals.FieldRequestedQuantity))
        End If

        If oOrdinals.FieldRequestedItemPrice > -1 Then
            Me.m_decRequestedItemPrice = CDec(drReader(oOrdinals.FieldRequestedItemPrice))
        End If

        If oOrdinals.FieldAcceptedQuantity > -1 Then
            Me.m_decAcceptedQuantity = CDec(drReader(oOrdinals.FieldAcceptedQuantity))
        End If

        If oOrdinals.FieldAcceptedItemPrice > -1 Then
            Me.m_decAcceptedItemPrice = CDec(drReader(oOrdinals.FieldAcceptedItemPrice))
        End If

        If oOrdinals.FieldNotes > -1 Then
            Me.m_strNotes = CStr(If(drReader.IsDBNull(oOrdinals.FieldNotes), Nothing, drReader(oOrdinals.FieldNotes)))
        End If

        If oOrdinals.FieldCreditLineQty > -1 Then
            Me.m_decCreditLineQty = If(Not drReader.IsDBNull(oOrdinals.FieldCreditLineQty), CDec(drReader(oOrdinals.FieldCreditLineQty)), DirectCast(Nothing, Decimal?))
        End If

        If oOrdinals.FieldRequestedCarton > -1 Then
            Me.m_intRequestedCarton = If(Not drReader.IsDBNull(oOrdinals.FieldRequestedCarton), CInt(drReader(oOrdinals.FieldRequestedCarton)), DirectCast(Nothing, Integer?))
        End If

        If oOrdinals.FieldAcceptedCarton > -1 Then
            Me.m_intAcceptedCarton = If(Not drReader.IsDBNull(oOrdinals.FieldAcceptedCarton), CInt(drReader(oOrdinals.FieldAcceptedCarton)), DirectCast(Nothing, Integer?))
        End If

        If oOrdinals.FieldModified > -1 Then
            Me.m_dModified = If(Not drReader.IsDBNull(oOrdinals.FieldModified), CDate(drReader(oOrdinals.FieldModified)), DirectCast(Nothing, Date?))
        End If

        If oOrdinals.FieldExternalLineNumber > -1 Then
            Me.m_strExternalLineNumber = CStr(If(drReader.IsDBNull(oOrdinals.FieldExternalLineNumber), Nothing, drReader(oOrdinals.FieldExternalLineNumber)))
        End If
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Raises the event synchronously on the calling thread, using the property name exactly as the
    ''' setter passes it.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Indexes follow the parameter order added in CreateInsert, which omits CreditLineID because
    ''' the database assigns it. Reordering either side sends values to the wrong columns.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_intCreditID
        scCommand.Parameters(1).Value = Me.m_intProductID
        scCommand.Parameters(2).Value = Me.m_decRequestedQuantity
        scCommand.Parameters(3).Value = Me.m_decRequestedItemPrice
        scCommand.Parameters(4).Value = Me.m_decAcceptedQuantity
        scCommand.Parameters(5).Value = Me.m_decAcceptedItemPrice
        ' If(x, DBNull.Value) maps a Nothing string to SQL NULL. The nullable value types below
        ' need the DirectCast to Object so that both branches share a type.
        scCommand.Parameters(6).Value = If(Me.m_strNotes, DBNull.Value)
        scCommand.Parameters(7).Value = If(Me.m_decCreditLineQty, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(8).Value = If(Me.m_intRequestedCarton, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(9).Value = If(Me.m_intAcceptedCarton, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(10).Value = If(Me.m_dModified, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(11).Value = If(Me.m_strExternalLineNumber, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Index 0 is the key for the WHERE clause, matching the first parameter added in CreateUpdate.
    ''' Every other value sits one position later than in the insert layout.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_intCreditLineID
        scCommand.Parameters(1).Value = Me.m_intCreditID
        scCommand.Parameters(2).Value = Me.m_intProductID
        scCommand.Parameters(3).Value = Me.m_decRequestedQuantity
        scCommand.Parameters(4).Value = Me.m_decRequestedItemPrice
        scCommand.Parameters(5).Value = Me.m_decAcceptedQuantity
        scCommand.Parameters(6).Value = Me.m_decAcceptedItemPrice
        scCommand.Parameters(7).Value = If(Me.m_strNotes, DBNull.Value)
        scCommand.Parameters(8).Value = If(Me.m_decCreditLineQty, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(9).Value = If(Me.m_intRequestedCarton, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(10).Value = If(Me.m_intAcceptedCarton, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(11).Value = If(Me.m_dModified, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(12).Value = If(Me.m_strExternalLineNumber, DBNull.Value)
    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = Me.m_intCreditLineID
    End Sub

    ''' <summary>
    ''' Fills a row laid out by CreateBulkMergeTable, by index, and column 13 is __MODIFIED__
    ''' carrying the dirty flag. The key is included so the MERGE can match existing rows. A new
    ''' record's 0 matches no row unless the table holds one keyed 0.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = Me.m_intCreditLineID
        drRow(1) = Me.m_intCreditID
        drRow(2) = Me.m_intProductID
        drRow(3) = Me.m_decRequestedQuantity
        drRow(4) = Me.m_decRequestedItemPrice
        drRow(5) = Me.m_decAcceptedQuantity
        drRow(6) = Me.m_decAcceptedItemPrice
        drRow(7) = If(Me.m_strNotes, DBNull.Value)
        drRow(8) = If(Me.m_decCreditLineQty, DirectCast(DBNull.Value, Object))
        drRow(9) = If(Me.m_intRequestedCarton, DirectCast(DBNull.Value, Object))
        drRow(10) = If(Me.m_intAcceptedCarton, DirectCast(DBNull.Value, Object))
        drRow(11) = If(Me.m_dModified, DirectCast(DBNull.Value, Object))
        drRow(12) = If(Me.m_strExternalLineNumber, DBNull.Value)
        drRow(13) = Me.m_blnIsDirty
    End Sub

    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = Me.m_intCreditLineID
    End Sub

    ''' <summary>
    ''' Counts every row of CreditLines, with no filter.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Using scCommand As SqlCommand = DbSmsCreditLine.CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(DbSmsCreditLine.LoadFromScalar(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Returns all rows in no set order, since no ORDER BY is passed. An empty table gives an empty
    ''' list, not Nothing.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCreditLine)
        Using scCommand As SqlCommand = DbSmsCreditLine.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return DbSmsCreditLine.LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has the key. The key travels as a typed Int parameter built by
    ''' CreateParam, not as text in the SQL.
    ''' </summary>
    Public Shared Function LoadByID(intCreditLineID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsCreditLine
        Using scCommand As SqlCommand = DbSmsCreditLine.CreateSelect({"[CreditLineID] = @CreditLineID"},
                                                                       {DbSmsCreditLine.CreateParam("@CreditLineID", SqlDbType.Int, intCreditLineID)},
                                                                       Nothing, scConnection, stTransaction)
            Return DbSmsCreditLine.LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Issues an INSERT for a new object, an UPDATE for a dirty existing one, and nothing
    ''' otherwise. The flags are cleared only after the command runs without throwing, so a failed
    ''' save can be retried unchanged.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If Me.m_blnIsNew Then
            Using scCommand As SqlCommand = DbSmsCreditLine.CreateInsert(scConnection, stTransaction)
                Me.SetParamsInsert(scCommand)
                Using drReader As SqlDataReader = scCommand.ExecuteReader()
                    Try
                        ' Assigning through the property raises PropertyChanged for the new key.
                        ' If the INSERT returns no row, the key stays 0 while the flags below are
                        ' still cleared.
                        If drReader.Read() Then
                            Me.CreditLineID = CInt(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        ElseIf Me.m_blnIsDirty Then
            Using scCommand As SqlCommand = DbSmsCreditLine.CreateUpdate(scConnection, stTransaction)
                Me.SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                ' On this branch m_blnIsNew is already False, so in effect only the dirty flag
                ' changes.
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A new object has no row yet, so nothing is sent. The flags are left unchanged afterwards, so
    ''' a later Save of the same object runs an UPDATE that matches no row.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If Not Me.m_blnIsNew Then
            Using scCommand As SqlCommand = DbSmsCreditLine.CreateDelete(scConnection, stTransaction)
                Me.SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sends only new or dirty records to a merge that inserts and updates but never deletes, and
    ''' returns its counts. An empty or all-clean list still creates and drops #Source and returns
    ''' zero counts. Example: two new records and one dirty existing record give Changes(2, 1, 0),
    ''' with Total 3.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSmsCreditLine), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        ' A LinkedList collects the chosen records in list order. ToArray then fixes the positions
        ' that __RecordIndex__ refers back to.
        Dim llRecords As New LinkedList(Of DbSmsCreditLine)

        For Each oRecord As DbSmsCreditLine In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then llRecords.AddLast(oRecord)
        Next

        Return DbSmsCreditLine.BulkMerge(llRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Sends every record, clean or not, with deletes enabled. Afterwards CreditLines holds only
    ''' rows whose keys appear in the list, plus the rows just inserted; an empty list deletes the
    ''' whole table. Example: with table rows 5, 7 and 9, and a list holding a new record, a dirty
    ''' record 5 and a clean record 7, the merge inserts one row, updates 5, leaves 7 alone and
    ''' deletes 9, giving Changes(1, 1, 1).
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSmsCreditLine), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Return DbSmsCreditLine.BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes the rows whose keys the records carry and returns the affected row count. The
    ''' objects' flags are not changed. A key listed twice still removes its row only once, so the
    ''' count can be lower than the list length.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSmsCreditLine), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return DbSmsCreditLine.BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Runs the whole bulk path in order: create #Source, copy the records in, MERGE, read the
    ''' output, then drop #Source. The create sits outside the Try, so if it fails nothing is
    ''' dropped and the error surfaces directly.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords() As DbSmsCreditLine, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim oException As Exception = Nothing, oResult As Changes

        DbSmsCreditLine.CreateMergeSourceTempTable(scConnection, stTransaction)

        Try
            DbSmsCreditLine.UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scCommand As SqlCommand = DbSmsCreditLine.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oResult = DbSmsCreditLine.ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            ' The exception is held rather than thrown at once, so the Finally block can decide
            ' about dropping #Source first.
            oException = ex
        Finally
            ' The drop runs after success, or after a failure outside any transaction. After a
            ' failure inside the caller's transaction it is skipped and #Source stays on the
            ' connection. A later bulk call's CREATE TABLE then fails until the table is dropped
            ' or the transaction that created it is rolled back.
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DbSmsCreditLine.DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        ' Rethrows the held exception after cleanup. If the drop itself fails, that error
        ' propagates from the Finally block instead.
        If oException IsNot Nothing Then Throw oException

        ' Flags are cleared for each record sent, and only once the merge has succeeded, so a
        ' failed call leaves them intact for a retry.
        For Each oRecord As DbSmsCreditLine In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oResult
    End Function

    ''' <summary>
    ''' Follows the same create, fill, run and drop sequence as BulkMerge, with a one-column #Source
    ''' holding only keys.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords() As DbSmsCreditLine, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        Dim oException As Exception = Nothing, intResult As Integer

        DbSmsCreditLine.CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            ' Rows are built in array order, and each record's key is copied, including a new
            ' record's 0.
            Using dtData As DataTable = DbSmsCreditLine.CreateBulkDeleteTable()
                Dim oRow As DataRow

                For Each oRecord As DbSmsCreditLine In atRecords
                    oRow = dtData.NewRow()

                    oRecord.SetRowDelete(oRow)
                    dtData.Rows.Add(oRow)
                Next

                ' Passing the transaction makes the copy join the caller's transaction. When one
                ' is given, it must belong to this connection.
                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"

                    For Each oColumn As DataColumn In dtData.Columns
                        ' Columns are mapped by name, so the DataTable's column order does not
                        ' need to match #Source.
                        scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next

                    scBulkCopy.WriteToServer(dtData)
                End Using
            End Using

            Using scCommand As SqlCommand = DbSmsCreditLine.CreateBulkDelete(scConnection, stTransaction)
                ' ExecuteNonQuery returns the number of rows removed by the join.
                intResult = scCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            oException = ex
        Finally
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DbSmsCreditLine.DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then Throw oException

        Return intResult
    End Function

    ''' <summary>
    ''' Reads the rows the MERGE writes through its OUTPUT clause. Each row holds the key after the
    ''' action, the action name and the source row's index.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords() As DbSmsCreditLine, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                Dim strMergeAction As String

                While drReader.Read()
                    ' For inserts and updates the index is present, and the record at that array
                    ' position receives its key. For deletes, both the inserted key and the source
                    ' index are NULL, so the row is only counted. Example: a new record at
                    ' position 2 inserted as key 41 returns (41, INSERT, 2), and
                    ' atRecords(2).CreditLineID becomes 41. For an update, the same key is
                    ' reassigned and the setter does nothing.
                    If Not drReader.IsDBNull(2) Then atRecords(CInt(drReader(2))).CreditLineID = CInt(drReader(0))

                    ' $action yields INSERT, UPDATE or DELETE. Lowercasing makes the match
                    ' case-independent, and any other text is ignored.
                    strMergeAction = CStr(drReader(1)).ToLower()

                    Select Case strMergeAction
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
    ''' Rows are added in array order. That is the order the bulk copy writes them, and so the order
    ''' in which #Source assigns identity values.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbSmsCreditLine, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using dtData As DataTable = DbSmsCreditLine.CreateBulkMergeTable()
            Dim oRow As DataRow

            For Each oRecord As DbSmsCreditLine In atRecords
                oRow = dtData.NewRow()

                oRecord.SetRowMerge(oRow)
                dtData.Rows.Add(oRow)
            Next

            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"

                ' Mapping by name leaves __RecordIndex__ unmapped, so its IDENTITY(0, 1) numbers
                ' the rows 0, 1, 2 and so on in the order they arrive. ProcessMerge treats those
                ' numbers as positions in atRecords.
                For Each oColumn As DataColumn In dtData.Columns
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next

                scBulkCopy.WriteToServer(dtData)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' #Source is a session temporary table, visible only to this connection and kept until it is
    ''' dropped or the session ends; a second CREATE on the same connection fails while one exists.
    ''' The decimal columns widen to DECIMAL(29,9). __MODIFIED__ is NOT NULL, so every uploaded row
    ''' must carry the flag, which SetRowMerge always writes.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strQuery As String = "CREATE TABLE [#Source] ([CreditLineID] INT, [CreditID] INT, [ProductID] INT, [RequestedQuantity] DECIMAL(29,9), [RequestedItemPrice] DECIMAL(29,9), [AcceptedQuantity] DECIMAL(29,9), [AcceptedItemPrice] DECIMAL(29,9), [Notes] NTEXT, [CreditLineQty] DECIMAL(29,9), [RequestedCarton] INT, [AcceptedCarton] INT, [Modified] DATETIME, [ExternalLineNumber] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Only the key column is needed for the delete join.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strQuery As String = "CREATE TABLE [#Source] ([CreditLineID] INT)"

        Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Both bulk paths use this, since each creates a temporary table under the same name.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strQuery As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names must match #Source for the name-based bulk copy mappings, and their order must
    ''' match the indexes SetRowMerge writes. __RecordIndex__ has no column here, so the identity
    ''' supplies it.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtData As New DataTable("CreditLines")

        dtData.Columns.Add("CreditLineID", GetType(Integer))
        dtData.Columns.Add("CreditID", GetType(Integer))
        dtData.Columns.Add("ProductID", GetType(Integer))
        dtData.Columns.Add("RequestedQuantity", GetType([Decimal]))
        dtData.Columns.Add("RequestedItemPrice", GetType([Decimal]))
        dtData.Columns.Add("AcceptedQuantity", GetType([Decimal]))
        dtData.Columns.Add("AcceptedItemPrice", GetType([Decimal]))
        dtData.Columns.Add("Notes", GetType([String]))
        dtData.Columns.Add("CreditLineQty", GetType(Decimal))
        dtData.Columns.Add("RequestedCarton", GetType(Integer))
        dtData.Columns.Add("AcceptedCarton", GetType(Integer))
        dtData.Columns.Add("Modified", GetType(Date))
        dtData.Columns.Add("ExternalLineNumber", GetType(String))
        dtData.Columns.Add(DbSmsCreditLine.BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

        Return dtData
    End Function

    ''' <summary>
    ''' Holds a single key column, written at index 0 by SetRowDelete.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtData As New DataTable("CreditLines")

        dtData.Columns.Add("CreditLineID", GetType(Integer))

        Return dtData
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query yields no rows.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Reads at most one row through the positional constructor. Further rows are ignored, and no
    ''' row yields Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCreditLine
        Dim oRecord As DbSmsCreditLine = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then
                    oRecord = New DbSmsCreditLine(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return oRecord
    End Function

    ''' <summary>
    ''' Builds one object per row through the positional constructor, so the command must select its
    ''' columns in CreateSelect's order.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCreditLine)
        Dim lstRecords As New List(Of DbSmsCreditLine)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                Do While drReader.Read()
                    lstRecords.Add(New DbSmsCreditLine(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Swaps non-Unicode string types for their Unicode counterparts: Char becomes NChar, VarChar
    ''' becomes NVarChar and Text becomes NText. Other types pass through unchanged.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Select Case sdtType
            Case SqlDbType.Char : sdtType = SqlDbType.NChar
            Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
            Case SqlDbType.Text : sdtType = SqlDbType.NText
        End Select

        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strQuery As String = "SELECT COUNT(*)" & vbCrLf &
                                 "FROM [CreditLines]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strQuery &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand
    End Function

    ''' <summary>
    ''' Overload without a limit; it passes -1, which means no TOP clause.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Return DbSmsCreditLine.CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(),
            astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strQuery As String

        ' Any negative limit omits TOP, while 0 gives TOP (0) and so an empty result.
        If intLimit < 0 Then
            strQuery = "SELECT "
        Else
            strQuery = "SELECT TOP (" & intLimit & ") "
        End If

        ' This column order is the one the positional constructor and EscapedSelectFields assume.
        strQuery &= "[CreditLineID], [CreditID], [ProductID], [RequestedQuantity], [RequestedItemPrice], [AcceptedQuantity], [AcceptedItemPrice], [Notes], [CreditLineQty], [RequestedCarton], [AcceptedCarton], [Modified], [ExternalLineNumber]" & vbCrLf &
                    "FROM [CreditLines]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then strQuery &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        ' Sort entries are joined with commas verbatim, so each entry may carry ASC or DESC.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then strQuery &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand
    End Function

    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strQuery As String = "DECLARE @Output TABLE([CreditLineID] INT);" & vbCrLf &
                                 "INSERT INTO [CreditLines] ([CreditID], [ProductID], [RequestedQuantity], [RequestedItemPrice], [AcceptedQuantity], [AcceptedItemPrice], [Notes], [CreditLineQty], [RequestedCarton], [AcceptedCarton], [Modified], [ExternalLineNumber])" & vbCrLf &
                                 "OUTPUT INSERTED.[CreditLineID] INTO @Output" & vbCrLf &
                                 "VALUES (@CreditID, @ProductID, @RequestedQuantity, @RequestedItemPrice, @AcceptedQuantity, @AcceptedItemPrice, @Notes, @CreditLineQty, @RequestedCarton, @AcceptedCarton, @Modified, @ExternalLineNumber);" & vbCrLf &
                                 "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT}

        ' Parameters are added without sizes, so the provider infers them from each value. Their
        ' order is the index layout that SetParamsInsert writes.
        scCommand.Parameters.Add("@CreditID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
        scCommand.Parameters.Add("@RequestedQuantity", SqlDbType.Decimal)
        scCommand.Parameters.Add("@RequestedItemPrice", SqlDbType.Decimal)
        scCommand.Parameters.Add("@AcceptedQuantity", SqlDbType.Decimal)
        scCommand.Parameters.Add("@AcceptedItemPrice", SqlDbType.Decimal)
        scCommand.Parameters.Add("@Notes", SqlDbType.NText)
        scCommand.Parameters.Add("@CreditLineQty", SqlDbType.Decimal)
        scCommand.Parameters.Add("@RequestedCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@AcceptedCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@Modified", SqlDbType.DateTime)
        scCommand.Parameters.Add("@ExternalLineNumber", SqlDbType.NVarChar)

        Return scCommand
    End Function

    ''' <summary>
    ''' Overwrites every non-key column, not just the changed ones, in the row whose key matches.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strQuery As String = "UPDATE [CreditLines]" & vbCrLf &
                                 "SET [CreditID] = @CreditID, [ProductID] = @ProductID, [RequestedQuantity] = @RequestedQuantity, [RequestedItemPrice] = @RequestedItemPrice, [AcceptedQuantity] = @AcceptedQuantity, [AcceptedItemPrice] = @AcceptedItemPrice, [Notes] = @Notes, [CreditLineQty] = @CreditLineQty, [RequestedCarton] = @RequestedCarton, [AcceptedCarton] = @AcceptedCarton, [Modified] = @Modified, [ExternalLineNumber] = @ExternalLineNumber" & vbCrLf &
                                 "WHERE ([CreditLineID] = @CreditLineID)"

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT}

        scCommand.Parameters.Add("@CreditLineID", SqlDbType.Int)
        scCommand.Parameters.Add("@CreditID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
        scCommand.Parameters.Add("@RequestedQuantity", SqlDbType.Decimal)
        scCommand.Parameters.Add("@RequestedItemPrice", SqlDbType.Decimal)
        scCommand.Parameters.Add("@AcceptedQuantity", SqlDbType.Decimal)
        scCommand.Parameters.Add("@AcceptedItemPrice", SqlDbType.Decimal)
        scCommand.Parameters.Add("@Notes", SqlDbType.NText)
        scCommand.Parameters.Add("@CreditLineQty", SqlDbType.Decimal)
        scCommand.Parameters.Add("@RequestedCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@AcceptedCarton", SqlDbType.Int)
        scCommand.Parameters.Add("@Modified", SqlDbType.DateTime)
        scCommand.Parameters.Add("@ExternalLineNumber", SqlDbType.NVarChar)

        Return scCommand
    End Function

    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strQuery As String = "DELETE FROM [CreditLines]" & vbCrLf &
                                 "WHERE [CreditLineID] = @CreditLineID"

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT}

        scCommand.Parameters.Add("@CreditLineID", SqlDbType.Int)

        Return scCommand
    End Function

    ''' <summary>
    ''' Builds a MERGE that matches #Source rows to CreditLines by key, treating two NULL keys as
    ''' equal. Optional partition fields add equality conditions to the match. They also limit
    ''' deletes to rows whose partition columns equal parameters named "@" plus the field, which the
    ''' caller must add to the returned command. BulkMerge passes Nothing, so it needs none.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strQuery As String = "DECLARE @Output TABLE([CreditLineID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
                                 "MERGE INTO [CreditLines] AS d" & vbCrLf &
                                 "USING [#Source] AS s" & vbCrLf &
                                 "ON (((d.[CreditLineID] IS NOT NULL AND s.[CreditLineID] IS NOT NULL AND d.[CreditLineID] = s.[CreditLineID]) OR (d.[CreditLineID] IS NULL AND s.[CreditLineID] IS NULL)))" & vbCrLf

        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            ' Column references are escaped with EscapeSqlName, but the parameter names in the
            ' delete clause use the raw field text.
            strQuery &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & DbSmsCreditLine.EscapeSqlName(strField) & " = s." & DbSmsCreditLine.EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
        End If

        ' A source row with no matching key is inserted without CreditLineID, so the database
        ' assigns the key.
        If blnInsert Then
            strQuery &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strQuery &= "    THEN INSERT ([CreditID], [ProductID], [RequestedQuantity], [RequestedItemPrice], [AcceptedQuantity], [AcceptedItemPrice], [Notes], [CreditLineQty], [RequestedCarton], [AcceptedCarton], [Modified], [ExternalLineNumber])" & vbCrLf
            strQuery &= "    VALUES (s.[CreditID], s.[ProductID], s.[RequestedQuantity], s.[RequestedItemPrice], s.[AcceptedQuantity], s.[AcceptedItemPrice], s.[Notes], s.[CreditLineQty], s.[RequestedCarton], s.[AcceptedCarton], s.[Modified], s.[ExternalLineNumber])" & vbCrLf
        End If

        ' Target rows absent from #Source are deleted. With no partition fields, this covers the
        ' whole table.
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strQuery &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & DbSmsCreditLine.EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
            Else
                strQuery &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If

            strQuery &= "    THEN DELETE" & vbCrLf
        End If

        If blnUpdate Then
            ' A matched row is updated only when __MODIFIED__ is 1, so clean records in a Sync are
            ' matched but neither changed nor reported in the output. The column needs no alias
            ' because only #Source has it.
            strQuery &= "WHEN MATCHED AND " & DbSmsCreditLine.EscapeSqlName(DbSmsCreditLine.BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strQuery &= "    THEN UPDATE SET d.[CreditID] = s.[CreditID], d.[ProductID] = s.[ProductID], d.[RequestedQuantity] = s.[RequestedQuantity], d.[RequestedItemPrice] = s.[RequestedItemPrice], d.[AcceptedQuantity] = s.[AcceptedQuantity], d.[AcceptedItemPrice] = s.[AcceptedItemPrice], d.[Notes] = s.[Notes], d.[CreditLineQty] = s.[CreditLineQty], d.[RequestedCarton] = s.[RequestedCarton], d.[AcceptedCarton] = s.[AcceptedCarton], d.[Modified] = s.[Modified], d.[ExternalLineNumber] = s.[ExternalLineNumber]" & vbCrLf
        End If

        ' For deleted rows, both INSERTED values and s.[__RecordIndex__] are NULL, and
        ' ProcessMerge relies on that to skip key assignment.
        strQuery &= "OUTPUT INSERTED.[CreditLineID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strQuery &= "SELECT * FROM @Output"

        Return New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Deletes each target row whose key appears in #Source, once even if several source rows carry
    ''' that key.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strQuery As String = "DELETE d" & vbCrLf &
                                 "FROM [CreditLines] d" & vbCrLf &
                                 "INNER JOIN [#Source] s ON (((d.[CreditLineID] IS NOT NULL AND s.[CreditLineID] IS NOT NULL AND d.[CreditLineID] = s.[CreditLineID]) OR (d.[CreditLineID] IS NULL AND s.[CreditLineID] IS NULL)))"

        Return New SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Brackets a name and doubles any closing bracket inside it, so "a]b" becomes "[a]]b]".
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

#End Region

#Region " Async Methods "

    ''' <summary>
    ''' Async counterpart of BulkMerge, with the same order of steps and the same rules for flags
    ''' and cleanup.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords() As DbSmsCreditLine, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim oException As Exception = Nothing, oResult As Changes

        Await DbSmsCreditLine.CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try
            Await DbSmsCreditLine.UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scCommand As SqlCommand = DbSmsCreditLine.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oResult = Await DbSmsCreditLine.ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            oException = ex
        Finally
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                ' The drop here runs synchronously, blocking the caller while the statement
                ' executes.
                DbSmsCreditLine.DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then Throw oException

        For Each oRecord As DbSmsCreditLine In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oResult
    End Function

    ''' <summary>
    ''' Async counterpart of BulkDelete, with the same sequence and cleanup rules.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords() As DbSmsCreditLine, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Dim oException As Exception = Nothing, intResult As Integer

        Await DbSmsCreditLine.CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            Using dtData As DataTable = DbSmsCreditLine.CreateBulkDeleteTable()
                Dim oRow As DataRow

                For Each oRecord As DbSmsCreditLine In atRecords
                    oRow = dtData.NewRow()

                    oRecord.SetRowDelete(oRow)
                    dtData.Rows.Add(oRow)
                Next

                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"

                    For Each oColumn As DataColumn In dtData.Columns
                        scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next

                    Await scBulkCopy.WriteToServerAsync(dtData)
                End Using
            End Using

            Using scCommand As SqlCommand = DbSmsCreditLine.CreateBulkDelete(scConnection, stTransaction)
                intResult = Await scCommand.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            oException = ex
        Finally
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DbSmsCreditLine.DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If oException IsNot Nothing Then Throw oException

        Return intResult
    End Function

    ''' <summary>
    ''' Async counterpart of ProcessMerge. It maps output rows to records by the same index rule and
    ''' skips rows whose index is NULL.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(atRecords() As DbSmsCreditLine, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer

        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                Dim strMergeAction As String

                While Await drReader.ReadAsync()
                    If Not drReader.IsDBNull(2) Then atRecords(CInt(drReader(2))).CreditLineID = CInt(drReader(0))

                    strMergeAction = CStr(drReader(1)).ToLower()

                    Select Case strMergeAction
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
    ''' Async counterpart of UploadMergeRecordsToTemp; rows still go in array order, so the identity
    ''' numbering matches array positions.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords() As DbSmsCreditLine, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Using dtData As DataTable = DbSmsCreditLine.CreateBulkMergeTable()
            Dim oRow As DataRow

            For Each oRecord As DbSmsCreditLine In atRecords
                oRow = dtData.NewRow()

                oRecord.SetRowMerge(oRow)
                dtData.Rows.Add(oRow)
            Next

            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"

                For Each oColumn As DataColumn In dtData.Columns
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next

                Await scBulkCopy.WriteToServerAsync(dtData)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Must keep the same definition as CreateMergeSourceTempTable, because both paths share
    ''' CreateBulkMergeTable and CreateBulkMerge.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strQuery As String = "CREATE TABLE [#Source] ([CreditLineID] INT, [CreditID] INT, [ProductID] INT, [RequestedQuantity] DECIMAL(29,9), [RequestedItemPrice] DECIMAL(29,9), [AcceptedQuantity] DECIMAL(29,9), [AcceptedItemPrice] DECIMAL(29,9), [Notes] NTEXT, [CreditLineQty] DECIMAL(29,9), [RequestedCarton] INT, [AcceptedCarton] INT, [Modified] DATETIME, [ExternalLineNumber] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strQuery As String = "CREATE TABLE [#Source] ([CreditLineID] INT)"

        Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Awaited drop of #Source, using the same statement as DropSourceTempTable.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim strQuery As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = DbSmsCreditLine.SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    ''' <summary>
    ''' Uses the positional constructor, like LoadFromCommand; no row yields Nothing.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCreditLine)
        Dim oRecord As DbSmsCreditLine = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    oRecord = New DbSmsCreditLine(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return oRecord
    End Function

    ''' <summary>
    ''' Builds the list through the positional constructor; an empty result gives an empty list.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCreditLine))
        Dim lstRecords As New List(Of DbSmsCreditLine)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                Do While Await drReader.ReadAsync()
                    lstRecords.Add(New DbSmsCreditLine(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = DbSmsCreditLine.CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await DbSmsCreditLine.LoadFromScalarAsync(scCommand))
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCreditLine))
        Using scCommand As SqlCommand = DbSmsCreditLine.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await DbSmsCreditLine.LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has the key, as LoadByID does.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(intCreditLineID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCreditLine)
        Using scCommand As SqlCommand = DbSmsCreditLine.CreateSelect({"[CreditLineID] = @CreditLineID"},
                                                                       {DbSmsCreditLine.CreateParam("@CreditLineID", SqlDbType.Int, intCreditLineID)},
                                                                       Nothing, scConnection, stTransaction)
            Return Await DbSmsCreditLine.LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Makes the same INSERT, UPDATE or no-op choice as Save, and clears the flags only after the
    ''' awaited command completes.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Me.m_blnIsNew Then
            Using scCommand As SqlCommand = DbSmsCreditLine.CreateInsert(scConnection, stTransaction)
                Me.SetParamsInsert(scCommand)
                Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
                    Try
                        If Await drReader.ReadAsync() Then
                            Me.CreditLineID = CInt(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        ElseIf Me.m_blnIsDirty Then
            Using scCommand As SqlCommand = DbSmsCreditLine.CreateUpdate(scConnection, stTransaction)
                Me.SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Like Delete, sends nothing for a new object and leaves its flags unchanged afterwards.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Not Me.m_blnIsNew Then
            Using scCommand As SqlCommand = DbSmsCreditLine.CreateDelete(scConnection, stTransaction)
                Me.SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Filters to new or dirty records and merges without deletes, as Save does.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsCreditLine), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim llRecords As New LinkedList(Of DbSmsCreditLine)

        For Each oRecord As DbSmsCreditLine In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then llRecords.AddLast(oRecord)
        Next

        Return Await DbSmsCreditLine.BulkMergeAsync(llRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Like Sync, deletes every row of CreditLines whose key is absent from the list.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSmsCreditLine), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await DbSmsCreditLine.BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Returns the number of rows deleted, as Delete does.
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSmsCreditLine), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await DbSmsCreditLine.BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

#End Region

End Class
