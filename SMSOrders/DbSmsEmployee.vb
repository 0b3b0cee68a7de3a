Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

''' <summary>
''' Reads the [Employee] table only far enough to return a single employee ID. LoadFirst builds an
''' unfiltered, unsorted query with CreateSelect and passes it to LoadFromCommand. That method keeps
''' the first row read, or returns Nothing for an empty table. Records carry new and dirty flags and
''' a change event, but no method here writes them back.
''' </summary>
Public Class DbSmsEmployee
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' The column is converted without a NULL check, so a NULL EmployeeID would make CInt
        ' throw.
        m_intEmployeeID = CInt(drReader(0))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intEmployeeID As Integer
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property EmployeeID As Integer
        Get
            Return m_intEmployeeID
        End Get
        Set(value As Integer)
            ' Setting the ID raises the event but does not set the dirty flag.
            If Not Object.Equals(m_intEmployeeID, value) Then
                m_intEmployeeID = value
                RaisePropertyChanged("EmployeeID")
            End If
        End Set
    End Property

    Public Shared Function LoadFirst(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsEmployee
        ' With no WHERE and no ORDER BY, the server may return rows in any order, so which
        ' employee counts as first is not fixed between calls.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsEmployee
        Dim dbRecord As DbSmsEmployee = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Rows after the first are never read; closing the reader in Finally discards them
                ' and frees the connection.
                If drReader.Read Then dbRecord = New DbSmsEmployee(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [EmployeeID]" & vbNewLine & "FROM [Employee]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are attached only when given, and their names must match those used in the
        ' condition strings.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsEmployee

End Namespace
