' Upgrades SQL Server databases named in the settings so their schema matches XML schemas embedded
' in this assembly. Connection strings are first gathered into two de-duplicated lists, one per
' schema kind, which are then processed separately. For each database the version stored in its
' Config table is compared with the running assembly's version, and an older database is diffed
' against the embedded schema; the generated scripts run inside one transaction. The new version
' is written only after that commit succeeds. A failure on one database is logged as a warning and
' the loop moves on to the next.
Imports System.Data.SqlClient
Imports System.IO
Imports Valtatia.DatabaseUpgrade
Imports Valtatia.Logging

Public Class DatabaseUpgrade

#Region " Methods "

   ''' <summary>
   ''' Checks every IXRORIO and SMS database the settings refer to, each only once. Any database whose
   ''' recorded version is below this program's version is upgraded from the embedded schema.
   ''' </summary>
   Public Shared Sub CheckDatabase()
      'Obtain unique connection strings across all suppliers
      Dim lstIxrorioConnectionStrings As New List(Of String)
      Dim lstSmsConnectionStrings As New List(Of String)

      Log.LogInfo("Checking and upgrading databases...")
      ' Both lists are filled in place. Duplicates are removed by exact, case-sensitive string
      ' match, so two strings that name the same database but differ in spacing or key order are
      ' each checked.
      GatherConnectionStrings(lstIxrorioConnectionStrings, lstSmsConnectionStrings)
      Log.LogInfo($"Found {lstIxrorioConnectionStrings.Count} IXRORIO connection strings and {lstSmsConnectionStrings.Count} SMS connection strings")

      '---------------------------------------------------------------------------------------------------------------------
      'Generate upgrade scripts
      Dim intActionCount As Integer

      ' Each database has its own Try, so a connection, upgrade or version-write failure on one
      ' does not stop the rest.
      For Each strIxrorioConnectionString In lstIxrorioConnectionStrings
         Try
            Using scConnection As New SqlConnection(strIxrorioConnectionString)
               scConnection.Open()

               If GetDatabaseVersion(scConnection) < My.Application.Info.Version Then
                  Log.LogInfo($"Upgrading IXRORIO database ""{GetDatabaseFullName(strIxrorioConnectionString)}""")
                  ' The schema is read from the resource again for every database that needs
                  ' upgrading. It is passed as the single element of UpgradeDatabase's ParamArray.
                  intActionCount = UpgradeDatabase(scConnection, LoadIxrorioSchemaXml)
                  ' This runs after UpgradeDatabase has committed and outside its transaction. If
                  ' this write fails, the schema changes stay, and the next run treats the
                  ' database as out of date again. If UpgradeDatabase throws, this line is
                  ' skipped.
                  SetDatabaseVersion(scConnection, My.Application.Info.Version)
                  ' The count is the number of generated scripts that were executed. It is 0 when
                  ' no schema was loaded, since UpgradeDatabase then ends without a Return.
                  Log.LogInfo($"{intActionCount} actions performed")
               Else
                  Log.LogInfo($"IXRORIO database ""{GetDatabaseFullName(strIxrorioConnectionString)}"" is already up to date.")
               End If

               scConnection.Close()
            End Using

         Catch ex As Exception
            ' GetDatabaseFullName catches its own parse errors, so building this warning cannot
            ' throw for a malformed connection string.
            Log.LogWarning($"Failed to upgrade database {GetDatabaseFullName(strIxrorioConnectionString)}: {ex.Message}")
         End Try
      Next

      '---------------------------------------------------------------------------------------------------------------------
      For Each strSmsConnectionString In lstSmsConnectionStrings
         ' The lists are independent, so a connection string present in both is upgraded once with
         ' each schema, IXRORIO first.
         Try
            Using scConnection As New SqlConnection(strSmsConnectionString)
               scConnection.Open()

               If GetDatabaseVersion(scConnection) < My.Application.Info.Version Then
                  Log.LogInfo($"Upgrading SMS database ""{GetDatabaseFullName(strSmsConnectionString)}""")
                  intActionCount = UpgradeDatabase(scConnection, LoadSmsSchemaXml)
                  SetDatabaseVersion(scConnection, My.Application.Info.Version)
                  Log.LogInfo($"{intActionCount} actions performed")
               Else
                  Log.LogInfo($"SMS database ""{GetDatabaseFullName(strSmsConnectionString)}"" is already up to date.")
               End If

               scConnection.Close()
            End Using

         Catch ex As Exception
            Log.LogWarning($"Failed to upgrade database {GetDatabaseFullName(strSmsConnectionString)}: {ex.Message}")
         End Try
      Next

      Log.LogInfo("Database upgrade check complete")
   End Sub

   Private Shared Sub GatherConnectionStrings(lstIxrorioConnectionStrings As List(Of String), lstSmsConnectionStrings As List(Of String))
      For Each caterCareSupplier In Settings.CaterCareSuppliers
         If lstIxrorioConnectionStrings.Contains(caterCareSupplier.CaterCareIXRORIOConnectionString) = False Then
            lstIxrorioConnectionStrings.Add(caterCareSupplier.CaterCareIXRORIOConnectionString)
         End If
         If lstSmsConnectionStrings.Contains(caterCareSupplier.CaterCareSMSConnectionString) = False Then
            lstSmsConnectionStrings.Add(caterCareSupplier.CaterCareSMSConnectionString)
         End If
      Next
      '---------------------------------------------------------------------------------------------------------------------
      For Each ShopifyPickingSupplier In Settings.ShopifyPickingSuppliers
         If lstIxrorioConnectionStrings.Contains(ShopifyPickingSupplier.IXRORIOConnectionString) = False Then
            lstIxrorioConnectionStrings.Add(ShopifyPickingSupplier.IXRORIOConnectionString)
         End If
      Next
      '---------------------------------------------------------------------------------------------------------------------
      For Each ShopifySupplier In Settings.ShopifyStores
         If lstSmsConnectionStrings.Contains(ShopifySupplier.SMSConnectionString) = False Then
            lstSmsConnectionStrings.Add(ShopifySupplier.SMSConnectionString)
         End If
      Next
      '---------------------------------------------------------------------------------------------------------------------
      For Each smsOrderImportSupplier In Settings.SMSOrderImports
         If lstIxrorioConnectionStrings.Contains(smsOrderImportSupplier.IXRORIOConnectionString) = False Then
            lstIxrorioConnectionStrings.Add(smsOrderImportSupplier.IXRORIOConnectionString)
         End If
         If lstSmsConnectionStrings.Contains(smsOrderImportSupplier.SMSConnectionString) = False Then
            lstSmsConnectionStrings.Add(smsOrderImportSupplier.SMSConnectionString)
         End If
      Next
      '---------------------------------------------------------------------------------------------------------------------
      For Each smsWebSupplier In Settings.SMSWebSuppliers
         If lstIxrorioConnectionStrings.Contains(smsWebSupplier.IXRORIOConnectionString) = False Then
            lstIxrorioConnectionStrings.Add(smsWebSupplier.IXRORIOConnectionString)
         End If
         If lstSmsConnectionStrings.Contains(smsWebSupplier.SMSConnectionString) = False Then
            lstSmsConnectionStrings.Add(smsWebSupplier.SMSConnectionString)
         End If
      Next
      '---------------------------------------------------------------------------------------------------------------------
      For Each spotlessSupplier In Settings.SpotlessSuppliers
         If lstSmsConnectionStrings.Contains(spotlessSupplier.SMSConnectionString) = False Then
            lstSmsConnectionStrings.Add(spotlessSupplier.SMSConnectionString)
         End If
      Next
      '---------------------------------------------------------------------------------------------------------------------
      For Each WooCommerceStores In Settings.WooCommerceStores
         If lstIxrorioConnectionStrings.Contains(WooCommerceStores.IXRORIOConnectionString) = False Then
            lstIxrorioConnectionStrings.Add(WooCommerceStores.IXRORIOConnectionString)
         End If
         If lstSmsConnectionStrings.Contains(WooCommerceStores.SMSConnectionString) = False Then
            lstSmsConnectionStrings.Add(WooCommerceStores.SMSConnectionString)
         End If
      Next
      '---------------------------------------------------------------------------------------------------------------------
      If String.IsNullOrEmpty(Settings.SpotlessOrdersReportConnectionString) = False Then
         If lstSmsConnectionStrings.Contains(Settings.SpotlessOrdersReportConnectionString) = False Then
            lstSmsConnectionStrings.Add(Settings.SpotlessOrdersReportConnectionString)
         End If
      End If

   End Sub

   ''' <summary>
   ''' If the resource name does not match, GetManifestResourceStream returns Nothing and the
   ''' StreamReader constructor throws. CheckDatabase then logs that as a failed upgrade for that
   ''' database.
   ''' </summary>
   Private Shared Function LoadIxrorioSchemaXml() As String
      Using stream As Stream = GetType(DatabaseUpgrade).Assembly.GetManifestResourceStream("PelneLor.IXRORIOSchema.xml")
         Using reader As StreamReader = New StreamReader(stream)
            Return reader.ReadToEnd()
         End Using
      End Using
   End Function

   Private Shared Function LoadSmsSchemaXml() As String
      Using stream As Stream = GetType(DatabaseUpgrade).Assembly.GetManifestResourceStream("PelneLor.SMSSchema.xml")
         Using reader As StreamReader = New StreamReader(stream)
            Return reader.ReadToEnd()
         End Using
      End Using
   End Function

   ''' <summary>
   ''' This is used only for log text. For example, "Data Source=srv01;Initial Catalog=Orders" gives
   ''' "srv01\Orders".
   ''' </summary>
   Private Shared Function GetDatabaseFullName(strConnectionString As String) As String
      Dim builder As SqlConnectionStringBuilder

      Try
         builder = New SqlConnectionStringBuilder(strConnectionString)
      Catch ex As Exception
         Return "(unparsable connection string)"
      End Try

      Return builder.DataSource & "\" & builder.InitialCatalog
   End Function

   ''' <summary>
   ''' Several schema documents are merged left to right through CombineSchema, and the merged
   ''' schema is compared with the live one. The callers here pass one document each.
   ''' </summary>
   Private Shared Function UpgradeDatabase(scConnection As SqlConnection, ParamArray astrSchemaXml() As String) As Integer
      Dim database As Database = Nothing

      Dim lstWarnings As New List(Of String)

      For Each strSchemaXml In astrSchemaXml
         If database Is Nothing Then
            database = Schema.LoadSchemaFromString(strSchemaXml)
         Else
            database = Schema.CombineSchema(database, Schema.LoadSchemaFromString(strSchemaXml))
         End If
      Next
      '---------------------------------------------------------------------------------------------------------------------------
      If database IsNot Nothing Then
         ' Reading the live schema and running every script share this transaction. SqlClient
         ' requires each command on a connection with a pending local transaction to be enlisted
         ' in it. GetDatabaseVersion runs before this point and SetDatabaseVersion after it, so
         ' neither needs one.
         Using transaction As SqlTransaction = scConnection.BeginTransaction
            Try
               Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(Schema.GetDatabaseSchema(scConnection, transaction), database, lstWarnings)
               Dim intScriptCount As Integer = lstScripts.Count

               ' Scripts run in list order, each as a single batch. A failure on any of them rolls
               ' back those already run in this call.
               For i As Integer = 0 To lstScripts.Count - 1
                  Using Command As New SqlCommand(lstScripts(i), scConnection, transaction)
                     ' This gives each script 300 seconds instead of SqlCommand's default of 30,
                     ' for schema changes on large tables.
                     Command.CommandTimeout = 300
                     Command.ExecuteNonQuery()
                  End Using
               Next

               transaction.Commit()

               Return intScriptCount

            Catch ex As Exception
               transaction.Rollback()
               ' The exception is rethrown with its stack intact after the rollback. CheckDatabase
               ' logs it and skips setting the version.
               Throw
            End Try
         End Using
      End If
   End Function

   Private Shared Function GetDatabaseVersion(scConnection As SqlConnection) As Version
      ' The default Version is 0.0. It compares lower than any four-part assembly version, so a
      ' database without a readable version is always upgraded.
      Dim vVersion As New Version()

      ' Parse errors from a bad stored value and a missing Config table (error 208, a new empty
      ' database) give 0.0. Any other SqlException reaches the caller and that database is logged
      ' as failed.
      Try
         Const Query As String =
"SELECT [fldConfigValue]
FROM [Config]
WHERE [fldConfigKey] = 'OnlineOrderSyncVersion'"

         Using Command As New SqlCommand(Query, scConnection)
            Using reader = Command.ExecuteReader
               Try
                  ' Only the first matching row is read. If no row has the key, the result stays
                  ' 0.0.
                  If reader.Read = True Then
                     vVersion = Version.Parse(reader(0))
                  End If
               Finally
                  reader.Close()
               End Try
            End Using
         End Using

      Catch ex As SqlException When ex.Number = 208
      Catch ex As FormatException
      Catch ex As ArgumentException
      Catch ex As OverflowException
      End Try

      Return vVersion
   End Function

   ''' <summary>
   ''' This works as an update-then-insert upsert. The UPDATE affects zero rows when the key is
   ''' absent, for example in a database whose Config table was just created, and the INSERT then
   ''' adds it. Both statements run outside any transaction.
   ''' </summary>
   Private Shared Sub SetDatabaseVersion(scConnection As SqlConnection, vVersion As Version)
      Dim strSql As String = "UPDATE [Config]
SET [fldConfigValue] = @Value
WHERE [fldConfigKey] = 'OnlineOrderSyncVersion'"

      Dim intRowsAffected As Integer

      Using Command As New SqlCommand(strSql, scConnection)
         Command.Parameters.Add("@Value", SqlDbType.NVarChar).Value = vVersion.ToString
         intRowsAffected = Command.ExecuteNonQuery
      End Using

      If intRowsAffected = 0 Then
         strSql = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue])
VALUES ('OnlineOrderSyncVersion', @Value)"
         Using Command As New SqlCommand(strSql, scConnection)
            Command.Parameters.Add("@Value", SqlDbType.NVarChar).Value = vVersion.ToString
            Command.ExecuteNonQuery()
         End Using
      End If
   End Sub

#End Region

End Class
