Imports System.Data.SqlClient
Imports System.Reflection
Imports PelneLor
Imports Valtatia.DatabaseUpgrade
Imports UpgradeSchema = Valtatia.DatabaseUpgrade.Schema
Imports Xunit

''' <summary>
''' DatabaseUpgrade.CheckDatabase against the SQL Server stand-in, with the schema files embedded
''' in the program.
''' </summary>
Public Class CheckDatabaseTests

    Private Const VersionQuery As String = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'OnlineOrderSyncVersion'"

    Private Shared Function Required(strResource As String) As Database
        Return UpgradeSchema.LoadSchema(GetType(DatabaseUpgrade).Assembly.GetManifestResourceStream("PelneLor." & strResource))
    End Function

    Private Shared Function Execute(strConnection As String, strSql As String) As Object
        Using scConnection As New SqlConnection(strConnection)
            scConnection.Open()
            Using scCommand As New SqlCommand(strSql, scConnection)
                Return scCommand.ExecuteScalar
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Asserts that the database holds every table of the schema file, that the upgrader finds
    ''' nothing left to change, and that the version row holds the program's version.
    ''' </summary>
    Private Shared Sub AssertUpToDate(strConnection As String, strResource As String)
        Dim dRequired = Required(strResource)
        Using scConnection As New SqlConnection(strConnection)
            scConnection.Open()
            Dim dLive = UpgradeSchema.GetDatabaseSchema(scConnection, Nothing)
            Assert.Equal(dRequired.Tables.Select(Function(t) t.TableName.ToLower).OrderBy(Function(s) s), dLive.Tables.Select(Function(t) t.TableName.ToLower).OrderBy(Function(s) s))
            Assert.Empty(UpgradeSchema.GenerateUpgradeScripts(dLive, dRequired))
        End Using
        Assert.Equal(GetType(DatabaseUpgrade).Assembly.GetName.Version.ToString, Execute(strConnection, VersionQuery))
    End Sub

    <Fact>
    Public Sub CreatesBothDatabasesFromEmpty()
        Dim oisDatabases = TestDatabase.Create()
        AssertUpToDate(oisDatabases.SMSConnectionString, "SMSSchema.xml")
        AssertUpToDate(oisDatabases.IXRORIOConnectionString, "IXRORIOSchema.xml")
    End Sub

    <Fact>
    Public Sub OlderDatabaseGetsMissingColumnAndRerunChangesNothing()
        Dim strSms = TestDatabase.Create().SMSConnectionString
        Execute(strSms, "ALTER TABLE [Orders] DROP COLUMN [OrderIsSync]")
        Execute(strSms, "UPDATE [Config] SET [fldConfigValue] = '0.9' WHERE [fldConfigKey] = 'OnlineOrderSyncVersion'")
        Execute(strSms, "INSERT INTO [Company] ([CompanyID], [CompanyName]) VALUES (7, N'Kept')")

        DatabaseUpgrade.CheckDatabase()
        Assert.Equal(0, Execute(strSms, "SELECT COUNT([OrderIsSync]) FROM [Orders]"))
        AssertUpToDate(strSms, "SMSSchema.xml")

        Execute(strSms, "DELETE FROM [Config]")
        DatabaseUpgrade.CheckDatabase()
        AssertUpToDate(strSms, "SMSSchema.xml")
        Assert.Equal("Kept", Execute(strSms, "SELECT [CompanyName] FROM [Company] WHERE [CompanyID] = 7"))
    End Sub

    <Fact>
    Public Sub EveryDbClassSelectsFromTheCreatedTables()
        Dim oisDatabases = TestDatabase.Create()
        Dim atParams = {GetType(String()), GetType(SqlParameter()), GetType(String()), GetType(SqlConnection), GetType(SqlTransaction)}
        Dim lstTypes = {GetType(DatabaseUpgrade), GetType(Valtatia.SMSOrders.DbSmsOrder)}.SelectMany(Function(t) t.Assembly.GetTypes).Where(Function(t) t.Name.StartsWith("Db")).ToList
        Dim intChecked = 0
        For Each tRecord In lstTypes
            ' The CXml line and field classes are used as types only and hold no SQL.
            Dim miSelect = tRecord.GetMethod("CreateSelect", BindingFlags.NonPublic Or BindingFlags.Static, Nothing, atParams, Nothing)
            If miSelect Is Nothing Then Continue For
            Using scConnection As New SqlConnection(If(tRecord.Name.StartsWith("DbIxrorio"), oisDatabases.IXRORIOConnectionString, oisDatabases.SMSConnectionString))
                scConnection.Open()
                Using scCommand As SqlCommand = miSelect.Invoke(Nothing, {Nothing, Nothing, Nothing, scConnection, Nothing})
                    scCommand.ExecuteReader.Close()
                End Using
            End Using
            intChecked += 1
        Next
        Assert.True(intChecked > 60, intChecked.ToString)
    End Sub

End Class
