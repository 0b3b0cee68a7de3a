' Syncs a supplier's order templates with the server and fetches them back.
' SaveOrderTemplatesAsync first checks the session. It then collects deleted templates that are
' not new, plus new or dirty ones. Deletions are sent by ID in batches of
' BatchSizeOrderTemplateUpload before the uploads are sent in batches of the same size, with
' progress reported before the first batch and after each one. OrderTemplateGetListAsync reads the
' whole list with a GET.
Imports Newtonsoft.Json

Partial Public Class SupplierApiV3
    Inherits ApiBase

    ''' <summary>
    ''' Save / upload order templates to server
    ''' </summary>
    Public Async Function SaveOrderTemplatesAsync(sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate)) As Task

        Dim lstOrderTemplatesForDeletion As New List(Of Supplier_OrderTemplate)
        Dim lstOrderTemplatesForUpload As New List(Of Supplier_OrderTemplate)
        Dim lstOrderTemplateIDs As New List(Of Integer)
        Dim lstOrderTemplatesForBatchUpload As New List(Of Supplier_OrderTemplate)
        Dim intItemsProcessed As Integer

        ' Runs before anything is collected or sent.
        Await SessionCheckAsync()

        For Each otDeleted In sdsOrderTemplates.DeletedItems
            ' Deleted templates still marked IsNew were never saved, so they have no server ID to
            ' delete and are skipped.
            If otDeleted.IsNew = False Then lstOrderTemplatesForDeletion.Add(otDeleted)
        Next

        For Each ot In sdsOrderTemplates
            ' Or evaluates both flags, and either one queues the template for upload.
            If ot.IsNew Or ot.IsDirty Then lstOrderTemplatesForUpload.Add(ot)
        Next

        'Delete order templates
        If lstOrderTemplatesForDeletion.Count > 0 Then

            intItemsProcessed = 0

            ReportProgress("Deleting order templates", intItemsProcessed, lstOrderTemplatesForDeletion.Count)

            For Each ot In lstOrderTemplatesForDeletion
                lstOrderTemplateIDs.Add(ot.OrderTemplateID)

                ' Deletes reuse the upload batch size. With a batch size of 50, 120 deletions are
                ' sent as 50, then 50, then the remaining 20 after the loop.
                If lstOrderTemplateIDs.Count >= BatchSizeOrderTemplateUpload Then

                    Await OrderTemplateDeleteListAsync(lstOrderTemplateIDs)

                    intItemsProcessed += lstOrderTemplateIDs.Count

                    lstOrderTemplateIDs.Clear()

                    ReportProgress("Deleting order templates", intItemsProcessed, lstOrderTemplatesForDeletion.Count)

                End If

            Next

            ' Sends the partial last batch. This is skipped when the count divided evenly into
            ' full batches.
            If lstOrderTemplateIDs.Count > 0 Then

                Await OrderTemplateDeleteListAsync(lstOrderTemplateIDs)

                intItemsProcessed += lstOrderTemplateIDs.Count

                lstOrderTemplateIDs.Clear()

                ReportProgress("Deleting order templates", intItemsProcessed, lstOrderTemplatesForDeletion.Count)

            End If

            ' Cleared only after every delete batch has returned. If one batch throws, the list is
            ' kept, and a later save sends all of those IDs again, including ones already sent.
            sdsOrderTemplates.DeletedItems.Clear()

        End If

        'Upload order templates
        If lstOrderTemplatesForUpload.Count > 0 Then

            intItemsProcessed = 0

            ReportProgress("Uploading order templates", intItemsProcessed, lstOrderTemplatesForUpload.Count)

            For Each ot In lstOrderTemplatesForUpload
                lstOrderTemplatesForBatchUpload.Add(ot)

                If lstOrderTemplatesForBatchUpload.Count >= BatchSizeOrderTemplateUpload Then

                    ' The same batch list is cleared only after the await returns, then refilled
                    ' for the next batch.
                    Await OrderTemplateUploadListAsync(lstOrderTemplatesForBatchUpload)

                    intItemsProcessed += lstOrderTemplatesForBatchUpload.Count

                    lstOrderTemplatesForBatchUpload.Clear()

                    ReportProgress("Uploading order templates", intItemsProcessed, lstOrderTemplatesForUpload.Count)

                End If

            Next

            ' Sends the remaining partial batch, for example the last 7 of 57 when the batch size
            ' is 25.
            If lstOrderTemplatesForBatchUpload.Count > 0 Then

                Await OrderTemplateUploadListAsync(lstOrderTemplatesForBatchUpload)

                intItemsProcessed += lstOrderTemplatesForBatchUpload.Count

                lstOrderTemplatesForBatchUpload.Clear()

                ReportProgress("Uploading order templates", intItemsProcessed, lstOrderTemplatesForUpload.Count)

            End If

        End If

    End Function

    Public Async Function OrderTemplateGetListAsync() As Task(Of List(Of Supplier_OrderTemplate))

        ' The type argument sets what PerformGetAsync returns, here a list of templates.
        Return Await PerformGetAsync(Of List(Of Supplier_OrderTemplate))("v3/supplier/ordertemplates")

    End Function

End Class
