Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

''' <summary>
''' Holds one row of the ProductCategory table, keyed by a GUID and carrying a three-state active
''' flag. Records made with New get their key at once, and loaded records come through the reader
''' constructor from a command built by CreateSelect.
''' </summary>
Public Class DbSmsProductCategory
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        m_blnIsNew = True
        ' A new record receives a fresh GUID straight away, so its ID is not Guid.Empty before it
        ' is saved.
        m_gProductCategoryID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' DirectCast needs column 0 to already hold a Guid, so the key column must be non-null and
        ' of uniqueidentifier type.
        m_gProductCategoryID = DirectCast(drReader(0), Guid)
        m_strProductCategoryDescription = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        ' NULL becomes Nothing; otherwise the value is wrapped as a Boolean?. The explicit New
        ' Boolean? gives both branches of If a nullable type, so Nothing stays "unknown" instead
        ' of turning into False.
        m_blnProductCategoryActive = If(drReader.IsDBNull(2), Nothing, New Boolean?(CBool(drReader(2))))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' This constant is used as CommandTimeout on each command from CreateSelect.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_gProductCategoryID As Guid
    Private m_strProductCategoryDescription As String
    Private m_blnProductCategoryActive As Boolean?
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property ProductCategoryID As Guid
        Get
            Return m_gProductCategoryID
        End Get
        Set(value As Guid)
            ' Guids are compared by value, so assigning an equal key raises no event. A key change
            ' is announced but does not set the dirty flag.
            If Not Object.Equals(m_gProductCategoryID, value) Then
                m_gProductCategoryID = value
                RaisePropertyChanged("ProductCategoryID")
            End If
        End Set
    End Property

    Public Property ProductCategoryDescription As String
        Get
            Return m_strProductCategoryDescription
        End Get
        Set(value As String)
            ' A description change marks the record dirty and notifies listeners; writing the same
            ' value does neither.
            If Not Object.Equals(m_strProductCategoryDescription, value) Then
                m_strProductCategoryDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCategoryDescription")
            End If
        End Set
    End Property

    Public Property ProductCategoryActive As Boolean?
        Get
            Return m_blnProductCategoryActive
        End Get
        Set(value As Boolean?)
            ' Object.Equals tells Nothing apart from False, so moving from unknown to False counts
            ' as a change and marks the record dirty.
            If Not Object.Equals(m_blnProductCategoryActive, value) Then
                m_blnProductCategoryActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCategoryActive")
            End If
        End Set
    End Property

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsProductCategory)
        ' The query has no filter and no sort, so every category is returned in server order,
        ' whether active or not.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsProductCategory))
        ' Return Await finishes the load before the Using disposes the command.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsProductCategory)
        Dim lstRecords As New Generic.List(Of DbSmsProductCategory)
        ' The loop adds one record per row until Read returns False; an empty table gives an empty
        ' list.
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsProductCategory(drReader))
                End While
            Finally
                ' The reader is closed in Finally, even if a row fails to convert.
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of Generic.List(Of DbSmsProductCategory))
        Dim lstRecords As New Generic.List(Of DbSmsProductCategory)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                ' Each row fetch is awaited, while the values of the row are read by the shared
                ' reader constructor.
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsProductCategory(drReader))
                End While
            Finally
                ' The reader is closed before the list leaves the method, whether the loop ends
                ' normally or faults.
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [ProductCategoryID], [ProductCategoryDescription], [ProductCategoryActive]" & vbNewLine & "FROM [ProductCategory]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is bracketed and joined with AND. For example,
            ' {"[ProductCategoryActive] = 1"} gives WHERE ([ProductCategoryActive] = 1).
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort terms go into ORDER BY in array order; a Nothing or empty array leaves the order to
        ' the server.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameter names must match those used in the WHERE text.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsProductCategory

End Namespace
