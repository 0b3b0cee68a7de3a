Imports System.Data.SqlClient

''' <summary>
''' Maps rows of WebOrderDownloaded, keyed by a Guid, to change-notifying objects. These are loaded
''' by site and written back by SaveAsync, which chooses between insert and update from the new and
''' dirty flags.
''' </summary>
Public Class DbSmsWebOrderDownloaded
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        m_blnIsNew = True
        ' The key is generated here at construction, so a new record already carries the ID that
        ' its later INSERT stores.
        m_gWebOrderDownloadedID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Both Guid columns are cast directly and must not be NULL. Only the order identifier maps
        ' DBNull to Nothing.
        m_gWebOrderDownloadedID = DirectCast(drReader(0), Guid)
        m_gWebOrderSiteID = DirectCast(drReader(1), Guid)
        m_strWebOrderDownloadedOrderIdentifier = CStr(If(drReader.IsDBNull(2), Nothing, drReader(2)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    Private m_gWebOrderDownloadedID As Guid
    Private m_gWebOrderSiteID As Guid
    Private m_strWebOrderDownloadedOrderIdentifier As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property WebOrderDownloadedID As Guid
        Get
            Return m_gWebOrderDownloadedID
        End Get
        Set(value As Guid)
            ' Changing the ID sets no dirty flag, yet the UPDATE locates its row by this ID. On a
            ' loaded record, a changed ID therefore makes the next update target the row holding
            ' the new ID.
            If Not Object.Equals(m_gWebOrderDownloadedID, value) Then
                m_gWebOrderDownloadedID = value
                RaisePropertyChanged("WebOrderDownloadedID")
            End If
        End Set
    End Property

    Public Property WebOrderSiteID As Guid
        Get
            Return m_gWebOrderSiteID
        End Get
        Set(value As Guid)
            If Not Object.Equals(m_gWebOrderSiteID, value) Then
                m_gWebOrderSiteID = value
                ' A real change marks the record dirty, which is what lets SaveAsync send an
                ' UPDATE for a loaded record.
                m_blnIsDirty = True
                RaisePropertyChanged("WebOrderSiteID")
            End If
        End Set
    End Property

    Public Property WebOrderDownloadedOrderIdentifier As String
        Get
            Return m_strWebOrderDownloadedOrderIdentifier
        End Get
        Set(value As String)
            If Not Object.Equals(m_strWebOrderDownloadedOrderIdentifier, value) Then
                m_strWebOrderDownloadedOrderIdentifier = value
                m_blnIsDirty = True
                RaisePropertyChanged("WebOrderDownloadedOrderIdentifier")
            End If
        End Set
    End Property

    Public Shared Async Function LoadAllByWebOrderSiteIDAsync(gWebOrderSiteID As Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsWebOrderDownloaded))
        ' Filters on the site through a UniqueIdentifier parameter, producing WHERE
        ' ([WebOrderSiteID] = @WebOrderSiteID). A site with no rows yields an empty list.
        Using scCommand As SqlCommand = CreateSelect({"[WebOrderSiteID] = @WebOrderSiteID"}, {CreateParam("@WebOrderSiteID", SqlDbType.UniqueIdentifier, gWebOrderSiteID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function

    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        ' A new record is inserted whether or not it is dirty. A loaded record is updated only
        ' after a setter has marked it dirty; otherwise no command is sent.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                ' The flags are cleared only after the command completes. If ExecuteNonQueryAsync
                ' throws, they stay as they were, so calling SaveAsync again repeats the same
                ' insert.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                m_blnIsNew = False
                ' Clearing the dirty flag here means a second SaveAsync with no further changes
                ' sends nothing.
                m_blnIsDirty = False
            End Using ' scCommand
        End If
    End Function

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' Values are set by index, so this order must match the order in which CreateInsert adds
        ' parameters: 0 is the ID, 1 the site ID, and 2 the order identifier.
        scCommand.Parameters(0).Value = m_gWebOrderDownloadedID
        scCommand.Parameters(1).Value = m_gWebOrderSiteID
        ' A Nothing identifier is sent as DBNull, so the column receives NULL.
        scCommand.Parameters(2).Value = If(m_strWebOrderDownloadedOrderIdentifier, DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' CreateUpdate adds its parameters in the same order as CreateInsert, even though its SQL
        ' names the ID last, so the same indices apply.
        scCommand.Parameters(0).Value = m_gWebOrderDownloadedID
        scCommand.Parameters(1).Value = m_gWebOrderSiteID
        scCommand.Parameters(2).Value = If(m_strWebOrderDownloadedOrderIdentifier, DBNull.Value)
    End Sub

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of Generic.List(Of DbSmsWebOrderDownloaded))
        Dim lstRecords As New Generic.List(Of DbSmsWebOrderDownloaded)
        ' The reader is opened and advanced asynchronously, one awaited ReadAsync per row, until
        ' it returns False.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsWebOrderDownloaded(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [WebOrderDownloadedID], [WebOrderSiteID], [WebOrderDownloadedOrderIdentifier]" & vbNewLine & "FROM [WebOrderDownloaded]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is wrapped in parentheses and joined with AND on new lines, so a
            ' single condition gives WHERE (condition). Values go in aspParams, never in the text.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Columns are listed in the same order as the parameters added below, which is the order
        ' SetParamsInsert relies on.
        Dim sql As String = "INSERT INTO [WebOrderDownloaded] ([WebOrderDownloadedID], [WebOrderSiteID], [WebOrderDownloadedOrderIdentifier])" & vbNewLine &
            "VALUES (@WebOrderDownloadedID, @WebOrderSiteID, @WebOrderDownloadedOrderIdentifier)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@WebOrderDownloadedID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@WebOrderSiteID", SqlDbType.UniqueIdentifier)
        ' The NVarChar parameter is added without a size, so its length is taken from the value
        ' supplied at execution.
        scCommand.Parameters.Add("@WebOrderDownloadedOrderIdentifier", SqlDbType.NVarChar)
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Only the row whose ID matches is updated. If no row has that ID, zero rows are affected
        ' and no error is raised.
        Dim sql As String = "UPDATE [WebOrderDownloaded]" & vbNewLine &
            "SET [WebOrderSiteID] = @WebOrderSiteID, [WebOrderDownloadedOrderIdentifier] = @WebOrderDownloadedOrderIdentifier" & vbNewLine &
            "WHERE ([WebOrderDownloadedID] = @WebOrderDownloadedID)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@WebOrderDownloadedID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@WebOrderSiteID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@WebOrderDownloadedOrderIdentifier", SqlDbType.NVarChar)
        Return scCommand
    End Function

End Class ' DbSmsWebOrderDownloaded
