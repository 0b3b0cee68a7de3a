Imports System.Data.SqlClient

''' <summary>
''' Maps rows of the WebOrderSites table to change-notifying objects and looks up a site by name and
''' type. The synchronous and asynchronous forms send the same query.
''' </summary>
Public Class DbSmsWebOrderSite
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        m_blnIsNew = True
        ' Each new instance gets a freshly generated Guid as its key.
        m_gWebOrderSiteID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Column 0 is cast straight to Guid and must not be NULL. The name and type columns map
        ' DBNull to Nothing.
        m_gWebOrderSiteID = DirectCast(drReader(0), Guid)
        m_strWebOrderSiteName = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_strWebOrderSiteType = CStr(If(drReader.IsDBNull(2), Nothing, drReader(2)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Public Const SQLTIMEOUT As Integer = 30000

    Private m_gWebOrderSiteID As Guid
    Private m_strWebOrderSiteName As String
    Private m_strWebOrderSiteType As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property WebOrderSiteID As Guid
        Get
            Return m_gWebOrderSiteID
        End Get
        Set(value As Guid)
            ' Changing the ID sets no dirty flag, unlike the name and type setters.
            If Not Object.Equals(m_gWebOrderSiteID, value) Then
                m_gWebOrderSiteID = value
                RaisePropertyChanged("WebOrderSiteID")
            End If
        End Set
    End Property

    Public Property WebOrderSiteName As String
        Get
            Return m_strWebOrderSiteName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strWebOrderSiteName, value) Then
                m_strWebOrderSiteName = value
                ' A real change to the name marks the record dirty and raises the event; an equal
                ' value does neither.
                m_blnIsDirty = True
                RaisePropertyChanged("WebOrderSiteName")
            End If
        End Set
    End Property

    Public Property WebOrderSiteType As String
        Get
            Return m_strWebOrderSiteType
        End Get
        Set(value As String)
            If Not Object.Equals(m_strWebOrderSiteType, value) Then
                m_strWebOrderSiteType = value
                m_blnIsDirty = True
                RaisePropertyChanged("WebOrderSiteType")
            End If
        End Set
    End Property

    Public Shared Function LoadByNameType(strName As String, strType As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsWebOrderSite
        ' Both conditions must hold, giving WHERE ([WebOrderSiteName] = @WebOrderSiteName) AND
        ' ([WebOrderSiteType] = @WebOrderSiteType). For example, name "A" with type "B" matches
        ' only rows having both. If several rows match, only the first one returned is used.
        Using scCommand As SqlCommand = CreateSelect({"[WebOrderSiteName] = @WebOrderSiteName", "[WebOrderSiteType] = @WebOrderSiteType"}, {CreateParam("@WebOrderSiteName", SqlDbType.NVarChar, strName), CreateParam("@WebOrderSiteType", SqlDbType.NVarChar, strType)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using 'scCommand
    End Function

    Public Shared Async Function LoadByNameTypeAsync(strName As String, strType As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsWebOrderSite)
        ' Builds exactly the same command as LoadByNameType; only execution and reading are
        ' awaited.
        Using scCommand As SqlCommand = CreateSelect({"[WebOrderSiteName] = @WebOrderSiteName", "[WebOrderSiteType] = @WebOrderSiteType"}, {CreateParam("@WebOrderSiteName", SqlDbType.NVarChar, strName), CreateParam("@WebOrderSiteType", SqlDbType.NVarChar, strType)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using 'scCommand
    End Function

    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsWebOrderSite
        Dim dbRecord As DbSmsWebOrderSite = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Only the first row is read. No match returns Nothing, so callers must test the
                ' result before use.
                If drReader.Read Then dbRecord = New DbSmsWebOrderSite(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsWebOrderSite)
        Dim dbRecord As DbSmsWebOrderSite = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                ' ReadAsync is awaited once, so at most one row becomes a record, and an empty
                ' result leaves Nothing.
                If Await drReader.ReadAsync Then dbRecord = New DbSmsWebOrderSite(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbRecord
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' The value is set at creation so that the name and type parameters can be built inline in
        ' the lookup methods.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [WebOrderSiteID], [WebOrderSiteName], [WebOrderSiteType]" & vbNewLine & "FROM [WebOrderSites]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Conditions are parenthesised and joined with AND, so the two lookup conditions
            ' become two AND-ed clauses on separate lines.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are added only when supplied, and their names must match the placeholders in
        ' the conditions.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsWebOrderSite
