Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

Public Class DbSmsProductException
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns 0, 1, 2, 3 and 6 go through CInt, CDec and CBool with no null check, so a NULL
        ' in any of them makes the conversion throw; only the two date columns map NULL to
        ' Nothing.
        m_intCompanyID = CInt(drReader(0))
        m_intProductID = CInt(drReader(1))
        m_decExceptionPrice = CDec(drReader(2))
        m_blnExceptionDateRequired = CBool(drReader(3))
        m_dExceptionStartDate = If(drReader.IsDBNull(4), Nothing, New Date?(CDate(drReader(4))))
        m_dExceptionEndDate = If(drReader.IsDBNull(5), Nothing, New Date?(CDate(drReader(5))))
        m_blnExceptionActive = CBool(drReader(6))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Used as the CommandTimeout of each command built by CreateSelect, and SqlCommand counts that
    ''' value in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intCompanyID As Integer
    Private m_intProductID As Integer
    Private m_decExceptionPrice As Decimal
    Private m_blnExceptionDateRequired As Boolean
    Private m_dExceptionStartDate As Date?
    Private m_dExceptionEndDate As Date?
    Private m_blnExceptionActive As Boolean
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property CompanyID As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(value As Integer)
            ' Setting an equal value raises no PropertyChanged. Unlike the price, date and active
            ' setters, changing CompanyID does not set the dirty flag, and ProductID below behaves
            ' the same way.
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    Public Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intProductID, value) Then
                m_intProductID = value
                RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    Public Property ExceptionPrice As Decimal
        Get
            Return m_decExceptionPrice
        End Get
        Set(value As Decimal)
            ' A real change sets the dirty flag as well as raising PropertyChanged.
            ' ExceptionDateRequired, both dates and ExceptionActive follow the same pattern.
            If Not Object.Equals(m_decExceptionPrice, value) Then
                m_decExceptionPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExceptionPrice")
            End If
        End Set
    End Property

    Public Property ExceptionDateRequired As Boolean
        Get
            Return m_blnExceptionDateRequired
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnExceptionDateRequired, value) Then
                m_blnExceptionDateRequired = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExceptionDateRequired")
            End If
        End Set
    End Property

    Public Property ExceptionStartDate As Date?
        Get
            Return m_dExceptionStartDate
        End Get
        Set(value As Date?)
            ' Object.Equals compares the boxed nullable values. Nothing to Nothing counts as no
            ' change, while Nothing to a date, or one date to another, counts as a change and
            ' marks the record dirty.
            If Not Object.Equals(m_dExceptionStartDate, value) Then
                m_dExceptionStartDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExceptionStartDate")
            End If
        End Set
    End Property

    Public Property ExceptionEndDate As Date?
        Get
            Return m_dExceptionEndDate
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dExceptionEndDate, value) Then
                m_dExceptionEndDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExceptionEndDate")
            End If
        End Set
    End Property

    Public Property ExceptionActive As Boolean
        Get
            Return m_blnExceptionActive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnExceptionActive, value) Then
                m_blnExceptionActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExceptionActive")
            End If
        End Set
    End Property

    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsProductException)
        ' The filter is fixed SQL text with no parameters and no sort, so rows come back in
        ' whatever order the server returns. If no rows are active, the list is empty rather than
        ' Nothing.
        Using scCommand As SqlCommand = CreateSelect({"[ExceptionActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsProductException)
        Dim lstRecords As New Generic.List(Of DbSmsProductException)
        ' Each row becomes one record, in reader order. The Finally closes the reader even if a
        ' row fails to convert, and Using then disposes it.
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsProductException(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [CompanyID], [ProductID], [ExceptionPrice], [ExceptionDateRequired], [ExceptionStartDate], [ExceptionEndDate], [ExceptionActive]" & vbNewLine & "FROM [ProductException]"
        ' Each clause is wrapped in parentheses and the clauses are joined with AND, so {"A = 1",
        ' "B = 2"} gives WHERE (A = 1), then AND (B = 2) on the next line. The clauses go in as
        ' raw SQL text, so any values they use must come through aspParams.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort terms are joined with commas, so {"[ProductID]", "[CompanyID] DESC"} gives ORDER BY
        ' [ProductID], [CompanyID] DESC. Nothing or an empty array leaves the row order up to the
        ' server.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are added only when supplied, so a null or empty array leaves the command
        ' with no parameters.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsProductException

End Namespace
