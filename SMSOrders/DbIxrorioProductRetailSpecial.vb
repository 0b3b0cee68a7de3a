Imports System.Data.SqlClient

Namespace Global.Valtatia.IxrorioDb

''' <summary>
''' A row of ProductRetailSpecial: a special cost and price for one product code and company, with a
''' date-dependent flag, optional start and end dates and an active flag; loaded through
''' LoadAllActive and observable through PropertyChanged.
''' </summary>
Public Class DbIxrorioProductRetailSpecial
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' Only here is m_blnIsNew set to True; records read from the database keep False.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position in the column order of CreateSelect. Records built here start neither new nor dirty.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' Columns follow the SELECT list of CreateSelect: 0 ID, 1 product code, 2 company, 3 cost,
        ' 4 price, 5 date-dependent flag, 6 start, 7 end, 8 active. Changing either list without
        ' the other shifts every later value.
        m_lngProductRetailSpecialID = CLng(drReader(0))
        ' Nullable columns test IsDBNull first and store Nothing; columns 0, 2, 5 and 8 are cast
        ' directly, so a DBNull there throws InvalidCastException.
        m_strProductCode = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_intProductRetailSpecialCompanyID = CInt(drReader(2))
        ' New Decimal? gives both branches of If the type Decimal?; with a plain CDec the If would
        ' type as Decimal and the Nothing branch would become 0 instead of an empty value.
        m_decProductRetailSpecialCost = If(drReader.IsDBNull(3), Nothing, New Decimal?(CDec(drReader(3))))
        m_decProductRetailSpecialPrice = If(drReader.IsDBNull(4), Nothing, New Decimal?(CDec(drReader(4))))
        m_blnProductRetailSpecialDateDependent = CBool(drReader(5))
        ' The same pattern keeps an empty start or end date as Nothing instead of turning it into
        ' Date.MinValue.
        m_dProductRetailSpecialStartDate = If(drReader.IsDBNull(6), Nothing, New Date?(CDate(drReader(6))))
        m_dProductRetailSpecialEndDate = If(drReader.IsDBNull(7), Nothing, New Date?(CDate(drReader(7))))
        m_blnProductRetailSpecialActive = CBool(drReader(8))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Given to SqlCommand.CommandTimeout, which counts seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Private m_lngProductRetailSpecialID As Long
    Private m_strProductCode As String
    Private m_intProductRetailSpecialCompanyID As Integer
    Private m_decProductRetailSpecialCost As Decimal?
    Private m_decProductRetailSpecialPrice As Decimal?
    Private m_blnProductRetailSpecialDateDependent As Boolean
    Private m_dProductRetailSpecialStartDate As Date?
    Private m_dProductRetailSpecialEndDate As Date?
    Private m_blnProductRetailSpecialActive As Boolean
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Property fldProductRetailSpecialID As Long
        Get
            Return m_lngProductRetailSpecialID
        End Get
        Set(value As Long)
            ' Setting the ID raises PropertyChanged but leaves m_blnIsDirty unchanged; each other
            ' setter sets it when the value differs.
            If Not Object.Equals(m_lngProductRetailSpecialID, value) Then
                m_lngProductRetailSpecialID = value
                RaisePropertyChanged("fldProductRetailSpecialID")
            End If
        End Set
    End Property

    Public Property fldProductCode As String
        Get
            Return m_strProductCode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strProductCode, value) Then
                m_strProductCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCode")
            End If
        End Set
    End Property

    Public Property fldProductRetailSpecialCompanyID As Integer
        Get
            Return m_intProductRetailSpecialCompanyID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intProductRetailSpecialCompanyID, value) Then
                m_intProductRetailSpecialCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductRetailSpecialCompanyID")
            End If
        End Set
    End Property

    Public Property fldProductRetailSpecialCost As Decimal?
        Get
            Return m_decProductRetailSpecialCost
        End Get
        Set(value As Decimal?)
            ' Object.Equals on two Decimal? values compares their boxed contents, so Nothing to
            ' Nothing, or 5.0 to 5.00, counts as no change and raises nothing.
            If Not Object.Equals(m_decProductRetailSpecialCost, value) Then
                m_decProductRetailSpecialCost = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductRetailSpecialCost")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbours this property has no fld prefix, and the name passed to
    ''' PropertyChanged matches it, so a binding must use ProductRetailSpecialPrice.
    ''' </summary>
    Public Property ProductRetailSpecialPrice As Decimal?
        Get
            Return m_decProductRetailSpecialPrice
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decProductRetailSpecialPrice, value) Then
                m_decProductRetailSpecialPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductRetailSpecialPrice")
            End If
        End Set
    End Property

    Public Property fldProductRetailSpecialDateDependent As Boolean
        Get
            Return m_blnProductRetailSpecialDateDependent
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnProductRetailSpecialDateDependent, value) Then
                m_blnProductRetailSpecialDateDependent = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductRetailSpecialDateDependent")
            End If
        End Set
    End Property

    Public Property fldProductRetailSpecialStartDate As Date?
        Get
            Return m_dProductRetailSpecialStartDate
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dProductRetailSpecialStartDate, value) Then
                m_dProductRetailSpecialStartDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductRetailSpecialStartDate")
            End If
        End Set
    End Property

    Public Property fldProductRetailSpecialEndDate As Date?
        Get
            Return m_dProductRetailSpecialEndDate
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dProductRetailSpecialEndDate, value) Then
                m_dProductRetailSpecialEndDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductRetailSpecialEndDate")
            End If
        End Set
    End Property

    Public Property fldProductRetailSpecialActive As Boolean
        Get
            Return m_blnProductRetailSpecialActive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnProductRetailSpecialActive, value) Then
                m_blnProductRetailSpecialActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductRetailSpecialActive")
            End If
        End Set
    End Property

    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Generic.List(Of DbIxrorioProductRetailSpecial)
        ' The filter [fldProductRetailSpecialActive] = 1 is fixed text, so only active specials
        ' come back; the start and end dates and the date-dependent flag are not checked by this
        ' query.
        Using scCommand As SqlCommand = CreateSelect({"[fldProductRetailSpecialActive] = 1"}, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using 'scCommand
    End Function

    ''' <summary>
    ''' Returns an empty list when no rows match; the reader is closed in Finally even when a row
    ''' fails to convert.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As Generic.List(Of DbIxrorioProductRetailSpecial)
        Dim lstRecords As New Generic.List(Of DbIxrorioProductRetailSpecial)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstRecords.Add(New DbIxrorioProductRetailSpecial(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim sql As String = "SELECT [fldProductRetailSpecialID], [fldProductCode], [fldProductRetailSpecialCompanyID], [fldProductRetailSpecialCost], [fldProductRetailSpecialPrice], [fldProductRetailSpecialDateDependent], [fldProductRetailSpecialStartDate], [fldProductRetailSpecialEndDate], [fldProductRetailSpecialActive]" & vbNewLine & "FROM [ProductRetailSpecial]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each filter is wrapped in parentheses and joined by AND on a new line, so {"A = 1",
            ' "B = 2"} gives WHERE (A = 1) and then AND (B = 2) on the next line.
            sql &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Sort entries are joined with commas after ORDER BY; Nothing or an empty array leaves the
        ' order to the server.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then sql &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        Dim scCommand As New SqlCommand(sql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are added only when given, so a filter that names @x needs a matching
        ' SqlParameter in aspParams.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

End Class ' DbIxrorioProductRetailSpecial

End Namespace
