''' <summary>
''' Loads the active units of measure through DbSmsUnitOfMeasure and wraps each as a read-only ID
''' and name, returned in a dictionary keyed by ID. When there are no active units, it first seeds
''' them from the pipe-separated "DefaultSalesITemType" config value and saves them, then builds the
''' dictionary from that same list. Load and LoadAsync follow the same steps, though LoadAsync still
''' reads the config value synchronously. FindUnitOfMeasure then looks up an entry in such a
''' dictionary by name.
''' </summary>
<DebuggerDisplay("{ID}: {Name}")>
Public Class LocalUnitOfMeasure

    ''' <summary>
    ''' ID (relates to unitOfMeasure field)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ID As Integer
    ''' <summary>
    ''' Name (relates to unitOfMeasureFull field)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Name As String

    Private Sub New(smsMeasure As DbSmsUnitOfMeasure)
        ID = smsMeasure.UnitOfMeasureID
        Name = smsMeasure.UnitOfMeasureDescription
    End Sub

    ''' <summary>
    ''' Takes the ID from column 0 and the name from column 1 of the reader's current row, so the
    ''' query feeding it must select them in that order.
    ''' </summary>
    Private Sub New(drReader As SqlClient.SqlDataReader)
        ID = drReader.Item(0)
        Name = drReader.Item(1)
    End Sub

    Public Shared Function Load(scSmsConnection As SqlClient.SqlConnection) As Dictionary(Of Integer, LocalUnitOfMeasure)
        Dim dicMeasures As New Dictionary(Of Integer, LocalUnitOfMeasure)

        Dim lsomSms As List(Of DbSmsUnitOfMeasure) = DbSmsUnitOfMeasure.LoadAllActive(scSmsConnection, Nothing)

        If lsomSms.Count = 0 Then
            Dim newUnit As DbSmsUnitOfMeasure
            ' populate defaults from config
            Dim defaultDefaultSalesITemType As DbSmsConfig = DbSmsConfig.LoadByID("DefaultSalesITemType", scSmsConnection, Nothing)
            ' If the config row is missing, the null-conditional gives Nothing and the loop runs
            ' over an empty array, so nothing is added but the save is still called. For example,
            ' a value of "Each|Box" yields two new active units named "Each" and "Box".
            Dim defaultSalesITemTypes As String() = defaultDefaultSalesITemType?.ConfigValue.Split("|")
            For Each smsUnit In If(defaultSalesITemTypes, New String() {})
                newUnit = New DbSmsUnitOfMeasure
                newUnit.UnitOfMeasureDescription = smsUnit
                newUnit.UnitOfMeasureActive = True

                lsomSms.Add(newUnit)
            Next

            DbSmsUnitOfMeasure.Save(lsomSms, scSmsConnection, Nothing)
        End If

        For Each smsMeasure As DbSmsUnitOfMeasure In lsomSms
            ' Dictionary.Add throws if two units share a UnitOfMeasureID, so every unit in the
            ' list, seeded ones included, needs a distinct ID by this point.
            dicMeasures.Add(smsMeasure.UnitOfMeasureID, New LocalUnitOfMeasure(smsMeasure))
        Next

        Return dicMeasures
    End Function

    Public Shared Async Function LoadAsync(scSmsConnection As SqlClient.SqlConnection) As Task(Of Dictionary(Of Integer, LocalUnitOfMeasure))
        Dim dicMeasures As New Dictionary(Of Integer, LocalUnitOfMeasure)

        Dim lsomSms As List(Of DbSmsUnitOfMeasure) = Await DbSmsUnitOfMeasure.LoadAllActiveAsync(scSmsConnection, Nothing)

        If lsomSms.Count = 0 Then
            Dim newUnit As DbSmsUnitOfMeasure
            ' populate defaults from config
            Dim defaultDefaultSalesITemType As DbSmsConfig = DbSmsConfig.LoadByID("DefaultSalesITemType", scSmsConnection, Nothing)
            Dim defaultSalesITemTypes As String() = defaultDefaultSalesITemType?.ConfigValue.Split("|")
            For Each smsUnit In If(defaultSalesITemTypes, New String() {})
                newUnit = New DbSmsUnitOfMeasure
                newUnit.UnitOfMeasureDescription = smsUnit
                newUnit.UnitOfMeasureActive = True

                lsomSms.Add(newUnit)
            Next

            Await DbSmsUnitOfMeasure.SaveAsync(lsomSms, scSmsConnection, Nothing)
        End If

        For Each smsMeasure As DbSmsUnitOfMeasure In lsomSms
            dicMeasures.Add(smsMeasure.UnitOfMeasureID, New LocalUnitOfMeasure(smsMeasure))
        Next

        Return dicMeasures
    End Function

    Public Shared Function FindUnitOfMeasure(dicLocalMeasures As Dictionary(Of Integer, LocalUnitOfMeasure), strName As String) As LocalUnitOfMeasure
        For Each kvpMeasure As KeyValuePair(Of Integer, LocalUnitOfMeasure) In dicLocalMeasures
            ' The match ignores case, so "EACH" finds "Each". The first match in the dictionary's
            ' enumeration order is returned, and Nothing comes back when no name matches or the
            ' dictionary is empty.
            If kvpMeasure.Value.Name.Equals(strName, StringComparison.OrdinalIgnoreCase) Then
                Return kvpMeasure.Value
            End If
        Next

        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0}: {1}", ID, Name)
    End Function

End Class
