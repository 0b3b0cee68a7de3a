Imports System.Data.SqlClient

''' <summary>
''' Maps rows of xAbbreviatedType, each pairing an abbreviated string with a full string, to
''' change-notifying objects. They are loaded all at once, synchronously or asynchronously, through
''' the same CreateSelect query.
''' </summary>
Public Class DbSmsxAbbreviatedType
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' Records made in code start flagged new, while those read from the database start with
        ' both flags False.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Both columns map DBNull to Nothing, so either property can come back as Nothing.
        m_strAbbreviatedString = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strFullString = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    Private m_strAbbreviatedString As String
    Private m_strFullString As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property AbbreviatedString As String
        Get
            Return m_strAbbreviatedString
        End Get
        Set(value As String)
            ' Changing the abbreviation sets no dirty flag, whereas changing the full string does.
            If Not Object.Equals(m_strAbbreviatedString, value) Then
                m_strAbbreviatedString = value
                RaisePropertyChanged("AbbreviatedString")
            End If
        End Set
    End Property

    Public Property FullString As String
        Get
            Return m_strFullString
        End Get
        Set(value As String)
            If Not Object.Equals(m_strFullString, value) Then
                m_strFullString = value
                ' Only a real change to the full string marks the record dirty and raises the
                ' event.
                m_blnIsDirty = True
                RaisePropertyChanged("FullString")
            End If
        End Set
    End Property

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsxAbbreviatedType)
        ' The query has no filter and no sort, so every pair is returned in server order.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsxAbbreviatedType))
        ' Sends the same unfiltered, unsorted SELECT as LoadAll; only execution and reading are
        ' awaited.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsxAbbreviatedType)
        Dim lstRecords As New Generic.List(Of DbSmsxAbbreviatedType)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Each Read advances one row, and each row becomes a record; an empty table gives
                ' an empty list.
                While drReader.Read
                    lstRecords.Add(New DbSmsxAbbreviatedType(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of Generic.List(Of DbSmsxAbbreviatedType))
        Dim lstRecords As New Generic.List(Of DbSmsxAbbreviatedType)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                ' Each awaited ReadAsync advances one row, and False ends the loop, so an empty
                ' table yields an empty list rather than Nothing.
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsxAbbreviatedType(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [AbbreviatedString], [FullString]" & vbNewLine & "FROM [xAbbreviatedType]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Conditions are parenthesised and joined with AND on new lines. Values belong in
            ' aspParams, not in the condition text.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        ' CommandTimeout is in seconds, so the command may run for up to 30000 seconds.
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsxAbbreviatedType
