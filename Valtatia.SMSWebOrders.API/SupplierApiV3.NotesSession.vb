' Wraps the supplier API's company product note endpoints and session authentication, built on the
' base class's GET, POST and DELETE helpers. SaveCompanyProductNotesAsync checks the session, then
' splits a data source into rows to delete and rows to upload. It sends the deletions in batches,
' then the uploads in batches, reporting progress after each batch. SessionOpenAsync stores the
' SessionKey returned for the credentials, and SessionCloseAsync clears it after the server call.
Partial Public Class SupplierApiV3
    Inherits ApiBase


#Region "Company product notes"

    Public Async Function CompanyProductNotesGetCountAsync() As Task(Of Integer)
        Return Await PerformGetAsync(Of Integer)("v3/supplier/companyproductnote/count")
    End Function
    Public Async Function CompanyProductNotesUploadListAsync(lstCompanyProductNote As List(Of Supplier_CompanyProductNote)) As Task
        Await PerformPostAsync("v3/supplier/companyproductnote", lstCompanyProductNote)
    End Function
    ''' <summary>
    ''' Only the values supplied become query parameters, so with both arguments Nothing the request
    ''' carries none.
    ''' </summary>
    Public Async Function CompanyProductNotesGetListAsync(Optional intLimit As Integer? = Nothing, Optional intLastID As Integer? = Nothing) As Task(Of List(Of Supplier_CompanyProductNote))
        Dim lstParameters As New List(Of Param)
        If (intLimit IsNot Nothing) Then lstParameters.Add(New Param("Limit", intLimit.Value))
        If (intLastID IsNot Nothing) Then lstParameters.Add(New Param("LastID", intLastID.Value))
        Return Await PerformGetAsync(Of List(Of Supplier_CompanyProductNote))("v3/supplier/companyproductnote/companyproductnotes", lstParameters.ToArray)
    End Function

    Public Async Function SaveCompanyProductNotesAsync(sdsCompanies As SMSDataSource(Of Supplier_CompanyProductNote)) As Task
        Dim lstDeleted As New List(Of Supplier_CompanyProductNote)
        Dim lstDirty As New List(Of Supplier_CompanyProductNote)
        Dim lstID As New List(Of System.Guid)
        Dim lstUpload As New List(Of Supplier_CompanyProductNote)

        ' Prepare the action lists
        SessionCheck()
        ' Deleted rows that are still new were never stored on the server, so they are dropped
        ' rather than sent for deletion.
        For Each itemCompanyProductNote In sdsCompanies.DeletedItems
            If Not itemCompanyProductNote.IsNew Then
                lstDeleted.Add(itemCompanyProductNote)
            End If
        Next
        For Each itemCompanyProductNote In sdsCompanies
            ' New rows and edited existing rows both go through the same upload endpoint.
            If (itemCompanyProductNote.IsNew Or itemCompanyProductNote.IsDirty) Then
                lstDirty.Add(itemCompanyProductNote)
            End If
        Next

        ' Delete the ones that were marked for deletion
        If (lstDeleted.Count > 0) Then
            Dim fltProgressCurrent As Integer = 0
            ReportProgress("Deleting company groups", fltProgressCurrent, lstDeleted.Count)

            ' IDs collect until a full batch is reached, which is then sent and cleared. If the
            ' batch size were 100, then 250 deletions would give calls of 100 and 100 here, and
            ' the final 50 in the block after the loop.
            For Each itemCompanyProductNote In lstDeleted
                lstID.Add(itemCompanyProductNote.CompanyProductNoteID)

                If (lstID.Count >= BatchSizeCompanyGroupUpload) Then
                    Await CompanyProductNotesDeleteListAsync(lstID)
                    fltProgressCurrent += lstID.Count
                    lstID.Clear()
                    ReportProgress("Deleting company groups", fltProgressCurrent, lstDeleted.Count)
                End If
            Next

            ' This sends the remainder smaller than a batch, which is the only delete call when
            ' there are fewer rows than the batch size.
            If (lstID.Count > 0) Then
                Await CompanyProductNotesDeleteListAsync(lstID)
                fltProgressCurrent += lstID.Count
                lstID.Clear()
                ReportProgress("Deleting company groups", fltProgressCurrent, lstDeleted.Count)
            End If

            ' This is reached only if every delete call returned without throwing, so after a
            ' failure DeletedItems still holds all rows, including ones already deleted.
            sdsCompanies.DeletedItems.Clear()
        End If

        ' Upload the new and changed rows
        If (lstDirty.Count > 0) Then
            Dim fltProgressCurrent As Integer = 0
            ReportProgress("Uploading company groups", fltProgressCurrent, lstDirty.Count)

            ' Uploads batch the same way as deletes, but use BatchSizeCompanyUpload as their
            ' limit.
            For Each itemCompanyProductNote In lstDirty
                lstUpload.Add(itemCompanyProductNote)

                If (lstUpload.Count >= BatchSizeCompanyUpload) Then
                    Await CompanyProductNotesUploadListAsync(lstUpload)
                    fltProgressCurrent += lstUpload.Count
                    lstUpload.Clear()
                    ReportProgress("Uploading company groups", fltProgressCurrent, lstDirty.Count)
                End If
            Next

            ' This sends the final partial batch.
            If (lstUpload.Count > 0) Then
                Await CompanyProductNotesUploadListAsync(lstUpload)
                fltProgressCurrent += lstUpload.Count
                lstUpload.Clear()
                ReportProgress("Uploading company groups", fltProgressCurrent, lstDirty.Count)
            End If
        End If
    End Function

#End Region

#Region "Authentication"

    Public Async Function SessionOpenAsync(strApiKey As String, strApiPassword As String) As Task
        ReportProgress("Opening API")
        ' The returned string becomes SessionKey, replacing any earlier value.
        SessionKey = Await PerformPostAsync(Of String)("v2/supplier/auth", New Supplier_Auth(strApiKey, strApiPassword))
    End Function
    Public Async Function SessionCheckAsync() As Task
        Await PerformGetAsync("v2/supplier/auth")
    End Function
    Public Async Function SessionCloseAsync() As Task
        ReportProgress("Closing API")
        Await PerformDeleteAsync("v2/supplier/auth")
        ' SessionKey is cleared only after the DELETE completes, so a failed call leaves it set.
        SessionKey = Nothing
    End Function

#End Region

End Class
