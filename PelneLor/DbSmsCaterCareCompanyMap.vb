Imports System.Data.SqlClient

Public Class DbSmsCaterCareCompanyMap
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' Leaves m_blnIsDirty False and all fields at their defaults, so CaterCareCompanyMapActive
        ' starts False until set.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns 0 and 3 are converted without an IsDBNull check, so a NULL in either throws
        ' InvalidCastException; the two code columns map NULL to Nothing.
        m_intCaterCareCompanyMapID = CInt(drReader(0))
        m_strCaterCareCompanyCode = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_strMappedCompanyCode = CStr(If(drReader.IsDBNull(2), Nothing, drReader(2)))
        m_blnCaterCareCompanyMapActive = CBool(drReader(3))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Applied as SqlCommand.CommandTimeout, which is measured in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_intCaterCareCompanyMapID As Integer
    Private m_strCaterCareCompanyCode As String
    Private m_strMappedCompanyCode As String
    Private m_blnCaterCareCompanyMapActive As Boolean
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property CaterCareCompanyMapID As Integer
        Get
            Return m_intCaterCareCompanyMapID
        End Get
        Set(value As Integer)
            ' Changing the ID raises the event but, unlike the three other properties, never sets
            ' m_blnIsDirty.
            If Not Object.Equals(m_intCaterCareCompanyMapID, value) Then
                m_intCaterCareCompanyMapID = value
                RaisePropertyChanged("CaterCareCompanyMapID")
            End If
        End Set
    End Property

    Public Property CaterCareCompanyCode As String
        Get
            Return m_strCaterCareCompanyCode
        End Get
        Set(value As String)
            ' Strings compare ordinally and case-sensitively, so a case-only edit such as "ab" to
            ' "AB" marks the record dirty; Nothing equals only Nothing.
            If Not Object.Equals(m_strCaterCareCompanyCode, value) Then
                m_strCaterCareCompanyCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CaterCareCompanyCode")
            End If
        End Set
    End Property

    Public Property MappedCompanyCode As String
        Get
            Return m_strMappedCompanyCode
        End Get
        Set(value As String)
            ' Same rule as CaterCareCompanyCode: only a real change sets the dirty flag and
            ' notifies.
            If Not Object.Equals(m_strMappedCompanyCode, value) Then
                m_strMappedCompanyCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("MappedCompanyCode")
            End If
        End Set
    End Property

    Public Property CaterCareCompanyMapActive As Boolean
        Get
            Return m_blnCaterCareCompanyMapActive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnCaterCareCompanyMapActive, value) Then
                m_blnCaterCareCompanyMapActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("CaterCareCompanyMapActive")
            End If
        End Set
    End Property

    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsCaterCareCompanyMap)
        ' The filter is a fixed literal with no parameters, producing WHERE
        ' ([CaterCareCompanyMapActive] = 1); rows with the column set to 0 or NULL are excluded,
        ' and no ORDER BY is added.
        Using scCommand As SqlCommand = CreateSelect({"[CaterCareCompanyMapActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Builds one record per row, returning an empty list when nothing matches; a conversion error
    ''' propagates and drops the rows read so far.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsCaterCareCompanyMap)
        Dim lstRecords As New Generic.List(Of DbSmsCaterCareCompanyMap)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsCaterCareCompanyMap(drReader))
                End While
            Finally
                ' Guarantees the reader closes even when a row fails; disposal by the Using
                ' follows.
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Column order here must match the positions read by the reader constructor: ID, company
        ' code, mapped code, active flag.
        Dim sql As String = "SELECT [CaterCareCompanyMapID], [CaterCareCompanyCode], [MappedCompanyCode], [CaterCareCompanyMapActive]" & vbNewLine & "FROM [CaterCareCompanyMap]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' For {"X = 1", "Y = @y"} this appends WHERE (X = 1) and, on the next line, AND (Y =
            ' @y); each string is inserted as written.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' A SqlParameter already held by another command's collection makes AddRange throw
        ' ArgumentException, so pass fresh parameter objects on each call.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsCaterCareCompanyMap
