Friend Module modCaterCare

    ''' <summary>
    ''' Gets the ID of the configured CaterCare group
    ''' </summary>
    Public Function GetCaterCareGroupID(ccsSupplier As CaterCareSupplier) As Integer
        'Find the correct group
        Dim lstSmsGroup As List(Of DbSmsGroup)

        ' The connection is opened only for this lookup and is closed by the Using.
        Using sqlCon = New SqlClient.SqlConnection(ccsSupplier.CaterCareSMSConnectionString)
            sqlCon.Open()
            lstSmsGroup = DbSmsGroup.LoadAllByGroupName(ccsSupplier.CaterCareCompanyGroupName, sqlCon, Nothing)
            sqlCon.Close()
        End Using

        ' No match throws. With several matches, the first one returned is used.
        If lstSmsGroup.Count = 0 Then Throw New Exception("CaterCare company group not found: " & ccsSupplier.CaterCareCompanyGroupName)

        Return lstSmsGroup(0).GroupID
    End Function
End Module
