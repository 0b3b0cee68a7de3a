Imports System.Data.SqlClient

Public Class clsSpotlessReportOrders
    Inherits clsTaskBase

    Public Sub New()
        MyBase.New("Spotless", "Report Orders")

        Dim lstTimes As New List(Of TimeSpan)
        For Each strTime In Settings.SpotlessOrdersReportTimes
            ' TimeSpan.Parse throws on a malformed setting, so one bad entry stops construction.
            lstTimes.Add(TimeSpan.Parse(strTime))
        Next

        SetSchedule(New clsSchedule(lstTimes.ToArray))
    End Sub

    Public Overrides Function GetSuppliers() As List(Of SupplierEntry)
        Return New List(Of SupplierEntry) From {
            New DummySupplier()
        }
    End Function

    Protected Overrides Function IsFeatureEnabled(seSupplier As SupplierEntry) As Boolean
        Return Settings.SpotlessOrdersReportEnable
    End Function

    Private Class DummySupplier
        Inherits SupplierEntry

        Public Sub New()
            Me.Name = "N/A"
        End Sub
    End Class

    Protected Overrides Async Function TaskProcAsync(seSupplier As SupplierEntry, blnIsManualRun As Boolean) As Task
        Await DoTaskASync()
    End Function

    Public Async Function DoTaskASync() As Task
        Using scConnection As New SqlConnection(Settings.SpotlessOrdersReportConnectionString)
            Await scConnection.OpenAsync

            Dim lstLogs = Await DbSmsSpotlessLog.LoadAllUnreportedAsync(scConnection, Nothing)

            Await ReportGenerator.SendReportSpotlessOrdersAsync(lstLogs)

            ' Flags are set only after the send returns, so a failed send leaves the logs
            ' unreported for the next run.
            lstLogs.ForEach(Sub(a) a.Reported = True)

            Await DbSmsSpotlessLog.SaveAsync(lstLogs, scConnection, Nothing)

            RemoveOldLogs(scConnection)
        End Using
    End Function

    Private Sub RemoveOldLogs(scConnection As SqlConnection)
        Dim strQuery As String
        strQuery = "DELETE FROM SpotlessLog WHERE Timestamp < @Timestamp"
        Using scCommand As New SqlCommand(strQuery, scConnection)
            ' Deletes regardless of the Reported flag; a run at noon on the 29th deletes rows
            ' stamped before noon on the 1st.
            scCommand.Parameters.Add("@Timestamp", SqlDbType.DateTime2).Value = Date.Now.AddDays(-28)
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

End Class
