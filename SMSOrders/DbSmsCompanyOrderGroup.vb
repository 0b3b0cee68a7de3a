Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

''' <summary>
''' Maps rows of the [CompanyOrderGroups] table to objects that raise a change event whenever a
''' property takes a new value. Both load methods, one blocking and one asynchronous, build their
''' query with CreateSelect filtered to active groups. They pass the command to a list loader, which
''' builds one record per row through the reader constructor. That constructor reads columns by
''' position, so it must change together with CreateSelect's column list. Records made with the
''' public constructor get a fresh key at once instead of one read from the database.
''' </summary>
Public Class DbSmsCompanyOrderGroup
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' A new record is flagged new and gets a random Guid key immediately, rather than waiting for
    ''' the database to assign one.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
        m_gCompanyOrderGroupID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns 1 and 2 are converted without a DBNull check, so this relies on them never being
        ' NULL; CInt or CBool on DBNull throws and aborts the whole load.
        m_gCompanyOrderGroupID = DirectCast(drReader(0), Guid)
        m_intSourceCompanyID = CInt(drReader(1))
        m_blnCompanyOrderGroupActive = CBool(drReader(2))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' CommandTimeout counts seconds, so every command built here may wait up to 30000 seconds
    ''' before timing out.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_gCompanyOrderGroupID As Guid
    Private m_intSourceCompanyID As Integer
    Private m_blnCompanyOrderGroupActive As Boolean
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property CompanyOrderGroupID As Guid
        Get
            Return m_gCompanyOrderGroupID
        End Get
        Set(value As Guid)
            ' Setting the key raises PropertyChanged like the other setters but, unlike them,
            ' leaves the dirty flag alone.
            If Not Object.Equals(m_gCompanyOrderGroupID, value) Then
                m_gCompanyOrderGroupID = value
                RaisePropertyChanged("CompanyOrderGroupID")
            End If
        End Set
    End Property

    Public Property SourceCompanyID As Integer
        Get
            Return m_intSourceCompanyID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intSourceCompanyID, value) Then
                m_intSourceCompanyID = value
                ' Only a real change marks the record dirty and raises the event; assigning the
                ' current value again does neither.
                m_blnIsDirty = True
                RaisePropertyChanged("SourceCompanyID")
            End If
        End Set
    End Property

    Public Property CompanyOrderGroupActive As Boolean
        Get
            Return m_blnCompanyOrderGroupActive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnCompanyOrderGroupActive, value) Then
                m_blnCompanyOrderGroupActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOrderGroupActive")
            End If
        End Set
    End Property

    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsCompanyOrderGroup)
        ' The condition needs no parameters and no sort, so both of those arrays are Nothing;
        ' CreateSelect wraps the condition in its own parentheses.
        Using scCommand As SqlCommand = CreateSelect({"[CompanyOrderGroupActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadAllActiveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsCompanyOrderGroup))
        Using scCommand As SqlCommand = CreateSelect({"[CompanyOrderGroupActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            ' The Using block disposes the command only after the awaited load has read every row.
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsCompanyOrderGroup)
        Dim lstRecords As New Generic.List(Of DbSmsCompanyOrderGroup)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsCompanyOrderGroup(drReader))
                End While
            Finally
                ' Closing in Finally frees the connection for the next command even when a row
                ' fails to convert; the exception still escapes and the partly filled list is
                ' dropped.
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of Generic.List(Of DbSmsCompanyOrderGroup))
        Dim lstRecords As New Generic.List(Of DbSmsCompanyOrderGroup)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsCompanyOrderGroup(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' The column order here is the order the reader constructor reads by position: 0 key, 1
        ' source company, 2 active flag.
        Dim sql As String = "SELECT [CompanyOrderGroupID], [SourceCompanyID], [CompanyOrderGroupActive]" & vbNewLine & "FROM [CompanyOrderGroups]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition gets its own parentheses and the conditions are joined with AND, so
            ' {"a", "b OR c"} becomes WHERE (a) AND (b OR c) on separate lines, keeping an OR
            ' inside its own condition.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are attached only when given, and their names must match the @ names used in
        ' the condition strings.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsCompanyOrderGroup

End Namespace
