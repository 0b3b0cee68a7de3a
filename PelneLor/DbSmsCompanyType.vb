Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

Public Class DbSmsCompanyType
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' Marks the instance as new; the dirty flag stays False until CompanyTypeDesc changes.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' The ID column is converted with CShort and no IsDBNull check, so a NULL there throws
        ' InvalidCastException.
        m_shtCompanyTypeID = CShort(drReader(0))
        ' NULL descriptions arrive as Nothing, not DBNull.
        m_strCompanyTypeDesc = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Used as CommandTimeout on every generated command; that property counts seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_shtCompanyTypeID As Short
    Private m_strCompanyTypeDesc As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property CompanyTypeID As Short
        Get
            Return m_shtCompanyTypeID
        End Get
        Set(value As Short)
            ' A changed ID notifies listeners but is not tracked as dirty, unlike CompanyTypeDesc.
            If Not Object.Equals(m_shtCompanyTypeID, value) Then
                m_shtCompanyTypeID = value
                RaisePropertyChanged("CompanyTypeID")
            End If
        End Set
    End Property

    Public Property CompanyTypeDesc As String
        Get
            Return m_strCompanyTypeDesc
        End Get
        Set(value As String)
            ' The comparison is ordinal and case-sensitive: "abc" to "ABC" is a change that sets
            ' m_blnIsDirty, while reassigning the same text does nothing.
            If Not Object.Equals(m_strCompanyTypeDesc, value) Then
                m_strCompanyTypeDesc = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTypeDesc")
            End If
        End Set
    End Property

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsCompanyType)
        ' With no filter, parameters or sort, every row of CompanyType is returned in server
        ' order; the command is disposed after loading.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsCompanyType))
        ' Asynchronous form of LoadAll; the command is disposed only after the awaited read
        ' completes.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Returns a list that is empty, never Nothing, when no rows come back; if a row fails to
    ''' convert, the exception escapes and the partial list is lost.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsCompanyType)
        Dim lstRecords As New Generic.List(Of DbSmsCompanyType)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsCompanyType(drReader))
                End While
            Finally
                ' Closes the reader on both success and failure before the Using disposes it.
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of Generic.List(Of DbSmsCompanyType))
        Dim lstRecords As New Generic.List(Of DbSmsCompanyType)
        ' Opening the reader and advancing rows are awaited, but field values are read
        ' synchronously in the constructor.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsCompanyType(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Appends WHERE only for a non-empty filter array, wrapping each filter in parentheses joined
    ''' by AND, then ORDER BY with comma-joined sort terms. All of it is raw SQL text, so values go
    ''' through aspParams. The caller disposes the returned command.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [CompanyTypeID], [CompanyTypeDesc]" & vbNewLine & "FROM [CompanyType]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsCompanyType

End Namespace
