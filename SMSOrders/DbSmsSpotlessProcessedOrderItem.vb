Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

Public Class DbSmsSpotlessProcessedOrderItem
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' A record made in code is inserted by its first Save whatever its properties hold, so
        ' before that a ProductID change sets the dirty flag without changing what Save does.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' CInt accepts no DBNull, so a NULL in any of the three columns throws while
        ' LoadFromCommandList is building its list.
        m_intOrderID = CInt(drReader(0))
        m_intSpotlessItemID = CInt(drReader(1))
        m_intProductID = CInt(drReader(2))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Set as CommandTimeout on each command that CreateSelect, CreateInsert and CreateUpdate
    ''' build.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intOrderID As Integer
    Private m_intSpotlessItemID As Integer
    Private m_intProductID As Integer
    ''' <summary>
    ''' Save is the only reader of both flags, and a record built from a reader starts with both
    ''' False.
    ''' </summary>
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property SpotlessItemID As Integer
        Get
            Return m_intSpotlessItemID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intSpotlessItemID, value) Then
                m_intSpotlessItemID = value
                RaisePropertyChanged("SpotlessItemID")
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
                ' ProductID is the only column CreateUpdate writes, so only this setter marks a
                ' loaded record for an UPDATE.
                m_blnIsDirty = True
                RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The key travels as an Int parameter, not as text in the WHERE; with no sort given, rows come
    ''' back in whatever order SQL Server returns them, and an order with no items gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function LoadByOrderID(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsSpotlessProcessedOrderItem)
        Using scCommand As SqlCommand = CreateSelect({"[OrderID] = @OrderID"}, {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' The buyer's line number, kept as SpotlessItemID.
    ''' </summary>
    Public ReadOnly Property LineNumber As Integer
        Get
            Return m_intSpotlessItemID
        End Get
    End Property

    ''' <summary>
    ''' A failing ExecuteNonQuery throws before the flags are cleared, so calling Save again repeats
    ''' the same INSERT or UPDATE. The flags are cleared as soon as the command runs, even if
    ''' stTransaction is later rolled back, and the affected row count is not checked, so an UPDATE
    ''' matching no row still ends clean.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using ' scCommand
        End If
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intOrderID
        scCommand.Parameters(1).Value = m_intSpotlessItemID
        scCommand.Parameters(2).Value = m_intProductID
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_intOrderID
        scCommand.Parameters(1).Value = m_intSpotlessItemID
        scCommand.Parameters(2).Value = m_intProductID
    End Sub

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsSpotlessProcessedOrderItem)
        Dim lstRecords As New Generic.List(Of DbSmsSpotlessProcessedOrderItem)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsSpotlessProcessedOrderItem(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Each WHERE fragment is bracketed and joined with AND, so {"a = 1", "b = 2"} becomes WHERE (a
    ''' = 1) AND (b = 2) over two lines. Fragments and sort terms go into the SQL as text, so values
    ''' belong in aspParams, and the column order must stay in step with the reader constructor.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [OrderID], [SpotlessItemID], [ProductID]" & vbNewLine & "FROM [SpotlessProcessedOrdersItems]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    ''' <summary>
    ''' Parameters are added with no value, so SetParamsInsert has to fill them before the command
    ''' runs.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "INSERT INTO [SpotlessProcessedOrdersItems] ([OrderID], [SpotlessItemID], [ProductID])" & vbNewLine &
            "VALUES (@OrderID, @SpotlessItemID, @ProductID)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@OrderID", SqlDbType.Int)
        scCommand.Parameters.Add("@SpotlessItemID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Only ProductID is changed; the two ids serve only to select the row.
        Dim sql As String = "UPDATE [SpotlessProcessedOrdersItems]" & vbNewLine &
            "SET [ProductID] = @ProductID" & vbNewLine &
            "WHERE ([OrderID] = @OrderID) AND ([SpotlessItemID] = @SpotlessItemID)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@OrderID", SqlDbType.Int)
        scCommand.Parameters.Add("@SpotlessItemID", SqlDbType.Int)
        scCommand.Parameters.Add("@ProductID", SqlDbType.Int)
        Return scCommand
    End Function

End Class ' DbSmsSpotlessProcessedOrderItem

End Namespace
