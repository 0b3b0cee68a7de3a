Imports System.Data.SqlClient

''' <summary>
''' Holds one row of the Groups table. New builds a record in code, while loaded records come from
''' LoadFromCommandList, which calls the reader constructor once per row of a command built by
''' CreateSelect.
''' </summary>
Public Class DbSmsGroup
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Only this constructor sets the new flag, so a record is new only when it was created in code
    ''' rather than read from the table.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        m_intGroupID = CInt(drReader(0))
        ' A NULL GroupName is turned into Nothing before CStr runs, so the property returns
        ' Nothing rather than DBNull.
        m_strGroupName = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' CreateSelect assigns this value as CommandTimeout on each command it builds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intGroupID As Integer
    Private m_strGroupName As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property GroupID As Integer
        Get
            Return m_intGroupID
        End Get
        Set(value As Integer)
            ' Assigning the same ID raises no event. Changing the ID notifies listeners but does
            ' not set the dirty flag; only GroupName does.
            If Not Object.Equals(m_intGroupID, value) Then
                m_intGroupID = value
                RaisePropertyChanged("GroupID")
            End If
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return m_strGroupName
        End Get
        Set(value As String)
            ' Object.Equals treats two Nothing values as equal, so setting Nothing over Nothing
            ' raises no event and leaves the dirty flag as it was.
            If Not Object.Equals(m_strGroupName, value) Then
                m_strGroupName = value
                m_blnIsDirty = True
                RaisePropertyChanged("GroupName")
            End If
        End Set
    End Property

    Public Shared Function LoadAllByGroupName(strGroupName As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsGroup)
        ' The name is compared by equality through the @GroupName parameter, and more than one row
        ' may match. The result is an empty list when none match, and no sort is given, so the
        ' order is whatever the server returns.
        Using scCommand As SqlCommand = CreateSelect({"[GroupName] = @GroupName"}, {CreateParam("@GroupName", SqlDbType.NVarChar, strGroupName)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsGroup)
        Dim lstRecords As New Generic.List(Of DbSmsGroup)
        ' The Finally closes the reader even when a row fails to convert. The list is returned
        ' only after the reader is closed.
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsGroup(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' The parameter is created with the given SqlDbType, and Value is then assigned without
        ' changing that type.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [GroupID], [GroupName]" & vbNewLine & "FROM [Groups]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition gets its own parentheses and they are joined with AND. For example,
            ' {"A = 1", "B = 2"} gives WHERE (A = 1) AND (B = 2), so an OR inside one condition
            ' stays inside it.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort terms are joined with commas in array order; a Nothing or empty array adds no ORDER
        ' BY.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' The names used in the WHERE strings must match the names of these parameters.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsGroup
