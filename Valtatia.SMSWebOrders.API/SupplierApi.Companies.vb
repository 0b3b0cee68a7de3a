' Downloads supplier companies into a data source in batches and writes local deletions back to
' the server. Loading checks the session and gets a total count first. It then keeps requesting
' batches from a moving offset until a batch comes back empty, reporting progress after each one.
' Saving checks the session, then removes deleted companies before changed ones are saved.
Partial Public Class SupplierApi
    Implements IDisposable

    Public Delegate Sub OperationProgressEventHandler(sender As Object, e As OperationProgressEventArgs)


    Public Async Function LoadCompaniesAsync() As Task(Of SMSDataSource(Of Supplier_Company))
        Dim sdsCompanies As New SMSDataSource(Of Supplier_Company)
        Await CheckSessionAsync()
        ReportProgress("Getting company count")
        Dim allCount As Integer = Await GetAllCountCompaniesAsync()
        Dim loadedCount As Integer
        Dim start As Integer
        ReportProgress("Downloading companies", loadedCount, allCount)

        Do
            ' The second tuple item is the offset for the next request.
            Dim cr As (List(Of Supplier_Company), Integer) = Await GetAllLimitCompaniesAsync(BatchSizeCompanyDownload, start)

            start = cr.Item2
            For Each company In cr.Item1
                sdsCompanies.Add(company)
            Next


            loadedCount += cr.Item1.Count
            ' Math.Max stops the total from falling below the loaded count, so 120 loaded against
            ' a count of 100 reports 120 of 120.
            ReportProgress("Downloading companies", loadedCount, Math.Max(loadedCount, allCount))
            If cr.Item1.Count = 0 Then Exit Do
        Loop

        Return sdsCompanies
    End Function


    Public Async Function SaveCompaniesAsync(sdsCompanies As SMSDataSource(Of Supplier_Company)) As Task
        Await CheckSessionAsync()

        Await SaveDeletedCompaniesAsync(sdsCompanies)
        Await SaveChangedCompaniesAsync(sdsCompanies)
    End Function


    Private Async Function SaveDeletedCompaniesAsync(sdsCompanies As SMSDataSource(Of Supplier_Company)) As Task

        Dim lstSaved As New List(Of Supplier_Company)
        Dim cnt As Integer = 0


        If sdsCompanies.DeletedItems.Count > 0 Then
            For Each deletedCompany In sdsCompanies.DeletedItems
                ' Items still marked new are skipped, since there is nothing to remove for them.
                If Not deletedCompany.IsNew Then lstSaved.Add(deletedCompany)
            Next
            ReportProgress("Deleting companies", cnt, lstSaved.Count)


            For Each deletedCompany In lstSaved
                Await RemoveCompanyAsync(deletedCompany.CompanyID)
                cnt += 1
                ReportProgress("Deleting companies", cnt, lstSaved.Count)
            Next

            ' If any removal throws, this line is not reached and DeletedItems keeps every entry.
            sdsCompanies.DeletedItems.Clear()
        End If
    End Function

End Class
