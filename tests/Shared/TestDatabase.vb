Imports PelneLor

''' <summary>
''' Fresh, uniquely named SMS and IXRORIO databases on the SQL Server stand-in (127.0.0.1, port
''' SQLSERVER_STANDIN_PORT or 1433), whose tables DatabaseUpgrade.CheckDatabase creates from the
''' program's schema files. Test projects link this file.
''' </summary>
Public Module TestDatabase

    Private ReadOnly m_oLock As New Object

    Public Function ConnectionString(strDatabase As String) As String
        Return "Server=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT"), "1433") &
            ";Database=" & strDatabase & ";User ID=sa;Password=standin;Encrypt=false;Connect Timeout=120"
    End Function

    ''' <summary>
    ''' Sets Settings to name two new databases (as an SMS order import entry, which DatabaseUpgrade
    ''' reads), runs CheckDatabase and returns that entry with both connection strings. Test classes
    ''' that run in parallel take turns here, as Settings is shared.
    ''' </summary>
    Public Function Create() As SMSOrderImportSupplier
        Dim strSuffix = Guid.NewGuid.ToString("N")
        Dim oisSupplier As New SMSOrderImportSupplier With {.SMSConnectionString = ConnectionString("Sms" & strSuffix),
                                                            .IXRORIOConnectionString = ConnectionString("Ixrorio" & strSuffix)}
        SyncLock m_oLock
            Settings = New clsSettings
            Settings.SMSOrderImports.Add(oisSupplier)
            DatabaseUpgrade.CheckDatabase()
        End SyncLock
        Return oisSupplier
    End Function

End Module
