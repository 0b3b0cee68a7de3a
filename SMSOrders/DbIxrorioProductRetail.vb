Imports System.Data.SqlClient

Namespace Global.Valtatia.IxrorioDb

''' <summary>
''' A row of the ProductRetail table holding a company ID and a level; records come from LoadAll or
''' from the public constructor, and a setter raises PropertyChanged only when the value really
''' changes.
''' </summary>
Public Class DbIxrorioProductRetail
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' Only this constructor sets m_blnIsNew, so True marks a record built in code rather than
        ' read from the table.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Column 0 is the company ID and column 1 the level; both are cast with CInt, so a DBNull
        ' in either throws InvalidCastException and stops the load.
        m_intProductRetailCompanyID = CInt(drReader(0))
        m_intProductRetailLevel = CInt(drReader(1))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Given to SqlCommand.CommandTimeout, which counts seconds, so each command from CreateSelect
    ''' may run 30000 seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intProductRetailCompanyID As Integer
    Private m_intProductRetailLevel As Integer
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property fldProductRetailCompanyID As Integer
        Get
            Return m_intProductRetailCompanyID
        End Get
        Set(value As Integer)
            ' Object.Equals compares the boxed integers, so assigning the current value raises no
            ' event; this setter, unlike the level setter, leaves m_blnIsDirty unchanged.
            If Not Object.Equals(m_intProductRetailCompanyID, value) Then
                m_intProductRetailCompanyID = value
                RaisePropertyChanged("fldProductRetailCompanyID")
            End If
        End Set
    End Property

    Public Property fldProductRetailLevel As Integer
        Get
            Return m_intProductRetailLevel
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intProductRetailLevel, value) Then
                m_intProductRetailLevel = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductRetailLevel")
            End If
        End Set
    End Property

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbIxrorioProductRetail)
        ' No filter, parameters or sort are passed, so the query is the bare SELECT over
        ' ProductRetail and row order is whatever the server returns.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Builds one record per row; with no rows the result is an empty list, never Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbIxrorioProductRetail)
        Dim lstRecords As New Generic.List(Of DbIxrorioProductRetail)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbIxrorioProductRetail(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [fldProductRetailCompanyID], [fldProductRetailLevel]" & vbNewLine & "FROM [ProductRetail]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each filter is wrapped in parentheses and joined by AND on a new line, so {"A = 1",
            ' "B = 2"} gives WHERE (A = 1) and then AND (B = 2) on the next line.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbIxrorioProductRetail

End Namespace
