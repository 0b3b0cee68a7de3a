' Keeps supplier price lists and products in step with a remote API over one session. Deleted
' price lists are removed one by one, and new or changed ones are uploaded. Downloaded lists have
' their change flags cleared so they are not sent back. Products are downloaded in batches, each
' starting at an offset the server returns. Every request carries m_strSessionKey and sets
' m_dtLastRequestUtc after it completes, and progress is reported before and after each item or
' batch.
Imports Newtonsoft.Json

Partial Public Class SupplierApi

#Region "Price Lists"

    Private Async Function SaveDeletedPriceListsAsync(sdsPriceLists As SMSDataSource(Of Supplier_PriceList)) As Task
        ' add deleted price lists
        Dim colDeleted As New List(Of Supplier_PriceList)
        If sdsPriceLists.DeletedItems.Count > 0 Then
            For Each splPriceListDel As Supplier_PriceList In sdsPriceLists.DeletedItems
                ' Items still flagged IsNew were never stored on the server, so they get no remove
                ' request, but they are still dropped when the deleted list is cleared below.
                If splPriceListDel.IsNew = False Then colDeleted.Add(splPriceListDel)
            Next
            Dim intDeleted As Integer
            ReportProgress("Deleting price lists", intDeleted, colDeleted.Count)
            For Each splPriceListDel As Supplier_PriceList In colDeleted
                Await RemovePriceListAsync(splPriceListDel.PriceListID)
                ' report progress
                intDeleted += 1
                ReportProgress("Deleting price lists", intDeleted, colDeleted.Count)
            Next
            ' Cleared only after every remove call has finished without throwing; if one fails,
            ' all deleted items stay, including ones already removed, so calling again sends those
            ' removes a second time.
            sdsPriceLists.DeletedItems.Clear()
        End If
    End Function

    ' save changed price lists
    Private Async Function SaveChangedPriceListsAsync(sdsCompanies As SMSDataSource(Of Supplier_PriceList)) As Task
        Dim colChanged As New List(Of Supplier_PriceList)
        Dim intUploaded As Integer
        For Each splPriceList As Supplier_PriceList In sdsCompanies
            ' Or evaluates both flags, and either one being set queues the item for upload.
            If splPriceList.IsNew Or splPriceList.IsDirty Then colChanged.Add(splPriceList)
        Next
        If colChanged.Count > 0 Then
            ReportProgress("Uploading price lists", intUploaded, colChanged.Count)
            For Each splPriceList As Supplier_PriceList In colChanged
                Await PutPriceListAsync(splPriceList)
                ' report progress
                intUploaded += 1
                ReportProgress("Uploading price lists", intUploaded, colChanged.Count)
            Next
        End If
    End Function

    ' supplier pricelist/put
    Private Async Function PutPriceListAsync(splPriceList As Supplier_PriceList) As Task

        ' build request
        Dim request As New SupplierPriceListPutRequest

        request.SessionKey = m_strSessionKey
        request.PriceList = splPriceList

        Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "supplier/pricelist/put", request)

        m_dtLastRequestUtc = Date.UtcNow

        ' remove new and dirty flags
        splPriceList.IsDirty = False
        ' Flags are reset only after the put completes, so a failed upload leaves the item new or
        ' dirty and it is picked up by the next save.
        splPriceList.IsNew = False

    End Function

#End Region

#Region "Price Lists"

    Private Async Function GetAllPriceListsAsync() As Task(Of List(Of Supplier_PriceList))
        ' build request
        Dim request As New SupplierPriceListGetAllRequest

        request.SessionKey = m_strSessionKey

        Dim response As SupplierPriceListGetAllResponse = Await ProcessAsync(Of SupplierPriceListGetAllResponse)(m_strBaseUri, "supplier/pricelist/getall", request)

        m_dtLastRequestUtc = Date.UtcNow

        ' mark price lists
        For Each splPriceList As Supplier_PriceList In response.PriceLists
            ' Server copies start out clean so a later save does not upload them straight back.
            splPriceList.IsNew = False
            splPriceList.IsDirty = False
        Next

        Return response.PriceLists

    End Function


    ' supplier pricelist/remove
    Private Async Function RemovePriceListAsync(intPriceListID As Integer) As Task

        ' build request
        Dim request As New SupplierPriceListRemoveRequest

        request.SessionKey = m_strSessionKey
        request.PriceListID = intPriceListID

        Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "supplier/pricelist/remove", request)

        m_dtLastRequestUtc = Date.UtcNow

    End Function

#End Region

#Region "Products"

    ' load products
    Public Async Function LoadProductsAsync(Optional blnIncludeImage As Boolean = False) As Task(Of SMSDataSource(Of Supplier_Product))
        Dim sdsProducts As New SMSDataSource(Of Supplier_Product)
        ' login
        Await CheckSessionAsync()
        ' report progress
        ReportProgress("Getting product count", -1, -1)
        ' The count is used only as the progress total, not to decide when downloading stops.
        Dim intCount As Integer = Await GetAllCountProductsAsync()
        ' download
        Dim intReceived As Integer = 0, intOffset As Integer = 0
        Dim tplProducts As (List(Of Supplier_Product), Integer)
        ReportProgress("Downloading products", intReceived, intCount)
        ' The loop ends only when a batch comes back empty, so one more request always follows the
        ' last non-empty batch.
        Do
            tplProducts = Await GetAllLimitProductsAsync(BatchSizeProductDownload, blnIncludeImage, intOffset)
            ' The next offset is the one the server returns, not a sum of the items received.
            intOffset = tplProducts.Item2
            For Each splProduct As Supplier_Product In tplProducts.Item1
                sdsProducts.Add(splProduct)
            Next
            intReceived += tplProducts.Item1.Count
            ' Math.Max keeps the total from falling below what has arrived; for example, 510
            ' received against a count of 500 shows 510 of 510.
            ReportProgress("Downloading products", intReceived, Math.Max(intReceived, intCount))
        Loop While tplProducts.Item1.Count <> 0
        Return sdsProducts
    End Function

    ' save products
    Public Async Function SaveProductsAsync(sdsProducts As SMSDataSource(Of Supplier_Product)) As Task
        ' login
        Await CheckSessionAsync()
        ' save
        Await SaveDeletedProductsAsync(sdsProducts)
        ' Deletions are sent before changed items are uploaded.
        Await SaveChangedProductsAsync(sdsProducts)
    End Function

#End Region

End Class
