' Sends local product changes to the supplier web service and reads products back from it. The two
' save methods collect deleted or new/dirty products from an SMSDataSource and split them into
' batches of BatchSizeProductUpload. Each batch goes through ProcessAsync with the session key,
' and ReportProgress is called before the first batch and after each batch. Each successful call
' stamps m_dtLastRequestUtc. Uploads and downloads clear IsNew and IsDirty, so a later save skips
' those products.
Imports System.Drawing
Imports Newtonsoft.Json

Partial Public Class SupplierApi
    Implements IDisposable

#Region "Upload data to server"

    Private Async Function SaveDeletedProductsAsync(sdsProducts As SMSDataSource(Of Supplier_Product)) As Task
        Dim lstDelete As List(Of Supplier_Product)
        Dim intProgressCurrent As Integer

        Dim listProductIds As List(Of Integer)
        listProductIds = New List(Of Integer)
        If sdsProducts.DeletedItems.Count > 0 Then

            lstDelete = New List(Of Supplier_Product)

            ' Deleted products still marked IsNew never reached the server, so they are dropped
            ' here instead of being sent for removal.
            For Each prod As Supplier_Product In sdsProducts.DeletedItems
                If prod.IsNew = False Then lstDelete.Add(prod)
            Next prod


            ReportProgress("Deleting products", intProgressCurrent, lstDelete.Count)


            For Each prod As Supplier_Product In lstDelete
                listProductIds.Add(prod.ProductID)
                ' With a batch size of 50 and 120 IDs, this sends two batches of 50 inside the
                ' loop. The remaining 20 are sent by the block after the loop.
                If listProductIds.Count >= BatchSizeProductUpload Then
                    Await RemoveListProductAsync(listProductIds)
                    intProgressCurrent = intProgressCurrent + listProductIds.Count
                    listProductIds.Clear()
                    ReportProgress("Deleting products", intProgressCurrent, lstDelete.Count)
                End If
            Next prod

            If listProductIds.Count > 0 Then
                Await RemoveListProductAsync(listProductIds)
                intProgressCurrent = intProgressCurrent + listProductIds.Count
                listProductIds.Clear()
                ReportProgress("Deleting products", intProgressCurrent, lstDelete.Count)
            End If

            ' DeletedItems is cleared only after every batch call has returned. If a call throws,
            ' the deletions stay queued for the next save.
            sdsProducts.DeletedItems.Clear()
        End If
    End Function

    Private Async Function SaveChangedProductsAsync(sdsProducts As SMSDataSource(Of Supplier_Product)) As Task
        Dim lstDirty As List(Of Supplier_Product)
        Dim intProgressCurrent As Integer

        lstDirty = New List(Of Supplier_Product)
        Dim listProducts As List(Of Supplier_Product)
        listProducts = New List(Of Supplier_Product)

        For Each prod As Supplier_Product In sdsProducts
            ' New and edited products are both sent through the same putall endpoint.
            If prod.IsNew = True Or prod.IsDirty = True Then lstDirty.Add(prod)
        Next

        If lstDirty.Count > 0 Then
            ReportProgress("Uploading products", intProgressCurrent, lstDirty.Count)

            For Each prod As Supplier_Product In lstDirty
                listProducts.Add(prod)
                If listProducts.Count >= BatchSizeProductUpload Then
                    Await PutAllProductsAsync(listProducts)
                    intProgressCurrent = intProgressCurrent + listProducts.Count
                    ' The same list object was handed to the request as its Products. It is
                    ' cleared only after the awaited call has finished, and the next batch then
                    ' refills it.
                    listProducts.Clear()
                    ReportProgress("Uploading products", intProgressCurrent, lstDirty.Count)
                End If
            Next

            If listProducts.Count > 0 Then
                Await PutAllProductsAsync(listProducts)
                intProgressCurrent = intProgressCurrent + listProducts.Count
                listProducts.Clear()
                ReportProgress("Uploading products", intProgressCurrent, lstDirty.Count)
            End If
        End If
    End Function

#End Region

#Region "Web service calls to set / put data"

    Private Async Function PutAllProductsAsync(lstProducts As List(Of Supplier_Product)) As Task
        Dim request As SupplierProductPutAllRequest
        request = New SupplierProductPutAllRequest
        request.SessionKey = m_strSessionKey
        request.Products = lstProducts
        Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "supplier/product/putall", request)
        ' The flags are reset only after ProcessAsync returns. If the call throws, the batch stays
        ' new/dirty and is picked up again by the next SaveChangedProductsAsync.
        m_dtLastRequestUtc = Date.UtcNow
        For Each prod As Supplier_Product In lstProducts
            prod.IsDirty = False
            prod.IsNew = False
        Next
    End Function

    ''' <summary>
    ''' Returns the Count field of the server's response to the getallcount request.
    ''' </summary>
    Private Async Function GetAllCountProductsAsync() As Task(Of Integer)
        Dim request As SupplierProductGetAllCountRequest
        request = New SupplierProductGetAllCountRequest
        request.SessionKey = m_strSessionKey
        Dim response As SupplierProductGetAllCountResponse
        response = Await ProcessAsync(Of SupplierProductGetAllCountResponse)(m_strBaseUri, "supplier/product/getallcount", request)
        m_dtLastRequestUtc = Date.UtcNow
        Return response.Count
    End Function

    ''' <summary>
    ''' Fetches one page of at most intLimitCount products after intLastID. The response's LastID is
    ''' returned with the page, so the caller can pass it back as intLastID for the next page.
    ''' </summary>
    Private Async Function GetAllLimitProductsAsync(intLimitCount As Integer, blnIncludeImage As Boolean, intLastID As Integer) As Task(Of ValueTuple(Of List(Of Supplier_Product), Integer))
        Dim request As SupplierProductGetAllLimitRequest
        request = New SupplierProductGetAllLimitRequest
        request.SessionKey = m_strSessionKey
        request.LimitCount = intLimitCount
        request.LastID = intLastID
        request.IncludeImage = blnIncludeImage
        Dim response As SupplierProductGetAllLimitResponse
        response = Await ProcessAsync(Of SupplierProductGetAllLimitResponse)(m_strBaseUri, "supplier/product/getalllimit", request)
        m_dtLastRequestUtc = Date.UtcNow
        ' Products just read from the server are marked clean, so they are not uploaded again
        ' unless they are edited.
        For Each prod As Supplier_Product In response.Products
            prod.IsNew = False
            prod.IsDirty = False
        Next

        Return New ValueTuple(Of List(Of Supplier_Product), Integer)(response.Products, response.LastID)
    End Function

    Private Async Function RemoveListProductAsync(lstProductIDs As List(Of Integer)) As Task
        Dim request As SupplierProductRemoveListRequest
        request = New SupplierProductRemoveListRequest
        request.SessionKey = m_strSessionKey
        request.ProductIDs = lstProductIDs


        ' The response is not inspected here beyond what ProcessAsync itself does. Success is only
        ' recorded in the request timestamp.
        Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "supplier/product/removelist", request)
        m_dtLastRequestUtc = Date.UtcNow
    End Function

#End Region

End Class
