Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

''' <summary>
''' A row of the Company table with name, code, address, pricing level, rebate, group, state, suburb
''' and inactive flag; the shared loaders run SELECTs built by CreateSelect, and setters raise
''' PropertyChanged only on a real change.
''' </summary>
Public Class DbSmsCompany
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' Only this constructor sets m_blnIsNew, so records read from the table keep False.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns are read by position in CreateSelect's SELECT order, 0 CompanyID through 9
        ' CompanyInactive; adding a column means changing the SELECT and this list together, or
        ' later values shift.
        m_intCompanyID = CInt(drReader(0))
        m_strCompanyName = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_strCompanyCode = CStr(If(drReader.IsDBNull(2), Nothing, drReader(2)))
        m_strCompanyAddress = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))
        ' CompanyID, CompanyPricingLevel and CompanyInactive are cast without a DBNull test, so a
        ' NULL in any of them throws InvalidCastException and stops the whole load.
        m_intCompanyPricingLevel = CInt(drReader(4))
        ' Wrapping in New Decimal? keeps a NULL rebate as Nothing; If(…, Nothing, CDec(…)) alone
        ' would type as Decimal and turn it into 0.
        m_decCompanyRebate = If(drReader.IsDBNull(5), Nothing, New Decimal?(CDec(drReader(5))))
        ' The three IDs use New Integer? for the same reason, so a missing group, state or suburb
        ' is Nothing, not 0.
        m_intGroupID = If(drReader.IsDBNull(6), Nothing, New Integer?(CInt(drReader(6))))
        m_intStateID = If(drReader.IsDBNull(7), Nothing, New Integer?(CInt(drReader(7))))
        m_intSuburbID = If(drReader.IsDBNull(8), Nothing, New Integer?(CInt(drReader(8))))
        m_blnCompanyInactive = CBool(drReader(9))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Given to SqlCommand.CommandTimeout, which counts seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intCompanyID As Integer
    Private m_strCompanyName As String
    Private m_strCompanyCode As String
    Private m_strCompanyAddress As String
    Private m_intCompanyPricingLevel As Integer
    Private m_decCompanyRebate As Decimal?
    Private m_intGroupID As Integer?
    Private m_intStateID As Integer?
    Private m_intSuburbID As Integer?
    Private m_blnCompanyInactive As Boolean
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property CompanyID As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(value As Integer)
            ' Setting the ID raises PropertyChanged but leaves m_blnIsDirty unchanged, unlike the
            ' other setters.
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    Public Property CompanyName As String
        Get
            Return m_strCompanyName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyName, value) Then
                m_strCompanyName = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyName")
            End If
        End Set
    End Property

    Public Property CompanyCode As String
        Get
            Return m_strCompanyCode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCode, value) Then
                m_strCompanyCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCode")
            End If
        End Set
    End Property

    Public Property CompanyAddress As String
        Get
            Return m_strCompanyAddress
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyAddress, value) Then
                m_strCompanyAddress = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAddress")
            End If
        End Set
    End Property

    Public Property CompanyPricingLevel As Integer
        Get
            Return m_intCompanyPricingLevel
        End Get
        Set(value As Integer)
            ' Any integer is stored as given; nothing here checks the level's range.
            If Not Object.Equals(m_intCompanyPricingLevel, value) Then
                m_intCompanyPricingLevel = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPricingLevel")
            End If
        End Set
    End Property

    Public Property CompanyRebate As Decimal?
        Get
            Return m_decCompanyRebate
        End Get
        Set(value As Decimal?)
            ' Object.Equals compares the boxed Decimal? contents, so Nothing to Nothing, or 5.0 to
            ' 5.00, counts as no change.
            If Not Object.Equals(m_decCompanyRebate, value) Then
                m_decCompanyRebate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyRebate")
            End If
        End Set
    End Property

    Public Property GroupID As Integer?
        Get
            Return m_intGroupID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intGroupID, value) Then
                m_intGroupID = value
                m_blnIsDirty = True
                RaisePropertyChanged("GroupID")
            End If
        End Set
    End Property

    Public Property StateID As Integer?
        Get
            Return m_intStateID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intStateID, value) Then
                m_intStateID = value
                m_blnIsDirty = True
                RaisePropertyChanged("StateID")
            End If
        End Set
    End Property

    Public Property SuburbID As Integer?
        Get
            Return m_intSuburbID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intSuburbID, value) Then
                m_intSuburbID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SuburbID")
            End If
        End Set
    End Property

    Public Property CompanyInactive As Boolean
        Get
            Return m_blnCompanyInactive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnCompanyInactive, value) Then
                m_blnCompanyInactive = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyInactive")
            End If
        End Set
    End Property

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsCompany)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Same query as LoadAll but read with ExecuteReaderAsync and ReadAsync; the Using disposes the
    ''' command only after the awaited list is complete.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Generic.List(Of DbSmsCompany))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadByID(intCompanyID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsCompany
        ' The ID goes in as the Int parameter @CompanyID, not as text in the WHERE clause; the
        ' result is Nothing when no company has that ID.
        Using scCommand As SqlCommand = CreateSelect({"[CompanyID] = @CompanyID"}, {CreateParam("@CompanyID", SqlDbType.Int, intCompanyID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadAllInactive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsCompany)
        ' Returns only companies whose CompanyInactive is 1; active companies never appear in this
        ' list.
        Using scCommand As SqlCommand = CreateSelect({"[CompanyInactive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadAllByGroupID(intGroupID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsCompany)
        ' Matches GroupID exactly through @GroupID; companies with a NULL GroupID never match,
        ' since NULL = @GroupID is not true in SQL.
        Using scCommand As SqlCommand = CreateSelect({"[GroupID] = @GroupID"}, {CreateParam("@GroupID", SqlDbType.Int, intGroupID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Reads at most one row: the first is returned and any further rows are ignored, while no rows
    ''' gives Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsCompany
        Dim dbRecord As DbSmsCompany = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                If drReader.Read Then dbRecord = New DbSmsCompany(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no rows come back.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsCompany)
        Dim lstRecords As New Generic.List(Of DbSmsCompany)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsCompany(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of Generic.List(Of DbSmsCompany))
        Dim lstRecords As New Generic.List(Of DbSmsCompany)
        ' Each ReadAsync advances one row, and the reader constructor then copies that row's ten
        ' columns.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    lstRecords.Add(New DbSmsCompany(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Sets only name, type and value; other parameter settings keep their defaults.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [CompanyID], [CompanyName], [CompanyCode], [CompanyAddress], [CompanyPricingLevel], [CompanyRebate], [GroupID], [StateID], [SuburbID], [CompanyInactive]" & vbNewLine & "FROM [Company]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each filter is wrapped in parentheses and joined by AND on a new line, so {"A = 1",
            ' "B = 2"} gives WHERE (A = 1) and then AND (B = 2) on the next line.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort entries are joined with commas after ORDER BY; Nothing or an empty array leaves the
        ' order to the server.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are added only when given, so a filter that names @CompanyID needs the
        ' matching SqlParameter in aspParams.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsCompany

End Namespace
