' Wraps supplier REST endpoints for company groups and company product notes: counting, listing,
' uploading and deleting through the shared GET, POST and DELETE helpers. SaveCompanyGroupsAsync
' splits a data source into deleted and new-or-changed items, sends deletions first and then
' uploads, both in batches of BatchSizeCompanyGroupUpload with progress reported after each batch.
' LoadCompanyProductNotesAsync asks for the count before downloading every note, and the count is
' used only for progress reporting. SessionCheck runs before the save and load work.
Imports Newtonsoft.Json

Partial Public Class SupplierApiV3
    Inherits ApiBase

#Region "Company Group"

    Public Async Function CompanyGroupGetCountAsync() As Task(Of Integer)

        Return Await PerformGetAsync(Of Integer)("v3/supplier/companygroup/count")

    End Function

    Public Async Function CompanyGroupUploadListAsync(lstCompanyGroup As List(Of Supplier_CompanyGroup)) As Task

        Await PerformPostAsync("v3/supplier/companygroup", lstCompanyGroup)

    End Function

    ''' <summary>
    ''' Each paging parameter is added to the query only when it has a value, so calling with
    ''' neither sends no parameters.
    ''' </summary>
    Public Async Function CompanyGroupGetListAsync(Optional intLimit As Integer? = Nothing, Optional intLastID As Integer? = Nothing) As Task(Of List(Of Supplier_CompanyGroup))

        Dim lstParams As New List(Of Param)
        If intLimit.HasValue Then lstParams.Add(New Param("Limit", intLimit.Value))
        If intLastID.HasValue Then lstParams.Add(New Param("LastID", intLastID.Value))

        Return Await PerformGetAsync(Of List(Of Supplier_CompanyGroup))("v3/supplier/companygroup/companygroups", lstParams.ToArray)

    End Function

    ''' <summary>
    ''' The data source's deletion list is emptied only after every delete batch completes; if a
    ''' call throws, the pending deletions stay for a retry.
    ''' </summary>
    Public Async Function SaveCompanyGroupsAsync(sdsCompanies As SMSDataSource(Of Supplier_CompanyGroup)) As Task

        Dim lstDeleteDTO As New List(Of Supplier_CompanyGroup)
        Dim lstUpload As New List(Of Supplier_CompanyGroup)
        Dim lstDeleteIDs As New List(Of Integer)
        Dim lstUploadDTO As New List(Of Supplier_CompanyGroup)
        SessionCheck()
        ' Items deleted before they were ever uploaded have no server record, so they are skipped.
        For Each dto In sdsCompanies.DeletedItems
            'dont delete new items that were never uploaded
            If Not dto.IsNew Then lstDeleteDTO.Add(dto)
        Next
        For Each dto In sdsCompanies
            If dto.IsNew Or dto.IsDirty Then lstUpload.Add(dto)
        Next

        If lstDeleteDTO.Count > 0 Then
            Dim intProgress As Integer = 0
            ReportProgress("Deleting company groups", intProgress, lstDeleteDTO.Count)
            For Each dto In lstDeleteDTO
                ' Non-new items are expected to carry an ID; an empty nullable ID would throw
                ' here.
                lstDeleteIDs.Add(dto.CompanyGroupID.Value)
                ' With a batch size of 100 and 250 deletions, the loop sends two full batches
                ' (progress 100, then 200), and the remaining 50 go in the final flush below,
                ' giving 250 of 250.
                If lstDeleteIDs.Count >= BatchSizeCompanyGroupUpload Then
                    Await CompanyGroupDeleteListAsync(lstDeleteIDs)
                    intProgress += lstDeleteIDs.Count
                    lstDeleteIDs.Clear()
                    ReportProgress("Deleting company groups", intProgress, lstDeleteDTO.Count)
                End If
            Next
            ' Sends the partial batch left over when the total isn't a multiple of the batch size.
            If lstDeleteIDs.Count > 0 Then
                Await CompanyGroupDeleteListAsync(lstDeleteIDs)
                intProgress += lstDeleteIDs.Count
                lstDeleteIDs.Clear()
                ReportProgress("Deleting company groups", intProgress, lstDeleteDTO.Count)
            End If
            sdsCompanies.DeletedItems.Clear()
        End If

        If lstUpload.Count > 0 Then
            Dim intProgress As Integer = 0
            ReportProgress("Uploading company groups", intProgress, lstUpload.Count)
            For Each dto In lstUpload
                lstUploadDTO.Add(dto)
                ' Uploads follow the same batching and remainder pattern as the deletions above.
                If lstUploadDTO.Count >= BatchSizeCompanyGroupUpload Then
                    Await CompanyGroupUploadListAsync(lstUploadDTO)
                    intProgress += lstUploadDTO.Count
                    lstUploadDTO.Clear()
                    ReportProgress("Uploading company groups", intProgress, lstUpload.Count)
                End If
            Next
            If lstUploadDTO.Count > 0 Then
                Await CompanyGroupUploadListAsync(lstUploadDTO)
                intProgress += lstUploadDTO.Count
                lstUploadDTO.Clear()
                ReportProgress("Uploading company groups", intProgress, lstUpload.Count)
            End If
        End If

    End Function

#End Region

#Region "Company Product Notes"

    Public Async Function LoadCompanyProductNotesAsync() As Task(Of SMSDataSource(Of Supplier_CompanyProductNote))

        Dim sdsNotes As New SMSDataSource(Of Supplier_CompanyProductNote)
        Dim intProgress As Integer
        Dim intTotalToDownload As Integer
        SessionCheck()

        ReportProgress("Getting company product notes count", -1, -1)
        intTotalToDownload = Await CompanyProductNotesGetCountAsync()
        ReportProgress("Downloading  product notes", intProgress, intTotalToDownload)

        ' Both arguments are Nothing, so all notes come back in one request with no limit or
        ' last-ID paging.
        Dim lstNotes = Await CompanyProductNotesGetListAsync(Nothing, Nothing)
        For Each note In lstNotes
            ' Downloaded notes are flagged as neither new nor dirty, so they match the server and
            ' don't count as pending changes.
            note.IsNew = False
            note.IsDirty = False
            sdsNotes.Add(note)
            intProgress += 1
        Next

        ' Math.Max keeps the reported total from falling below what was received; for example, a
        ' count of 40 with 42 notes returned reports 42 of 42.
        ReportProgress("Downloading company product notes", intProgress, Math.Max(intProgress, intTotalToDownload))

        Return sdsNotes
    End Function

    Public Async Function CompanyProductNotesDeleteAsync(guidCompanyProductNoteID As Guid) As Task
        ' Deletes one note by putting its Guid in the URL path.
        Await PerformDeleteAsync(String.Format("v3/supplier/companyproductnote/{0}", guidCompanyProductNoteID))
    End Function
    Public Async Function CompanyProductNotesDeleteListAsync(lstCompanyProductNoteIDs As List(Of Guid)) As Task
        ' Bulk deletion posts the list of Guids in the request body instead.
        Await PerformPostAsync("v3/supplier/companyproductnote/deletelist", lstCompanyProductNoteIDs)
    End Function

#End Region

End Class
