Imports System.Data.SqlClient

''' <summary>
''' Holds one row of the State table and can load either all rows or a single row by ID. Both
''' loaders run a command from CreateSelect and turn rows into records with the reader constructor.
''' </summary>
Public Class DbSmsState
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' Only records built here are flagged new; loaded ones start with the flag False.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        m_intStateID = CInt(drReader(0))
        ' A NULL state name becomes Nothing rather than DBNull.
        m_strStateName = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' CreateSelect assigns this as CommandTimeout on each command it builds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intStateID As Integer
    Private m_strStateName As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property StateID As Integer
        Get
            Return m_intStateID
        End Get
        Set(value As Integer)
            ' An equal ID raises no event. A changed ID is announced but does not set the dirty
            ' flag.
            If Not Object.Equals(m_intStateID, value) Then
                m_intStateID = value
                RaisePropertyChanged("StateID")
            End If
        End Set
    End Property

    Public Property StateName As String
        Get
            Return m_strStateName
        End Get
        Set(value As String)
            ' Only a real change of name marks the record dirty and raises the event.
            If Not Object.Equals(m_strStateName, value) Then
                m_strStateName = value
                m_blnIsDirty = True
                RaisePropertyChanged("StateName")
            End If
        End Set
    End Property

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsState)
        ' The SELECT is unfiltered and unsorted, so every state is returned in server order.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadByID(intStateID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsState
        ' The ID goes in as an Int parameter inside one bracketed condition, giving WHERE
        ' ([StateID] = @StateID).
        Using scCommand As SqlCommand = CreateSelect({"[StateID] = @StateID"}, {CreateParam("@StateID", SqlDbType.Int, intStateID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsState
        Dim dbRecord As DbSmsState = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Only the first row is read. When no row matches, the result stays Nothing; any
                ' further rows are dropped when the reader closes.
                If drReader.Read Then dbRecord = New DbSmsState(drReader)
            Finally
                ' The reader is closed even if converting the row throws.
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsState)
        Dim lstRecords As New Generic.List(Of DbSmsState)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Reads every row; an empty result gives an empty list rather than Nothing.
                While drReader.Read
                    lstRecords.Add(New DbSmsState(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' Value is assigned after construction, so the parameter keeps the SqlDbType it was given.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [StateID], [StateName]" & vbNewLine & "FROM [State]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is bracketed and joined with AND. For example, {"A", "B"} gives WHERE
            ' (A) AND (B).
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' ORDER BY is added only when at least one sort term is given.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are attached only when supplied, and their names must match the placeholders
        ' in the WHERE text.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsState
