' Handles supplier company deletion and product synchronisation against the "v2/supplier"
' endpoints, built on the GET, POST and DELETE helpers inherited from ApiBase. LoadProductsAsync
' pulls the full product catalogue in pages through ProductGetListAsync, using the highest product
' ID seen so far as a cursor, and returns the items marked as unchanged. SaveProductsAsync works
' the other way: it collects removed and changed items from the data source, then sends deletions
' before uploads in fixed-size batches. Both run SessionCheckAsync first and report progress
' through ReportProgress as each batch completes.
Partial Public Class SupplierApiV3
    Inherits ApiBase

    ''' <summary>
    ''' Sends all IDs in one POST body and discards the response bytes, so nothing is returned to
    ''' the caller.
    ''' </summary>
    Public Async Function CompanyDeleteListAsync(lstCompanyIDs As List(Of Integer)) As Task
        ' Create request
        Dim bytResponse As Byte() = Await Me.PerformPostAsync("v2/supplier/company/deletelist", lstCompanyIDs)

        Return
    End Function

    ''' <summary>
    ''' The ID is appended directly to the route, for example 42 gives "v2/supplier/company/42".
    ''' </summary>
    Public Async Function CompanyDeleteAsync(intCompanyID As Integer) As Task
        ' Create request
        Dim bytResponse As Byte() = Await Me.PerformDeleteAsync("v2/supplier/company/" & intCompanyID)

        Return
    End Function

    ''' <summary>
    ''' Pages through products with a cursor instead of page numbers, so the loop ends only when a
    ''' request returns an empty batch, not when the expected count is reached.
    ''' </summary>
    Public Async Function LoadProductsAsync(Optional blnIncludeImage As Boolean = False) As Task(Of SMSDataSource(Of Supplier_Product))
        Dim sdsResult As SMSDataSource(Of Supplier_Product)

        Dim lngProductCount As Integer
        Dim lngProductDownloaded As Integer
        ' Starts at 0 and is always passed, so the first request sends LastID=0.
        Dim lngLastProductID As Integer

        ' Initialize results
        sdsResult = New SMSDataSource(Of Supplier_Product)

        ' Check session
        Await SessionCheckAsync()

        ' Get product count
        ReportProgress("Getting product count")
        ' The count only drives progress display and does not bound the loop.
        lngProductCount = Await ProductGetCountAsync()

        ReportProgress("Downloading products", lngProductDownloaded, lngProductCount)

        Do
            Dim lstProducts As List(Of Supplier_Product)

            ' Get single batch of products
            lstProducts = Await ProductGetListAsync(blnIncludeImage, BatchSizeProductDownload, lngLastProductID)

            For Each objItem As Supplier_Product In lstProducts
                ' Mark item as clean, add to datasource
                objItem.IsNew = False
                objItem.IsDirty = False
                sdsResult.Add(objItem)

                ' Keeping the maximum ID makes the next request continue after the last item
                ' received, even if a batch arrives out of ID order.
                lngLastProductID = Math.Max(lngLastProductID, objItem.ProductID)

            Next

            lngProductDownloaded += lstProducts.Count()
            ' Using the larger of the two values keeps the progress total from falling below the
            ' downloaded count, for example 260 downloaded against a count of 250 shows 260 of
            ' 260.
            ReportProgress("Downloading products", lngProductDownloaded, Math.Max(lngProductDownloaded, lngProductCount))

            ' Check if finished (no results)
            If lstProducts.Count = 0 Then Exit Do

        Loop

        Return sdsResult
    End Function

    ''' <summary>
    ''' Deletions are sent before uploads, and each list is flushed whenever it reaches
    ''' BatchSizeProductUpload. For example, with a batch size of 100 and 250 deleted items, the
    ''' loop sends 100 and 100, and the final block sends the remaining 50.
    ''' </summary>
    Public Async Function SaveProductsAsync(sdsProducts As SMSDataSource(Of Supplier_Product)) As Task

        Dim lngItemCount As Integer
        Dim lngItemTotal As Integer
        Dim lstDeletedRecords As New List(Of Supplier_Product)
        Dim lstDirtyRecords As New List(Of Supplier_Product)
        Dim lstRecordsToDelete As New List(Of Integer)
        Dim lstRecordsToUpload As New List(Of Supplier_Product)

        ' Check session
        Await SessionCheckAsync()

        ' Get batches of items to update
        For Each objItem As Supplier_Product In sdsProducts.DeletedItems
            ' Deleted items still flagged as new are skipped, so no delete request is sent for
            ' them.
            If objItem.IsNew = False Then
                lstDeletedRecords.Add(objItem)
            End If
        Next

        For Each objItem As Supplier_Product In sdsProducts
            ' Both new and edited items go through the same upload call.
            If objItem.IsNew = True Or objItem.IsDirty = True Then
                lstDirtyRecords.Add(objItem)
            End If
        Next

        ' Start deleting items
        If lstDeletedRecords.Count > 0 Then
            lngItemCount = 0
            ReportProgress("Deleting products", lngItemCount, lstDeletedRecords.Count)

            For Each objItem As Supplier_Product In lstDeletedRecords
                ' Get list of values to be deleted
                lstRecordsToDelete.Add(objItem.ProductID)

                ' Check if we have a full batch
                If lstRecordsToDelete.Count >= BatchSizeProductUpload Then
                    ' The same batch size setting governs deletes and uploads.
                    Await ProductDeleteListAsync(lstRecordsToDelete)
                    lngItemCount += lstRecordsToDelete.Count
                    lstRecordsToDelete.Clear()
                    ReportProgress("Deleting products", lngItemCount, lstDeletedRecords.Count)
                End If
            Next

            ' Clean up the last batch
            If lstRecordsToDelete.Count > 0 Then
                Await ProductDeleteListAsync(lstRecordsToDelete)
                lngItemCount += lstRecordsToDelete.Count
                lstRecordsToDelete.Clear()
                ReportProgress("Deleting products", lngItemCount, lstDeletedRecords.Count)
            End If

            ' Clear the deleted items collection
            sdsProducts.DeletedItems.Clear()
        End If

        ' Start uploading dirty items
        If lstDirtyRecords.Count > 0 Then
            lngItemCount = 0
            ReportProgress("Uploading products", lngItemCount, lstDirtyRecords.Count)

            For Each objItem As Supplier_Product In lstDirtyRecords
                ' Get list of values to be uploaded
                lstRecordsToUpload.Add(objItem)

                ' Check if we have a full batch
                If lstRecordsToUpload.Count >= BatchSizeProductUpload Then
                    Await ProductUploadListAsync(lstRecordsToUpload)
                    lngItemCount += lstRecordsToUpload.Count
                    lstRecordsToUpload.Clear()
                    ReportProgress("Uploading products", lngItemCount, lstDirtyRecords.Count)
                End If
            Next

            ' Clean up the last batch
            If lstRecordsToUpload.Count > 0 Then
                Await ProductUploadListAsync(lstRecordsToUpload)
                lngItemCount += lstRecordsToUpload.Count
                lstRecordsToUpload.Clear()
                ReportProgress("Uploading products", lngItemCount, lstDirtyRecords.Count)
            End If
        End If

        Return
    End Function

    Public Async Function ProductGetCountAsync() As Task(Of Integer)
        Dim strResponse As Integer = Await Me.PerformGetAsync(Of Integer)("v2/supplier/product/count")
        Return strResponse
    End Function

    ''' <summary>
    ''' Limit and LastID are added to the query only when they have values. IncludeImage is always
    ''' sent.
    ''' </summary>
    Public Async Function ProductGetListAsync(blnIncludeImage As Boolean, Optional intLimit As Integer? = Nothing, Optional intLastID As Integer? = Nothing) As Task(Of List(Of Supplier_Product))
        Dim lstParams As New List(Of Param)
        lstParams.Add(New Param("IncludeImage", blnIncludeImage))
        If intLimit IsNot Nothing Then
            lstParams.Add(New Param("Limit", intLimit.Value))
        End If
        If intLastID IsNot Nothing Then
            lstParams.Add(New Param("LastID", intLastID.Value))
        End If
        Dim lstResponse As List(Of Supplier_Product) = Await Me.PerformGetAsync(Of List(Of Supplier_Product))("v2/supplier/product", lstParams.ToArray)
        Return lstResponse
    End Function

End Class
