Imports System.Data.SqlClient

Namespace Global.Valtatia.SMSOrders

Public Class DbSmsSpotlessUnitOfMeasure
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' A NULL column becomes Nothing rather than throwing, because the IsDBNull check runs
        ' before CStr.
        m_strSpotlessUom = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strSmsUom = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Set as CommandTimeout on the command that CreateSelect builds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_strSpotlessUom As String
    Private m_strSmsUom As String
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property SpotlessUom As String
        Get
            Return m_strSpotlessUom
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSpotlessUom, value) Then
                m_strSpotlessUom = value
                RaisePropertyChanged("SpotlessUom")
            End If
        End Set
    End Property

    Public Property SmsUom As String
        Get
            Return m_strSmsUom
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSmsUom, value) Then
                m_strSmsUom = value
                m_blnIsDirty = True
                RaisePropertyChanged("SmsUom")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes no WHERE and no ORDER BY, so every row comes back, in no set order.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbSmsSpotlessUnitOfMeasure)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Maps each upper-cased SpotlessUom to its SmsUom.
    ''' </summary>
    Public Shared Function LoadSpotlessToSmsDictionaryUpper(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.Dictionary(Of String, String)
        Return LoadAll(scConnection, stTransaction).ToDictionary(Function(dbUom) dbUom.SpotlessUom.ToUpper, Function(dbUom) dbUom.SmsUom)
    End Function

    ''' <summary>
    ''' Builds one record per row through the reader constructor and returns the list after the
    ''' reader is closed.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbSmsSpotlessUnitOfMeasure)
        Dim lstRecords As New Generic.List(Of DbSmsSpotlessUnitOfMeasure)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbSmsSpotlessUnitOfMeasure(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Fragments are bracketed and joined with AND, and sort terms with commas; LoadAll passes
    ''' Nothing for all three, which leaves a bare SELECT of the two columns.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [SpotlessUom], [SmsUom]" & vbNewLine & "FROM [SpotlessUnitOfMeasure]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbSmsSpotlessUnitOfMeasure

End Namespace
