' Downloads and saves supplier companies through the v2/supplier/company endpoints of the web API,
' as part of the SupplierApiV3 class. LoadCompaniesAsync pages through the server list by sending
' a limit and the highest company ID seen so far, marks each company as clean and collects them in
' an SMSDataSource. SaveCompaniesAsync reads that data source's deleted items and change flags,
' deletes by ID in batches first and then posts new or changed companies in batches, reporting
' progress after each batch. The smaller Company methods each wrap one GET or POST through
' PerformGetAsync or PerformPostAsync.
Imports Newtonsoft.Json

Partial Public Class SupplierApiV3
    Inherits ApiBase

#Region " v2/supplier/company "

    Public Async Function LoadCompaniesAsync() As Task(Of SMSDataSource(Of Supplier_Company))

        Dim sdsCompanies As New SMSDataSource(Of Supplier_Company)

        SessionCheck()
        ReportProgress("Getting company count", -1, -1)
        Dim intCurrentCount As Integer = 0
        ' The count only feeds the progress reports; the loop below does not stop on it.
        Dim intTotalCount As Integer = Await CompanyGetCountAsync()
        Dim intLastID As Integer = 0
        Dim lstCompanies As List(Of Supplier_Company)

        ReportProgress("Downloading companies", intCurrentCount, intTotalCount)
        ' Keyset paging ends only on an empty page, so one extra request always follows the last
        ' full one: 250 companies with a batch size of 100 give pages of 100, 100, 50 and 0, which
        ' is four requests.
        Do
            lstCompanies = Await CompanyGetListAsync(BatchSizeCompanyDownload, intLastID)
            For Each scCompany In lstCompanies
                ' Clearing both flags keeps freshly downloaded companies out of the next
                ' SaveCompaniesAsync upload.
                scCompany.IsNew = False
                scCompany.IsDirty = False
                sdsCompanies.Add(scCompany)
                ' Taking the maximum means the next page starts after the highest ID, whatever the
                ' order within this page.
                intLastID = Math.Max(intLastID, scCompany.CompanyID)
            Next
            intCurrentCount += lstCompanies.Count
            ' Keeps the reported total from falling below the running count when more companies
            ' arrive than the earlier count said.
            ReportProgress("Downloading companies", intCurrentCount, Math.Max(intCurrentCount, intTotalCount))
        Loop While lstCompanies.Count <> 0

        Return sdsCompanies

    End Function 'LoadCompaniesAsync

    Public Async Function SaveCompaniesAsync(sdsCompanies As SMSDataSource(Of Supplier_Company)) As Task

        Dim lstForDelete As New List(Of Supplier_Company)
        Dim lstForUpload As New List(Of Supplier_Company)
        Dim lstChunk As New List(Of Integer)
        Dim lstUploadChunk As New List(Of Supplier_Company)

        Await SessionCheckAsync()

        ' Delete      

        For Each scCompany As Supplier_Company In sdsCompanies.DeletedItems
            ' A deleted company that was never saved has no server row, so it needs no delete
            ' call.
            If Not scCompany.IsNew Then lstForDelete.Add(scCompany)
        Next
        For Each scCompany As Supplier_Company In sdsCompanies
            If scCompany.IsNew Or scCompany.IsDirty Then
                lstForUpload.Add(scCompany)
            End If
        Next

        If lstForDelete.Count > 0 Then

            Dim intCounter As Integer = 0
            ReportProgress("Deleting companies", intCounter, lstForDelete.Count)

            For Each scCompany As Supplier_Company In lstForDelete
                lstChunk.Add(scCompany.CompanyID)
                ' Deletes reuse the upload batch size: 250 IDs with a batch of 100 give two calls
                ' here and one call for the last 50 after the loop.
                If lstChunk.Count >= BatchSizeCompanyUpload Then
                    Await CompanyDeleteListAsync(lstChunk)
                    intCounter += lstChunk.Count
                    lstChunk.Clear()
                    ReportProgress("Deleting companies", intCounter, lstForDelete.Count)
                End If
            Next
            If lstChunk.Count > 0 Then
                Await CompanyDeleteListAsync(lstChunk)
                intCounter += lstChunk.Count
                lstChunk.Clear()
                ReportProgress("Deleting companies", intCounter, lstForDelete.Count)
            End If

            ' Reached only when every delete batch has finished without throwing, so a failed
            ' batch leaves the deleted items in place.
            sdsCompanies.DeletedItems.Clear()

        End If

        ' Upload

        If lstForUpload.Count > 0 Then

            Dim intCounter As Integer = 0
            ReportProgress("Uploading companies", intCounter, lstForUpload.Count)

            For Each scCompany As Supplier_Company In lstForUpload
                lstUploadChunk.Add(scCompany)
                If lstUploadChunk.Count >= BatchSizeCompanyUpload Then
                    Await CompanyUploadListAsync(lstUploadChunk)
                    intCounter += lstUploadChunk.Count
                    lstUploadChunk.Clear()
                    ReportProgress("Uploading companies", intCounter, lstForUpload.Count)
                End If
            Next
            If lstUploadChunk.Count > 0 Then
                Await CompanyUploadListAsync(lstUploadChunk)
                intCounter += lstUploadChunk.Count
                lstUploadChunk.Clear()
                ReportProgress("Uploading companies", intCounter, lstForUpload.Count)
            End If

        End If

        Return

    End Function 'SaveCompaniesAsync

    Public Async Function CompanyGetCountAsync() As Task(Of Integer)
        Dim atsKey As String = "v2/supplier/company/count"
        Dim intCount As Integer = Await PerformGetAsync(Of Integer)(atsKey)
        Return intCount
    End Function

    ''' <summary>
    ''' When an argument is Nothing, its parameter is left out of the request entirely.
    ''' </summary>
    Public Async Function CompanyGetListAsync(Optional intLimit As Integer? = Nothing, Optional intLastID As Integer? = Nothing) As Task(Of List(Of Supplier_Company))
        Dim atsKey As String = "v2/supplier/company"
        Dim lstParams As New List(Of Param)
        If intLimit IsNot Nothing Then
            lstParams.Add(New Param("Limit", intLimit.Value))
        End If
        If intLastID IsNot Nothing Then
            lstParams.Add(New Param("LastID", intLastID.Value))
        End If
        Dim lstCompanies As List(Of Supplier_Company) = Await PerformGetAsync(Of List(Of Supplier_Company))(atsKey, lstParams.ToArray)
        Return lstCompanies
    End Function

    Public Async Function CompanyGetAsync(intCompanyID As Integer) As Task(Of Supplier_Company)
        ' Fetches one company by appending its ID to the path.
        Dim atsKey As String = "v2/supplier/company/" & intCompanyID
        Dim scCompany As Supplier_Company = Await PerformGetAsync(Of Supplier_Company)(atsKey)
        Return scCompany
    End Function

    ''' <summary>
    ''' The whole list goes as one POST body to the collection path.
    ''' </summary>
    Public Async Function CompanyUploadListAsync(lstCompanies As List(Of Supplier_Company)) As Task
        Const sTaskKey As String = "v2/supplier/company"
        Await PerformPostAsync(sTaskKey, lstCompanies)
    End Function

    Public Async Function CompanyUploadAsync(scCompany As Supplier_Company) As Task
        ' A single company is posted to a path that ends in its own ID.
        Dim sTaskKey As String = "v2/supplier/company/" & scCompany.CompanyID
        Await PerformPostAsync(sTaskKey, scCompany)
    End Function

#End Region


End Class 'SupplierApiV3
