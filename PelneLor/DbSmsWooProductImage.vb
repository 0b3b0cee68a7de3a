Imports System.Data.SqlClient

''' <summary>
''' Maps rows of WooProductImage, keyed by the product PLU code, to change-notifying objects. These
''' are loaded in full, saved as an insert or an update, and deleted by key.
''' </summary>
Public Class DbSmsWooProductImage
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns follow CreateSelect's order. The hash column becomes a byte array unless it is
        ' NULL. The media ID in column 3 has no DBNull check, so it must hold a value.
        m_strProductPLUCode = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strWooProductImageFileName = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_bytWooProductImageMD5 = If(drReader.IsDBNull(2), Nothing, CType(drReader(2), Byte()))
        m_intWooProductImageMediaID = CInt(drReader(3))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    Private m_strProductPLUCode As String
    Private m_strWooProductImageFileName As String
    Private m_bytWooProductImageMD5 As Byte()
    Private m_intWooProductImageMediaID As Integer
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property ProductPLUCode As String
        Get
            Return m_strProductPLUCode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductPLUCode, value) Then
                ' The PLU code is the key in the WHERE clauses of UPDATE and DELETE, and changing
                ' it sets no dirty flag. On a loaded record, the next update or delete therefore
                ' targets the row with the new code.
                m_strProductPLUCode = value
                RaisePropertyChanged("ProductPLUCode")
            End If
        End Set
    End Property

    Public Property WooProductImageFileName As String
        Get
            Return m_strWooProductImageFileName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strWooProductImageFileName, value) Then
                m_strWooProductImageFileName = value
                m_blnIsDirty = True
                RaisePropertyChanged("WooProductImageFileName")
            End If
        End Set
    End Property

    Public Property WooProductImageMD5 As Byte()
        Get
            Return m_bytWooProductImageMD5
        End Get
        Set(value As Byte())
            ' Object.Equals compares arrays by reference. A new array with identical bytes still
            ' counts as a change, marks the record dirty and raises the event.
            If Not Object.Equals(m_bytWooProductImageMD5, value) Then
                m_bytWooProductImageMD5 = value
                m_blnIsDirty = True
                RaisePropertyChanged("WooProductImageMD5")
            End If
        End Set
    End Property

    Public Property WooProductImageMediaID As Integer
        Get
            Return m_intWooProductImageMediaID
        End Get
        Set(value As Integer)
            ' The integers are boxed and compared by value, so assigning the same media ID changes
            ' nothing.
            If Not Object.Equals(m_intWooProductImageMediaID, value) Then
                m_intWooProductImageMediaID = value
                m_blnIsDirty = True
                RaisePropertyChanged("WooProductImageMediaID")
            End If
        End Set
    End Property

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsWooProductImage)
        ' With no filter or sort, every row of the table is returned in whatever order the server
        ' sends.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' New records are inserted, loaded dirty records are updated, and clean loaded records
        ' send nothing. The flags clear only after ExecuteNonQuery returns without throwing.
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

    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' A record never saved has no row, so no command is sent. Otherwise the row with the
        ' current PLU code is deleted, and the new and dirty flags are left as they are.
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' The indices follow CreateInsert's parameter order: PLU code, file name, hash, then media
        ' ID. Nothing values are sent as DBNull.
        scCommand.Parameters(0).Value = If(m_strProductPLUCode, DBNull.Value)
        scCommand.Parameters(1).Value = If(m_strWooProductImageFileName, DBNull.Value)
        scCommand.Parameters(2).Value = If(m_bytWooProductImageMD5, DBNull.Value)
        ' The media ID is a non-nullable Integer, so it is always sent as a number, 0 when never
        ' set.
        scCommand.Parameters(3).Value = m_intWooProductImageMediaID
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' CreateUpdate adds its parameters in the same order as CreateInsert. Index 0, the PLU
        ' code, feeds the WHERE clause, while indices 1 to 3 feed the SET list.
        scCommand.Parameters(0).Value = If(m_strProductPLUCode, DBNull.Value)
        scCommand.Parameters(1).Value = If(m_strWooProductImageFileName, DBNull.Value)
        scCommand.Parameters(2).Value = If(m_bytWooProductImageMD5, DBNull.Value)
        scCommand.Parameters(3).Value = m_intWooProductImageMediaID
    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        ' CreateDelete has a single parameter, the key. A Nothing PLU code is sent as DBNull,
        ' which an equality test in the WHERE clause does not match.
        scCommand.Parameters(0).Value = If(m_strProductPLUCode, DBNull.Value)
    End Sub

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsWooProductImage)
        Dim lstRecords As New Generic.List(Of DbSmsWooProductImage)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Each row becomes one record in reader order, so an empty table gives an empty
                ' list.
                While drReader.Read
                    lstRecords.Add(New DbSmsWooProductImage(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [ProductPLUCode], [WooProductImageFileName], [WooProductImageMD5], [WooProductImageMediaID]" & vbNewLine & "FROM [WooProductImage]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Conditions are parenthesised and joined with AND on new lines, so {"A", "B"} gives
            ' WHERE (A) AND (B).
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "INSERT INTO [WooProductImage] ([ProductPLUCode], [WooProductImageFileName], [WooProductImageMD5], [WooProductImageMediaID])" & vbNewLine &
            "VALUES (@ProductPLUCode, @WooProductImageFileName, @WooProductImageMD5, @WooProductImageMediaID)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@ProductPLUCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@WooProductImageFileName", SqlDbType.NVarChar)
        ' The hash parameter is VarBinary with a size of 16 bytes, and SqlParameter truncates a
        ' longer input value to that size.
        scCommand.Parameters.Add("@WooProductImageMD5", SqlDbType.VarBinary, 16)
        scCommand.Parameters.Add("@WooProductImageMediaID", SqlDbType.Int)
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "UPDATE [WooProductImage]" & vbNewLine &
            "SET [WooProductImageFileName] = @WooProductImageFileName, [WooProductImageMD5] = @WooProductImageMD5, [WooProductImageMediaID] = @WooProductImageMediaID" & vbNewLine &
            "WHERE ([ProductPLUCode] = @ProductPLUCode)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@ProductPLUCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@WooProductImageFileName", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@WooProductImageMD5", SqlDbType.VarBinary, 16)
        scCommand.Parameters.Add("@WooProductImageMediaID", SqlDbType.Int)
        Return scCommand
    End Function

    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Removes every row whose PLU code equals the parameter value.
        Dim sql As String = "DELETE FROM [WooProductImage]" & vbNewLine & "WHERE [ProductPLUCode] = @ProductPLUCode"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@ProductPLUCode", SqlDbType.NVarChar)
        Return scCommand
    End Function

End Class ' DbSmsWooProductImage
