Imports System.Data.SqlClient

''' <summary>
''' Maps rows of the Suburb table to objects that raise change notifications. Its loaders only read:
''' CreateSelect builds the query, and then LoadFromCommand or LoadFromCommandList turns reader rows
''' into records.
''' </summary>
Public Class DbSmsSuburb
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' A record created in code is flagged new. One built from a reader leaves both the new and
        ' dirty flags False.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Column 0 is read without a DBNull check, so a NULL SuburbID makes CInt throw. The two
        ' text columns map DBNull to Nothing.
        m_intSuburbID = CInt(drReader(0))
        m_strSuburbName = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_strSuburbPostcode = CStr(If(drReader.IsDBNull(2), Nothing, drReader(2)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' CommandTimeout is measured in seconds, so every command built here may run for up to 30000
    ''' seconds before timing out.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intSuburbID As Integer
    Private m_strSuburbName As String
    Private m_strSuburbPostcode As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property SuburbID As Integer
        Get
            Return m_intSuburbID
        End Get
        Set(value As Integer)
            ' Object.Equals boxes both integers and compares their values, so assigning the same
            ' ID raises no event. This setter, unlike the name and postcode setters, never sets
            ' the dirty flag.
            If Not Object.Equals(m_intSuburbID, value) Then
                m_intSuburbID = value
                RaisePropertyChanged("SuburbID")
            End If
        End Set
    End Property

    Public Property SuburbName As String
        Get
            Return m_strSuburbName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSuburbName, value) Then
                m_strSuburbName = value
                ' Only a real change marks the record dirty. Assigning an equal string, or Nothing
                ' over Nothing, leaves the flag and the event untouched.
                m_blnIsDirty = True
                RaisePropertyChanged("SuburbName")
            End If
        End Set
    End Property

    Public Property SuburbPostcode As String
        Get
            Return m_strSuburbPostcode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSuburbPostcode, value) Then
                m_strSuburbPostcode = value
                m_blnIsDirty = True
                RaisePropertyChanged("SuburbPostcode")
            End If
        End Set
    End Property

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsSuburb)
        ' With Nothing for the where, parameter and sort arrays, the query is a plain SELECT of
        ' the three columns with no filter and no ORDER BY.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadByID(intSuburbID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsSuburb
        ' The ID travels as an Int parameter rather than as SQL text, and the condition is wrapped
        ' to give WHERE ([SuburbID] = @SuburbID).
        Using scCommand As SqlCommand = CreateSelect({"[SuburbID] = @SuburbID"}, {CreateParam("@SuburbID", SqlDbType.Int, intSuburbID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsSuburb
        Dim dbRecord As DbSmsSuburb = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Only the first row is read. With no matching row the result stays Nothing, so
                ' callers must check for it.
                If drReader.Read Then dbRecord = New DbSmsSuburb(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsSuburb)
        Dim lstRecords As New Generic.List(Of DbSmsSuburb)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Each row becomes one record in reader order. An empty result gives an empty
                ' list, not Nothing.
                While drReader.Read
                    lstRecords.Add(New DbSmsSuburb(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' The value is set when the parameter is created, so the parameter can go straight into
        ' the aspParams array of CreateSelect.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [SuburbID], [SuburbName], [SuburbPostcode]" & vbNewLine & "FROM [Suburb]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is wrapped in parentheses and joined with AND on a new line. For
            ' example, {"A = 1", "B = 2"} becomes WHERE (A = 1) AND (B = 2). Conditions are
            ' inserted as raw SQL text, so values must come through aspParams.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort items are joined with ", " after ORDER BY, so {"[SuburbName]", "[SuburbPostcode]
        ' DESC"} sorts by name and then by postcode descending.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are added only when the array is non-empty, and their names must match the
        ' placeholders written in astrWhere.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsSuburb
