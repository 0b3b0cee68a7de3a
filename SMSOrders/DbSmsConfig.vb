Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

''' <summary>
''' Reads and writes key/value rows of the [Config] table. Lookups go through CreateSelect, either
''' filtered by key for one record or unfiltered for the whole table as a dictionary.
''' LoadFromCommand or LoadFromCommandList then turn reader rows into records. Save chooses between
''' the insert and update commands using the new and dirty flags, fills their parameters by position
''' and then clears both flags. The update identifies its row by the key, and on a loaded record
''' only changes to the value set the dirty flag.
''' </summary>
Public Class DbSmsConfig
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' The new flag makes the first Save insert rather than update.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' A NULL column becomes Nothing instead of reaching CStr, so both fields may hold Nothing
        ' after a load.
        m_strConfigKey = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strConfigValue = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    Private m_strConfigKey As String
    Private m_strConfigValue As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property fldConfigKey As String
        Get
            Return m_strConfigKey
        End Get
        Set(value As String)
            ' Changing the key raises the event but does not set the dirty flag, so on a loaded
            ' record a key-only change leads Save to skip the update.
            If Not Object.Equals(m_strConfigKey, value) Then
                m_strConfigKey = value
                RaisePropertyChanged("fldConfigKey")
            End If
        End Set
    End Property

    Public Property fldConfigValue As String
        Get
            Return m_strConfigValue
        End Get
        Set(value As String)
            If Not Object.Equals(m_strConfigValue, value) Then
                m_strConfigValue = value
                ' This dirty flag is what lets Save update a record that already exists in the
                ' table.
                m_blnIsDirty = True
                RaisePropertyChanged("fldConfigValue")
            End If
        End Set
    End Property

    Public Shared Function LoadByID(strConfigKey As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsConfig
        ' The key is sent as an NVarChar parameter, never pasted into the SQL text; when no row
        ' matches, LoadFromCommand returns Nothing.
        Using scCommand As SqlCommand = CreateSelect({"[fldConfigKey] = @fldConfigKey"}, {CreateParam("@fldConfigKey", SqlDbType.NVarChar, strConfigKey)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Public ReadOnly Property ConfigValue As String
        Get
            Return m_strConfigValue
        End Get
    End Property

    ''' <summary>
    ''' Every row of [Config], keyed by fldConfigKey.
    ''' </summary>
    Public Shared Function GetConfigDictionary(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.Dictionary(Of String, String)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            ' ToDictionary throws if two rows share a key or a key is NULL; an empty table gives
            ' an empty dictionary, and keys are compared case-sensitively by the default string
            ' comparer.
            Return LoadFromCommandList(scCommand).ToDictionary(Function(dbConfig) dbConfig.fldConfigKey, Function(dbConfig) dbConfig.fldConfigValue)
        End Using 'scCommand
    End Function

    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' Only one branch runs: a new record is inserted whatever its dirty flag, a loaded record
        ' is updated only after a value change, and otherwise nothing is sent.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                ' If ExecuteNonQuery throws, the flag resets below are never reached, so the
                ' record stays new and a later Save retries the insert.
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
        ' Positions follow the Add order in CreateInsert; Nothing is sent as DBNull because a
        ' parameter whose Value is Nothing counts as not supplied.
        scCommand.Parameters(0).Value = If(m_strConfigKey, DBNull.Value)
        scCommand.Parameters(1).Value = If(m_strConfigValue, DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' The indexes equal the insert's because CreateUpdate adds the same two parameters in the
        ' same order; SQL binds by name, so the order matters only to these index writes.
        scCommand.Parameters(0).Value = If(m_strConfigKey, DBNull.Value)
        scCommand.Parameters(1).Value = If(m_strConfigValue, DBNull.Value)
    End Sub

    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsConfig
        Dim dbRecord As DbSmsConfig = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Only the first row is read: further matches are ignored, and no row leaves the
                ' result Nothing.
                If drReader.Read Then dbRecord = New DbSmsConfig(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsConfig)
        Dim lstRecords As New Generic.List(Of DbSmsConfig)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsConfig(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' No size is set, so for NVarChar the provider sizes the parameter from the value.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [fldConfigKey], [fldConfigValue]" & vbNewLine & "FROM [Config]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue])" & vbNewLine &
            "VALUES (@fldConfigKey, @fldConfigValue)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' These Add calls fix the order that SetParamsInsert writes into by index.
        scCommand.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar)
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "UPDATE [Config]" & vbNewLine &
            "SET [fldConfigValue] = @fldConfigValue" & vbNewLine &
            "WHERE ([fldConfigKey] = @fldConfigKey)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar)
        Return scCommand
    End Function

End Class ' DbSmsConfig

End Namespace
