Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

Public Class DbSmsSpotlessProcessedOrder
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' A record built here is new, so its first Save inserts it whatever the dirty flag says.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' All four string columns map NULL to Nothing, while OrderID goes through CInt and throws
        ' on NULL. The positions must match the SELECT list in CreateSelect.
        m_strPayloadID = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_intOrderID = CInt(drReader(1))
        m_strBuyerOrderID = CStr(If(drReader.IsDBNull(2), Nothing, drReader(2)))
        m_strSpotlessBranchID = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))
        m_strMincomAxis = CStr(If(drReader.IsDBNull(4), Nothing, drReader(4)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Used as the CommandTimeout of every select, insert and update command, and SqlCommand counts
    ''' that value in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_strPayloadID As String
    Private m_intOrderID As Integer
    Private m_strBuyerOrderID As String
    Private m_strSpotlessBranchID As String
    Private m_strMincomAxis As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property PayloadID As String
        Get
            Return m_strPayloadID
        End Get
        Set(value As String)
            ' PayloadID is the key the UPDATE matches on. Changing it raises PropertyChanged but
            ' does not set the dirty flag, so on a loaded record a PayloadID change alone makes
            ' Save do nothing. If another field changes too, the UPDATE targets the row with the
            ' new PayloadID.
            If Not Object.Equals(m_strPayloadID, value) Then
                m_strPayloadID = value
                RaisePropertyChanged("PayloadID")
            End If
        End Set
    End Property

    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                ' OrderID and the three other non-key setters mark the record dirty so that Save
                ' issues an UPDATE. An equal value changes nothing and raises no event.
                m_blnIsDirty = True
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property BuyerOrderID As String
        Get
            Return m_strBuyerOrderID
        End Get
        Set(value As String)
            If Not Object.Equals(m_strBuyerOrderID, value) Then
                m_strBuyerOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("BuyerOrderID")
            End If
        End Set
    End Property

    Public Property SpotlessBranchID As String
        Get
            Return m_strSpotlessBranchID
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSpotlessBranchID, value) Then
                m_strSpotlessBranchID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SpotlessBranchID")
            End If
        End Set
    End Property

    Public Property MincomAxis As String
        Get
            Return m_strMincomAxis
        End Get
        Set(value As String)
            If Not Object.Equals(m_strMincomAxis, value) Then
                m_strMincomAxis = value
                m_blnIsDirty = True
                RaisePropertyChanged("MincomAxis")
            End If
        End Set
    End Property

    Public Shared Function LoadByPayloadID(strPayloadID As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsSpotlessProcessedOrder
        ' The key is passed as an NVarChar parameter instead of being placed in the SQL text. If
        ' several rows share this PayloadID, only the first is returned, and if none match the
        ' result is Nothing.
        Using scCommand As SqlCommand = CreateSelect({"[PayloadID] = @PayloadID"}, {CreateParam("@PayloadID", SqlDbType.NVarChar, strPayloadID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' A new record is always inserted. A loaded record is updated only when dirty, and a clean
        ' loaded record makes no database call. The flags are cleared only after ExecuteNonQuery
        ' returns, so if it throws, the record stays new or dirty and a later Save tries again.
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
        scCommand.Parameters(0).Value = If(m_strPayloadID, DBNull.Value)
        scCommand.Parameters(1).Value = m_intOrderID
        scCommand.Parameters(2).Value = If(m_strBuyerOrderID, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_strSpotlessBranchID, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_strMincomAxis, DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' Index 0 is @PayloadID, which CreateUpdate uses only as the WHERE key, not as a SET
        ' column. The other indexes follow the same order as in the insert.
        scCommand.Parameters(0).Value = If(m_strPayloadID, DBNull.Value)
        scCommand.Parameters(1).Value = m_intOrderID
        scCommand.Parameters(2).Value = If(m_strBuyerOrderID, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_strSpotlessBranchID, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_strMincomAxis, DBNull.Value)
    End Sub

    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsSpotlessProcessedOrder
        Dim dbRecord As DbSmsSpotlessProcessedOrder = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Only the first row is read. Any further rows are ignored, and an empty result
                ' leaves the return value Nothing.
                If drReader.Read Then dbRecord = New DbSmsSpotlessProcessedOrder(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' No Size is set, so SqlClient infers the NVarChar length from the value given here.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [PayloadID], [OrderID], [BuyerOrderID], [SpotlessBranchID], [MincomAxis]" & vbNewLine & "FROM [SpotlessProcessedOrders]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Clauses are parenthesised and joined with AND, so {"[PayloadID] = @PayloadID"} gives
            ' WHERE ([PayloadID] = @PayloadID). Values such as @PayloadID must come in through
            ' aspParams.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' The names in VALUES must match the parameters added below, which SetParamsInsert later
        ' fills by position.
        Dim sql As String = "INSERT INTO [SpotlessProcessedOrders] ([PayloadID], [OrderID], [BuyerOrderID], [SpotlessBranchID], [MincomAxis])" & vbNewLine &
            "VALUES (@PayloadID, @OrderID, @BuyerOrderID, @SpotlessBranchID, @MincomAxis)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' The parameters are created without values or sizes. Save fills them through
        ' SetParamsInsert just before executing.
        scCommand.Parameters.Add("@PayloadID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderID", SqlDbType.Int)
        scCommand.Parameters.Add("@BuyerOrderID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@SpotlessBranchID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@MincomAxis", SqlDbType.NVarChar)
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' PayloadID appears only in WHERE, so this command never changes a row's key. If no row
        ' matches, ExecuteNonQuery affects zero rows and Save still clears both flags.
        Dim sql As String = "UPDATE [SpotlessProcessedOrders]" & vbNewLine &
            "SET [OrderID] = @OrderID, [BuyerOrderID] = @BuyerOrderID, [SpotlessBranchID] = @SpotlessBranchID, [MincomAxis] = @MincomAxis" & vbNewLine &
            "WHERE ([PayloadID] = @PayloadID)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' @PayloadID is added first so that index 0 in SetParamsUpdate refers to it, followed by
        ' the SET parameters in the same order as the insert.
        scCommand.Parameters.Add("@PayloadID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderID", SqlDbType.Int)
        scCommand.Parameters.Add("@BuyerOrderID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@SpotlessBranchID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@MincomAxis", SqlDbType.NVarChar)
        Return scCommand
    End Function

End Class ' DbSmsSpotlessProcessedOrder

End Namespace
