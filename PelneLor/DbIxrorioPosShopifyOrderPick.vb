Imports System.Data.SqlClient

''' <summary>
''' One row of PosShopifyOrderPick. Reads come from CreateSelect through LoadFromCommandList and the
''' reader constructor. Save writes back with CreateInsert or CreateUpdate, together with the
''' matching SetParams method, which fills parameters by index. The SELECT column list, the reader
''' constructor, both Add sequences and both SetParams methods must stay aligned position by
''' position, so adding a column means editing every one of them.
''' </summary>
Public Class DbIxrorioPosShopifyOrderPick
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' New records get their key here on the client. The INSERT therefore supplies OrderPickID
    ''' itself, and nothing needs reading back after Save.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
        m_gOrderPickID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns 0, 2, 3, 4 and 12 to 16 are read without a DBNull check. A NULL in any of them
        ' makes the cast throw and aborts the whole load.
        m_gOrderPickID = DirectCast(drReader(0), Guid)
        ' SaleID is the only nullable number. A NULL maps to a Long? with no value rather than to
        ' 0, and both SetParams methods write that back as DBNull.
        m_lngSaleID = If(drReader.IsDBNull(1), Nothing, New Long?(CLng(drReader(1))))
        m_dOrderPickCreated = CDate(drReader(2))
        m_dOrderPickDownloaded = CDate(drReader(3))
        m_lngOrderPickShopifyID = CLng(drReader(4))
        ' Text columns 5 to 11 map NULL to Nothing. The setters and SetParams keep Nothing
        ' distinct from empty text.
        m_strOrderPickShopifyOrderNo = CStr(If(drReader.IsDBNull(5), Nothing, drReader(5)))
        m_strOrderPickShopifyFirstName = CStr(If(drReader.IsDBNull(6), Nothing, drReader(6)))
        m_strOrderPickShopifyLastName = CStr(If(drReader.IsDBNull(7), Nothing, drReader(7)))
        m_strOrderPickShopifyCompany = CStr(If(drReader.IsDBNull(8), Nothing, drReader(8)))
        m_strOrderPickShopifyPhone = CStr(If(drReader.IsDBNull(9), Nothing, drReader(9)))
        m_strOrderPickShopifyEmail = CStr(If(drReader.IsDBNull(10), Nothing, drReader(10)))
        m_strOrderPickNotes = CStr(If(drReader.IsDBNull(11), Nothing, drReader(11)))
        m_decOrderPickTotalIncTax = CDec(drReader(12))
        m_decOrderPickTotalTax = CDec(drReader(13))
        m_decOrderPickShippingTotalIncTax = CDec(drReader(14))
        m_decOrderPickShippingTotalTax = CDec(drReader(15))
        m_blnOrderPickUploaded = CBool(drReader(16))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' This is called only from setters, after the field already holds the new value, so a handler
    ''' that reads the property sees the update.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' This is the key the UPDATE matches in its WHERE. For new records it is set once, in the
    ''' public constructor.
    ''' </summary>
    Private m_gOrderPickID As Guid
    Private m_lngSaleID As Long?
    Private m_dOrderPickCreated As Date
    Private m_dOrderPickDownloaded As Date
    Private m_lngOrderPickShopifyID As Long
    Private m_strOrderPickShopifyOrderNo As String
    Private m_strOrderPickShopifyFirstName As String
    Private m_strOrderPickShopifyLastName As String
    Private m_strOrderPickShopifyCompany As String
    Private m_strOrderPickShopifyPhone As String
    Private m_strOrderPickShopifyEmail As String
    Private m_strOrderPickNotes As String
    Private m_decOrderPickTotalIncTax As Decimal
    Private m_decOrderPickTotalTax As Decimal
    Private m_decOrderPickShippingTotalIncTax As Decimal
    Private m_decOrderPickShippingTotalTax As Decimal
    Private m_blnOrderPickUploaded As Boolean
    ''' <summary>
    ''' True only for a record made by the public constructor, until its first successful Save. It
    ''' decides between INSERT and UPDATE.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except OrderPickID's and cleared by Save. A record that is neither new
    ''' nor dirty makes Save run no SQL.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Property OrderPickID As Guid
        Get
            Return m_gOrderPickID
        End Get
        Set(value As Guid)
            ' Changing the key does not set the dirty flag. Because the UPDATE's WHERE matches on
            ' the current value, a later Save targets the row carrying the new ID.
            If Not Object.Equals(m_gOrderPickID, value) Then
                m_gOrderPickID = value
                RaisePropertyChanged("OrderPickID")
            End If
        End Set
    End Property

    Public Property SaleID As Long?
        Get
            Return m_lngSaleID
        End Get
        Set(value As Long?)
            ' Object.Equals treats two empty Long? values as equal and compares present ones by
            ' value. Reassigning the same SaleID therefore neither dirties the record nor raises
            ' an event.
            If Not Object.Equals(m_lngSaleID, value) Then
                m_lngSaleID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleID")
            End If
        End Set
    End Property

    Public Property OrderPickCreated As Date
        Get
            Return m_dOrderPickCreated
        End Get
        Set(value As Date)
            ' Date equality compares ticks, so a value that differs only by milliseconds still
            ' counts as a change and marks the record dirty. The DateTime parameter later stores
            ' it rounded to SQL Server datetime precision.
            If Not Object.Equals(m_dOrderPickCreated, value) Then
                m_dOrderPickCreated = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickCreated")
            End If
        End Set
    End Property

    Public Property OrderPickDownloaded As Date
        Get
            Return m_dOrderPickDownloaded
        End Get
        Set(value As Date)
            If Not Object.Equals(m_dOrderPickDownloaded, value) Then
                m_dOrderPickDownloaded = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickDownloaded")
            End If
        End Set
    End Property

    Public Property OrderPickShopifyID As Long
        Get
            Return m_lngOrderPickShopifyID
        End Get
        Set(value As Long)
            If Not Object.Equals(m_lngOrderPickShopifyID, value) Then
                m_lngOrderPickShopifyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShopifyID")
            End If
        End Set
    End Property

    Public Property OrderPickShopifyOrderNo As String
        Get
            Return m_strOrderPickShopifyOrderNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPickShopifyOrderNo, value) Then
                m_strOrderPickShopifyOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShopifyOrderNo")
            End If
        End Set
    End Property

    Public Property OrderPickShopifyFirstName As String
        Get
            Return m_strOrderPickShopifyFirstName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPickShopifyFirstName, value) Then
                m_strOrderPickShopifyFirstName = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShopifyFirstName")
            End If
        End Set
    End Property

    Public Property OrderPickShopifyLastName As String
        Get
            Return m_strOrderPickShopifyLastName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPickShopifyLastName, value) Then
                m_strOrderPickShopifyLastName = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShopifyLastName")
            End If
        End Set
    End Property

    Public Property OrderPickShopifyCompany As String
        Get
            Return m_strOrderPickShopifyCompany
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPickShopifyCompany, value) Then
                m_strOrderPickShopifyCompany = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShopifyCompany")
            End If
        End Set
    End Property

    Public Property OrderPickShopifyPhone As String
        Get
            Return m_strOrderPickShopifyPhone
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPickShopifyPhone, value) Then
                m_strOrderPickShopifyPhone = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShopifyPhone")
            End If
        End Set
    End Property

    Public Property OrderPickShopifyEmail As String
        Get
            Return m_strOrderPickShopifyEmail
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPickShopifyEmail, value) Then
                m_strOrderPickShopifyEmail = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShopifyEmail")
            End If
        End Set
    End Property

    Public Property OrderPickNotes As String
        Get
            Return m_strOrderPickNotes
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPickNotes, value) Then
                m_strOrderPickNotes = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickNotes")
            End If
        End Set
    End Property

    Public Property OrderPickTotalIncTax As Decimal
        Get
            Return m_decOrderPickTotalIncTax
        End Get
        Set(value As Decimal)
            ' Decimal equality is by value, so 1.0 and 1.00 count as equal, and setting one over
            ' the other neither dirties the record nor raises an event.
            If Not Object.Equals(m_decOrderPickTotalIncTax, value) Then
                m_decOrderPickTotalIncTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickTotalIncTax")
            End If
        End Set
    End Property

    Public Property OrderPickTotalTax As Decimal
        Get
            Return m_decOrderPickTotalTax
        End Get
        Set(value As Decimal)
            If Not Object.Equals(m_decOrderPickTotalTax, value) Then
                m_decOrderPickTotalTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickTotalTax")
            End If
        End Set
    End Property

    Public Property OrderPickShippingTotalIncTax As Decimal
        Get
            Return m_decOrderPickShippingTotalIncTax
        End Get
        Set(value As Decimal)
            If Not Object.Equals(m_decOrderPickShippingTotalIncTax, value) Then
                m_decOrderPickShippingTotalIncTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShippingTotalIncTax")
            End If
        End Set
    End Property

    Public Property OrderPickShippingTotalTax As Decimal
        Get
            Return m_decOrderPickShippingTotalTax
        End Get
        Set(value As Decimal)
            If Not Object.Equals(m_decOrderPickShippingTotalTax, value) Then
                m_decOrderPickShippingTotalTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickShippingTotalTax")
            End If
        End Set
    End Property

    Public Property OrderPickUploaded As Boolean
        Get
            Return m_blnOrderPickUploaded
        End Get
        Set(value As Boolean)
            ' Uploaded is one of the two conditions LoadReadyToUpload filters on. Setting it to
            ' True and saving takes the row out of that list.
            If Not Object.Equals(m_blnOrderPickUploaded, value) Then
                m_blnOrderPickUploaded = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickUploaded")
            End If
        End Set
    End Property

    ''' <summary>
    ''' No conditions and no sort are passed, so every row comes back in whatever order the server
    ''' returns.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbIxrorioPosShopifyOrderPick)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Function LoadReadyToUpload(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbIxrorioPosShopifyOrderPick)
        ' CreateSelect joins these two conditions into WHERE ([SaleID] IS NOT NULL) AND
        ' ([OrderPickUploaded] = 0). A row with SaleID 42 and Uploaded 0 is returned, while a row
        ' with no SaleID, or with Uploaded 1, is not.
        Using scCommand As SqlCommand = CreateSelect({"[SaleID] IS NOT NULL", "[OrderPickUploaded] = 0"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        ' New records are always inserted. Otherwise an UPDATE runs only when a tracked field has
        ' changed, so calling Save on an unchanged loaded record runs no SQL.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                ' If ExecuteNonQuery throws, the flag resets below are not reached. The record
                ' stays new or dirty, and a retried Save sends the same statement again.
                scCommand.ExecuteNonQuery()
                ' After the first insert the record is no longer new, so the next Save after a
                ' change issues an UPDATE keyed on OrderPickID.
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
        ' Parameters are set by index. Each index must match the position of the Add call in
        ' CreateInsert, not the order in which the names appear in the SQL text.
        scCommand.Parameters(0).Value = m_gOrderPickID
        ' If with a Long? and DBNull yields an Object. An empty SaleID is sent as DBNull and a
        ' present one as its Long value.
        scCommand.Parameters(1).Value = If(m_lngSaleID, DBNull.Value)
        scCommand.Parameters(2).Value = m_dOrderPickCreated
        scCommand.Parameters(3).Value = m_dOrderPickDownloaded
        scCommand.Parameters(4).Value = m_lngOrderPickShopifyID
        ' Text that is Nothing goes as DBNull, so the column stays NULL, while empty text is sent
        ' as an empty string.
        scCommand.Parameters(5).Value = If(m_strOrderPickShopifyOrderNo, DBNull.Value)
        scCommand.Parameters(6).Value = If(m_strOrderPickShopifyFirstName, DBNull.Value)
        scCommand.Parameters(7).Value = If(m_strOrderPickShopifyLastName, DBNull.Value)
        scCommand.Parameters(8).Value = If(m_strOrderPickShopifyCompany, DBNull.Value)
        scCommand.Parameters(9).Value = If(m_strOrderPickShopifyPhone, DBNull.Value)
        scCommand.Parameters(10).Value = If(m_strOrderPickShopifyEmail, DBNull.Value)
        scCommand.Parameters(11).Value = If(m_strOrderPickNotes, DBNull.Value)
        scCommand.Parameters(12).Value = m_decOrderPickTotalIncTax
        scCommand.Parameters(13).Value = m_decOrderPickTotalTax
        scCommand.Parameters(14).Value = m_decOrderPickShippingTotalIncTax
        scCommand.Parameters(15).Value = m_decOrderPickShippingTotalTax
        scCommand.Parameters(16).Value = m_blnOrderPickUploaded
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' Index 0 is @OrderPickID here too, because CreateUpdate adds it first even though the
        ' UPDATE text names it last. SqlClient binds parameters by name, so only the Add order and
        ' these indexes must agree.
        scCommand.Parameters(0).Value = m_gOrderPickID
        scCommand.Parameters(1).Value = If(m_lngSaleID, DBNull.Value)
        scCommand.Parameters(2).Value = m_dOrderPickCreated
        scCommand.Parameters(3).Value = m_dOrderPickDownloaded
        scCommand.Parameters(4).Value = m_lngOrderPickShopifyID
        scCommand.Parameters(5).Value = If(m_strOrderPickShopifyOrderNo, DBNull.Value)
        scCommand.Parameters(6).Value = If(m_strOrderPickShopifyFirstName, DBNull.Value)
        scCommand.Parameters(7).Value = If(m_strOrderPickShopifyLastName, DBNull.Value)
        scCommand.Parameters(8).Value = If(m_strOrderPickShopifyCompany, DBNull.Value)
        scCommand.Parameters(9).Value = If(m_strOrderPickShopifyPhone, DBNull.Value)
        scCommand.Parameters(10).Value = If(m_strOrderPickShopifyEmail, DBNull.Value)
        scCommand.Parameters(11).Value = If(m_strOrderPickNotes, DBNull.Value)
        scCommand.Parameters(12).Value = m_decOrderPickTotalIncTax
        scCommand.Parameters(13).Value = m_decOrderPickTotalTax
        scCommand.Parameters(14).Value = m_decOrderPickShippingTotalIncTax
        scCommand.Parameters(15).Value = m_decOrderPickShippingTotalTax
        scCommand.Parameters(16).Value = m_blnOrderPickUploaded
    End Sub

    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbIxrorioPosShopifyOrderPick)
        Dim lstRecords As New Generic.List(Of DbIxrorioPosShopifyOrderPick)
        ' This reads rows the same way as DbIxrorioPackage does. The Finally closes the reader if
        ' a row fails to convert, so the connection can run its next command.
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbIxrorioPosShopifyOrderPick(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' The 17 columns are listed in exactly the order the reader constructor reads them, by
        ' positions 0 to 16.
        Dim sql As String = "SELECT [OrderPickID], [SaleID], [OrderPickCreated], [OrderPickDownloaded], [OrderPickShopifyID], [OrderPickShopifyOrderNo], [OrderPickShopifyFirstName], [OrderPickShopifyLastName], [OrderPickShopifyCompany], [OrderPickShopifyPhone], [OrderPickShopifyEmail], [OrderPickNotes], [OrderPickTotalIncTax], [OrderPickTotalTax], [OrderPickShippingTotalIncTax], [OrderPickShippingTotalTax], [OrderPickUploaded]" & vbNewLine & "FROM [PosShopifyOrderPick]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is wrapped in its own parentheses before the ANDs are joined in. This
            ' keeps an OR inside one condition from combining with its neighbours.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Caller-supplied parameters provide the values for any @names used in the conditions.
        ' With none supplied, the conditions must be complete SQL on their own.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Every column is inserted, including OrderPickID, which the public constructor has
        ' already filled with a new Guid.
        Dim sql As String = "INSERT INTO [PosShopifyOrderPick] ([OrderPickID], [SaleID], [OrderPickCreated], [OrderPickDownloaded], [OrderPickShopifyID], [OrderPickShopifyOrderNo], [OrderPickShopifyFirstName], [OrderPickShopifyLastName], [OrderPickShopifyCompany], [OrderPickShopifyPhone], [OrderPickShopifyEmail], [OrderPickNotes], [OrderPickTotalIncTax], [OrderPickTotalTax], [OrderPickShippingTotalIncTax], [OrderPickShippingTotalTax], [OrderPickUploaded])" & vbNewLine &
            "VALUES (@OrderPickID, @SaleID, @OrderPickCreated, @OrderPickDownloaded, @OrderPickShopifyID, @OrderPickShopifyOrderNo, @OrderPickShopifyFirstName, @OrderPickShopifyLastName, @OrderPickShopifyCompany, @OrderPickShopifyPhone, @OrderPickShopifyEmail, @OrderPickNotes, @OrderPickTotalIncTax, @OrderPickTotalTax, @OrderPickShippingTotalIncTax, @OrderPickShippingTotalTax, @OrderPickUploaded)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' The NVarChar parameters are added without a size, so SqlClient infers it from each
        ' value. Money keeps four decimal places, so digits beyond that are not stored.
        scCommand.Parameters.Add("@OrderPickID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@SaleID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@OrderPickCreated", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderPickDownloaded", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderPickShopifyID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@OrderPickShopifyOrderNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyFirstName", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyLastName", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyCompany", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyPhone", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyEmail", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickNotes", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickTotalIncTax", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderPickTotalTax", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderPickShippingTotalIncTax", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderPickShippingTotalTax", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderPickUploaded", SqlDbType.Bit)
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' The SET list covers every column except the key, which appears only in the WHERE. The
        ' statement changes the one row whose OrderPickID matches, or no row at all if none does,
        ' without raising an error.
        Dim sql As String = "UPDATE [PosShopifyOrderPick]" & vbNewLine &
            "SET [SaleID] = @SaleID, [OrderPickCreated] = @OrderPickCreated, [OrderPickDownloaded] = @OrderPickDownloaded, [OrderPickShopifyID] = @OrderPickShopifyID, [OrderPickShopifyOrderNo] = @OrderPickShopifyOrderNo, [OrderPickShopifyFirstName] = @OrderPickShopifyFirstName, [OrderPickShopifyLastName] = @OrderPickShopifyLastName, [OrderPickShopifyCompany] = @OrderPickShopifyCompany, [OrderPickShopifyPhone] = @OrderPickShopifyPhone, [OrderPickShopifyEmail] = @OrderPickShopifyEmail, [OrderPickNotes] = @OrderPickNotes, [OrderPickTotalIncTax] = @OrderPickTotalIncTax, [OrderPickTotalTax] = @OrderPickTotalTax, [OrderPickShippingTotalIncTax] = @OrderPickShippingTotalIncTax, [OrderPickShippingTotalTax] = @OrderPickShippingTotalTax, [OrderPickUploaded] = @OrderPickUploaded" & vbNewLine &
            "WHERE ([OrderPickID] = @OrderPickID)"
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are added in the same order as in CreateInsert, so SetParamsUpdate can use
        ' the same indexes as SetParamsInsert.
        scCommand.Parameters.Add("@OrderPickID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@SaleID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@OrderPickCreated", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderPickDownloaded", SqlDbType.DateTime)
        scCommand.Parameters.Add("@OrderPickShopifyID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@OrderPickShopifyOrderNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyFirstName", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyLastName", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyCompany", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyPhone", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickShopifyEmail", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickNotes", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OrderPickTotalIncTax", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderPickTotalTax", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderPickShippingTotalIncTax", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderPickShippingTotalTax", SqlDbType.Money)
        scCommand.Parameters.Add("@OrderPickUploaded", SqlDbType.Bit)
        Return scCommand
    End Function

End Class ' DbIxrorioPosShopifyOrderPick
