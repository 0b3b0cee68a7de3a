Partial Public Class SupplierApiV3
    Inherits ApiBase

    ' Batch Sizes
    Public Property BatchSizeProductDownload As Integer = 500
    ''' <summary>
    ''' This also sets the batch size for product deletes in SaveProducts.
    ''' </summary>
    Public Property BatchSizeProductUpload As Integer = 20
    ''' <summary>
    ''' This also sets the batch size for order template deletes in SaveOrderTemplates.
    ''' </summary>
    Public Property BatchSizeOrderTemplateUpload As Integer = 20
    ''' <summary>
    ''' This is the page size passed as Limit in LoadCompanies.
    ''' </summary>
    Public Property BatchSizeCompanyDownload As Integer = 1000
    ''' <summary>
    ''' This also sets the batch size for company deletes in SaveCompanies.
    ''' </summary>
    Public Property BatchSizeCompanyUpload As Integer = 20
    Public Property BatchSizeCompanyGroupDownloaded As Integer = 1000
    ''' <summary>
    ''' This also sets the batch size for company group deletes in SaveCompanyGroups.
    ''' </summary>
    Public Property BatchSizeCompanyGroupUpload As Integer = 20
    Public Property BatchSizeBarcodeDownloaded As Integer = 1000
    Public Property BatchSizeBarcodeUpload As Integer = 20

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal strBaseUri As String)
        MyBase.New(strBaseUri)
    End Sub

    '################################################################################################################################
    '# API SESSION ##################################################################################################################
    '################################################################################################################################
    Public Sub SessionOpen(ByVal strApiKey As String, ByVal strApiPassword As String)
        ' The string returned by the auth POST is kept in SessionKey. SessionClose sets it back to
        ' Nothing.
        ReportProgress("Opening API")
        ' Make the API call to create a session
        SessionKey = PerformPost(Of String)("v2/supplier/auth", New Supplier_Auth(strApiKey, strApiPassword))
    End Sub

    ''' <summary>
    ''' Called at the start of every bulk load and save, so a session problem shows up before any
    ''' paging or batching begins.
    ''' </summary>
    Public Sub SessionCheck()
        ' Make the API call
        PerformGet("v2/supplier/auth")
    End Sub

    ''' <summary>
    ''' SessionKey is cleared only after the delete call returns. If that call throws, the key stays
    ''' set.
    ''' </summary>
    Public Sub SessionClose()
        ReportProgress("Closing API")
        ' Make the API call to clear a session
        PerformDelete("v2/supplier/auth")
        SessionKey = Nothing
    End Sub

    '################################################################################################################################
    '# COMPANIES ####################################################################################################################
    '################################################################################################################################
    Public Function LoadCompanies() As SMSDataSource(Of Supplier_Company)
        Dim sdsCompanies As New SMSDataSource(Of Supplier_Company)
        Dim intCompaniesToDownload, intCompaniesDownloaded As Integer
        Dim lstCompanies As List(Of Supplier_Company)
        Dim intLastID As Integer

        ' Ensure the API is open
        SessionCheck()

        ' -1 is passed for both counts while the total is not yet known.
        ReportProgress("Getting company count", -1, -1)
        intCompaniesToDownload = CompanyGetCount()

        ReportProgress("Downloading companies", intCompaniesDownloaded, intCompaniesToDownload)

        Do
            ' This is keyset paging. Each request asks for up to BatchSizeCompanyDownload
            ' companies after intLastID. The first request sends LastID 0 because intLastID starts
            ' at its default. The loop only stops on an empty page, so a full download always ends
            ' with one extra request that returns nothing.
            lstCompanies = CompanyGetList(BatchSizeCompanyDownload, intLastID)

            ' Iterate over the companies and store them in the return object
            For Each Company As Supplier_Company In lstCompanies
                Company.IsNew = False
                Company.IsDirty = False
                sdsCompanies.Add(Company)
                ' The next page starts after the highest CompanyID seen so far, not after the last
                ' one in the list. This keeps paging correct even if a page does not come back in
                ' ID order.
                intLastID = Math.Max(intLastID, Company.CompanyID)
            Next

            ' Update the progress
            intCompaniesDownloaded += lstCompanies.Count
            ' The total shown is never less than the number already downloaded. The count is read
            ' once before paging, so rows added meanwhile can push past it. For example, with a
            ' count of 1000 and 1020 downloaded, progress shows 1020 of 1020.
            ReportProgress("Downloading companies", intCompaniesDownloaded, Math.Max(intCompaniesDownloaded, intCompaniesToDownload))
        Loop Until lstCompanies.Count = 0

        Return sdsCompanies
    End Function

    Public Sub SaveCompanies(ByVal sdsCompanies As SMSDataSource(Of Supplier_Company))
        Dim lstToDelete As New List(Of Supplier_Company)
        Dim lstToUpload As New List(Of Supplier_Company)
        Dim lstDeleteBatch As New List(Of Integer)
        Dim lstUploadBatch As New List(Of Supplier_Company)

        ' Ensure the API is open
        SessionCheck()

        ' Gather deleted/changed items
        For Each Company As Supplier_Company In sdsCompanies.DeletedItems
            ' Items deleted locally while still new have no server record, so no delete is sent
            ' for them.
            If Not Company.IsNew Then lstToDelete.Add(Company)
        Next
        For Each Company As Supplier_Company In sdsCompanies
            ' Anything new or changed is sent. Or evaluates both flags, and either one is enough
            ' to upload the item.
            If Company.IsNew Or Company.IsDirty Then lstToUpload.Add(Company)
        Next

        ' PROCESS DELETED ITEMS
        Dim intDeleted As Integer
        ' If any delete batch throws, DeletedItems is not cleared. A later save then resends every
        ' ID, including those already deleted.
        If lstToDelete.Count > 0 Then
            intDeleted = 0
            ReportProgress("Deleting companies", intDeleted, lstToDelete.Count)

            ' Deletes are sent in batches of BatchSizeCompanyUpload. For example, 45 items with a
            ' batch size of 20 go out as 20, 20 and then 5, with the last batch sent after the
            ' loop. A batch size of 0 or less sends one call per item.
            For Each Company As Supplier_Company In lstToDelete
                ' Add the item to the current batch
                lstDeleteBatch.Add(Company.CompanyID)

                ' Process a batch if it's time
                If lstDeleteBatch.Count >= BatchSizeCompanyUpload Then
                    ' Make the API call to delete the companies
                    CompanyDeleteList(lstDeleteBatch)

                    ' Update the progress
                    intDeleted += lstDeleteBatch.Count
                    ' The same list object is reused for every batch, so it is cleared only after
                    ' the delete call has returned.
                    lstDeleteBatch.Clear()
                    ReportProgress("Deleting companies", intDeleted, lstToDelete.Count)
                End If
            Next

            ' Sends the remainder that did not fill a whole batch.
            If lstDeleteBatch.Count > 0 Then
                ' Make the API call to delete the items
                CompanyDeleteList(lstDeleteBatch)

                ' Update the progress
                intDeleted += lstDeleteBatch.Count
                lstDeleteBatch.Clear()
                ReportProgress("Deleting companies", intDeleted, lstToDelete.Count)
            End If

            ' Clear the list of deleted items to avoid deleting the items again later
            sdsCompanies.DeletedItems.Clear()
        End If

        ' PROCESS NEW AND EDITED
        Dim intUploaded As Integer
        ' Uploads run only after all deletes have gone through. Both phases reuse
        ' BatchSizeCompanyUpload.
        If lstToUpload.Count > 0 Then
            intUploaded = 0
            ReportProgress("Uploading companies", intUploaded, lstToUpload.Count)

            For Each Company As Supplier_Company In lstToUpload
                ' Add the item to the current batch
                lstUploadBatch.Add(Company)

                ' Process a batch if it's time
                If lstUploadBatch.Count >= BatchSizeCompanyUpload Then
                    ' Make the API call to upload the items
                    CompanyUploadList(lstUploadBatch)

                    ' Update the progress
                    intUploaded += lstUploadBatch.Count
                    lstUploadBatch.Clear()
                    ReportProgress("Uploading companies", intUploaded, lstToUpload.Count)
                End If
            Next

            ' Sends the remainder that did not fill a whole batch.
            If lstUploadBatch.Count > 0 Then
                ' Make the API call to upload the items
                CompanyUploadList(lstUploadBatch)

                ' Update the progress
                intUploaded += lstUploadBatch.Count
                lstUploadBatch.Clear()
                ReportProgress("Uploading companies", intUploaded, lstToUpload.Count)
            End If
        End If
    End Sub

    Public Function CompanyGetCount() As Integer
        ' Make the API call
        Return PerformGet(Of Integer)("v2/supplier/company/count")
    End Function

    ''' <summary>
    ''' A parameter is sent only when it has a value. LoadCompanies always passes both Limit and
    ''' LastID.
    ''' </summary>
    Public Function CompanyGetList(Optional ByVal intLimit As Integer? = Nothing, Optional ByVal intLastID As Integer? = Nothing) As List(Of Supplier_Company)
        Dim lstParams As New List(Of Param)

        If intLimit.HasValue Then
            lstParams.Add(New Param("Limit", intLimit.Value))
        End If

        If intLastID.HasValue Then
            lstParams.Add(New Param("LastID", intLastID.Value))
        End If

        ' Make the API call
        Return PerformGet(Of List(Of Supplier_Company))("v2/supplier/company", lstParams.ToArray)
    End Function

    Public Function CompanyGet(ByVal intCompanyID As Integer) As Supplier_Company
        ' Make the API call
        Return PerformGet(Of Supplier_Company)("v2/supplier/company/" & intCompanyID)
    End Function

    Public Sub CompanyUploadList(ByVal lstCompanies As List(Of Supplier_Company))
        ' Make the API call
        PerformPost("v2/supplier/company", lstCompanies)
    End Sub

    ''' <summary>
    ''' Posts a single company to its own ID path. CompanyUploadList posts to the collection path
    ''' instead.
    ''' </summary>
    Public Sub CompanyUpload(ByVal scCompany As Supplier_Company)
        ' Make the API call
        PerformPost("v2/supplier/company/" & scCompany.CompanyID, scCompany)
    End Sub

    Public Sub CompanyDeleteList(ByVal lstCompanyIDs As List(Of Integer))
        ' Make the API call
        PerformPost("v2/supplier/company/deletelist", lstCompanyIDs)
    End Sub

    Public Sub CompanyDelete(ByVal intCompanyID As Integer)
        ' Make the API call
        PerformDelete("v2/supplier/company/" & intCompanyID)
    End Sub

    ''' <summary>
    ''' Returns the IDs of the companies linked to the given company.
    ''' </summary>
    Public Function CompanyLinksGetForCompany(ByVal intCompanyID As Integer) As List(Of Integer)
        ' Make the API call
        Return PerformGet(Of List(Of Integer))("v2/supplier/company/" & intCompanyID & "/links")
    End Function

    ''' <summary>
    ''' Posts the whole list of linked company IDs for one company.
    ''' </summary>
    Public Sub CompanyLinksSetForCompany(ByVal intCompanyID As Integer, ByVal lstLinkedCompanyIDs As List(Of Integer))
        ' Make the API call
        PerformPost("v2/supplier/company/" & intCompanyID & "/links", lstLinkedCompanyIDs)
    End Sub

    Public Sub CompanyLinksDeleteForCompany(ByVal intCompanyID As Integer)
        ' Make the API call
        PerformDelete("v2/supplier/company/" & intCompanyID & "/links")
    End Sub

    Public Function CompanyLinksGetAll() As List(Of Supplier_CompanyLinks)
        ' Make the API call
        Return PerformGet(Of List(Of Supplier_CompanyLinks))("v2/supplier/company/links")
    End Function

    ''' <summary>
    ''' FullSync is always sent alongside the list of links.
    ''' </summary>
    Public Sub CompanyLinksSetAll(lstCompanyLinks As List(Of Supplier_CompanyLinks), blnFullSync As Boolean)
        ' Make the API call
        PerformPost("v2/supplier/company/links", lstCompanyLinks, New Param("FullSync", blnFullSync))
    End Sub

    '################################################################################################################################
    '# PRODUCTS #####################################################################################################################
    '################################################################################################################################
    Public Function LoadProducts(Optional ByVal blnIncludeImage As Boolean = False) As SMSDataSource(Of Supplier_Product)
        Dim sdsProducts As New SMSDataSource(Of Supplier_Product)
        Dim intProductsToDownload, intProductsDownloaded As Integer
        Dim lstProducts As List(Of Supplier_Product)
        Dim intLastID As Integer

        ' Ensure the API is open
        SessionCheck()

        ' -1 is passed for both counts while the total is not yet known.
        ReportProgress("Getting product count", -1, -1)
        intProductsToDownload = ProductGetCount()

        ReportProgress("Downloading products", intProductsDownloaded, intProductsToDownload)

        Do
            ' Same keyset paging as LoadCompanies. A full run always ends with one extra request
            ' that returns an empty page.
            lstProducts = ProductGetList(blnIncludeImage, BatchSizeProductDownload, intLastID)

            ' Iterate over the products and store them in the return object
            For Each Product As Supplier_Product In lstProducts
                Product.IsNew = False
                Product.IsDirty = False
                sdsProducts.Add(Product)
                ' The next page starts after the highest ProductID seen so far, so the order
                ' within a page does not affect paging.
                intLastID = Math.Max(intLastID, Product.ProductID)
            Next

            ' Update the progress
            intProductsDownloaded += lstProducts.Count
            ' Keeps the total at or above the downloaded count when products are added after
            ' ProductGetCount runs.
            ReportProgress("Downloading products", intProductsDownloaded, Math.Max(intProductsDownloaded, intProductsToDownload))
        Loop Until lstProducts.Count = 0

        Return sdsProducts
    End Function

    Public Sub SaveProducts(ByVal sdsProducts As SMSDataSource(Of Supplier_Product))
        Dim lstToDelete As New List(Of Supplier_Product)
        Dim lstToUpload As New List(Of Supplier_Product)
        Dim lstDeleteBatch As New List(Of Integer)
        Dim lstUploadBatch As New List(Of Supplier_Product)

        ' Ensure the API is open
        SessionCheck()

        ' Gather deleted/changed items
        For Each Product As Supplier_Product In sdsProducts.DeletedItems
            If Not Product.IsNew Then lstToDelete.Add(Product)
        Next
        For Each Product As Supplier_Product In sdsProducts
            If Product.IsNew Or Product.IsDirty Then lstToUpload.Add(Product)
        Next

        ' PROCESS DELETED ITEMS
        Dim intDeleted As Integer
        ' If any delete batch throws, DeletedItems keeps all entries, so a later save resends IDs
        ' already deleted.
        If lstToDelete.Count > 0 Then
            intDeleted = 0
            ReportProgress("Deleting products", intDeleted, lstToDelete.Count)

            ' Product deletes are sized by BatchSizeProductUpload. For example, 45 IDs go out as
            ' 20, 20 and 5.
            For Each Product As Supplier_Product In lstToDelete
                ' Add the item to the current batch
                lstDeleteBatch.Add(Product.ProductID)

                ' Process a batch if it's time
                If lstDeleteBatch.Count >= BatchSizeProductUpload Then
                    ' Make the API call to delete the products
                    ProductDeleteList(lstDeleteBatch)

                    ' Update the progress
                    intDeleted += lstDeleteBatch.Count
                    ' The batch list is reused, so it is cleared only once the delete call has
                    ' returned.
                    lstDeleteBatch.Clear()
                    ReportProgress("Deleting products", intDeleted, lstToDelete.Count)
                End If
            Next

            If lstDeleteBatch.Count > 0 Then
                ' Make the API call to delete the items
                ProductDeleteList(lstDeleteBatch)

                ' Update the progress
                intDeleted += lstDeleteBatch.Count
                lstDeleteBatch.Clear()
                ReportProgress("Deleting products", intDeleted, lstToDelete.Count)
            End If

            ' Clear the list of deleted items to avoid deleting the items again later
            sdsProducts.DeletedItems.Clear()
        End If

        ' PROCESS NEW AND EDITED
        Dim intUploaded As Integer
        If lstToUpload.Count > 0 Then
            intUploaded = 0
            ReportProgress("Uploading products", intUploaded, lstToUpload.Count)

            ' Product uploads use the same batch size as product deletes.
            For Each Product As Supplier_Product In lstToUpload
                ' Add the item to the current batch
                lstUploadBatch.Add(Product)

                ' Process a batch if it's time
                If lstUploadBatch.Count >= BatchSizeProductUpload Then
                    ' Make the API call to upload the items
                    ProductUploadList(lstUploadBatch)

                    ' Update the progress
                    intUploaded += lstUploadBatch.Count
                    lstUploadBatch.Clear()
                    ReportProgress("Uploading products", intUploaded, lstToUpload.Count)
                End If
            Next

            If lstUploadBatch.Count > 0 Then
                ' Make the API call to upload the items
                ProductUploadList(lstUploadBatch)

                ' Update the progress
                intUploaded += lstUploadBatch.Count
                lstUploadBatch.Clear()
                ReportProgress("Uploading products", intUploaded, lstToUpload.Count)
            End If
        End If
    End Sub

    Public Function ProductGetCount() As Integer
        ' Make the API call
        Return PerformGet(Of Integer)("v2/supplier/product/count")
    End Function

    ''' <summary>
    ''' IncludeImage is always sent, even when False. Limit and LastID are sent only when given.
    ''' </summary>
    Public Function ProductGetList(ByVal blnIncludeImage As Boolean, Optional ByVal intLimit As Integer? = Nothing, Optional ByVal intLastID As Integer? = Nothing) As List(Of Supplier_Product)
        Dim lstParams As New List(Of Param)

        lstParams.Add(New Param("IncludeImage", blnIncludeImage))
        If intLimit.HasValue Then
            lstParams.Add(New Param("Limit", intLimit.Value))
        End If

        If intLastID.HasValue Then
            lstParams.Add(New Param("LastID", intLastID.Value))
        End If

        ' Make the API call
        Return PerformGet(Of List(Of Supplier_Product))("v2/supplier/product", lstParams.ToArray)
    End Function

    Public Function ProductGet(ByVal intProductID As Integer, ByVal blnIncludeImage As Boolean) As Supplier_Product
        ' Make the API call
        Return PerformGet(Of Supplier_Product)("v2/supplier/product/" & intProductID, New Param("IncludeImage", blnIncludeImage))
    End Function

    Public Sub ProductUploadList(ByVal lstProducts As List(Of Supplier_Product))
        ' Make the API call
        PerformPost("v2/supplier/product", lstProducts)
    End Sub

    ''' <summary>
    ''' Posts a single product to its own ID path. ProductUploadList posts to the collection path
    ''' instead.
    ''' </summary>
    Public Sub ProductUpload(ByVal spProduct As Supplier_Product)
        ' Make the API call
        PerformPost("v2/supplier/product/" & spProduct.ProductID, spProduct)
    End Sub

    Public Sub ProductDeleteList(ByVal lstProductIDs As List(Of Integer))
        ' Make the API call
        PerformPost("v2/supplier/product/deletelist", lstProductIDs)
    End Sub

    Public Sub ProductDelete(ByVal intProductID As Integer)
        ' Make the API call
        PerformDelete("v2/supplier/product/" & intProductID)
    End Sub

    Public Function ProductInventoryGetList() As List(Of Supplier_Inventory)
        ' Make the API call
        Return PerformGet(Of List(Of Supplier_Inventory))("v2/supplier/product/inventory")
    End Function

    Public Function ProductInventoryGet(ByVal intProductID As Integer) As Supplier_Inventory
        ' Make the API call
        Return PerformGet(Of Supplier_Inventory)("v2/supplier/product/" & intProductID & "/inventory")
    End Function

    ''' <summary>
    ''' The response of the PUT is not used.
    ''' </summary>
    Public Sub ProductInventoryUploadList(ByVal lstInventory As List(Of Supplier_Inventory))
        ' Make the API call
        PerformPut(Of List(Of Supplier_Inventory))("v2/supplier/product/inventory", lstInventory)
    End Sub

    ''' <summary>
    ''' The product ID is taken from the inventory record itself to build the path.
    ''' </summary>
    Public Sub ProductInventoryUpload(ByVal siInventory As Supplier_Inventory)
        ' Make the API call
        PerformPut("v2/supplier/product/" & siInventory.ProductID & "/inventory", siInventory)
    End Sub

    '################################################################################################################################
    '# ORDER TEMPLATES ##############################################################################################################
    '################################################################################################################################
    Public Function LoadOrderTemplates() As SMSDataSource(Of Supplier_OrderTemplate)
        Dim sdsOrderTemplates As New SMSDataSource(Of Supplier_OrderTemplate)
        Dim lstOrderTemplates As List(Of Supplier_OrderTemplate)

        ' Ensure the API is open
        SessionCheck()

        ReportProgress("Getting order templates", -1, -1)
        ' Order templates are fetched in a single request, not paged. Progress is only reported
        ' before the call, with no count.
        lstOrderTemplates = OrderTemplateGetList()

        ' Iterate over the order templates and store them in the return object
        For Each OrderTemplate As Supplier_OrderTemplate In lstOrderTemplates
            sdsOrderTemplates.Add(OrderTemplate)

            ' The items inside each template are marked clean as well. Otherwise a freshly loaded
            ' template could still hold items that look new or changed.
            For Each spOrderTemplateItem As Supplier_OrderTemplateItem In OrderTemplate.OrderTemplateItems
                spOrderTemplateItem.IsNew = False
                spOrderTemplateItem.IsDirty = False
            Next

            ' Flags are reset after the template has been added to the data source, so the
            ' returned set starts with nothing to save.
            OrderTemplate.IsNew = False
            OrderTemplate.IsDirty = False
        Next

        Return sdsOrderTemplates
    End Function

    Public Sub SaveOrderTemplates(ByVal sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate))
        Dim lstToDelete As New List(Of Supplier_OrderTemplate)
        Dim lstToUpload As New List(Of Supplier_OrderTemplate)
        Dim lstDeleteBatch As New List(Of Integer)
        Dim lstUploadBatch As New List(Of Supplier_OrderTemplate)

        ' Ensure the API is open
        SessionCheck()

        ' Gather deleted/changed items
        For Each OrderTemplate As Supplier_OrderTemplate In sdsOrderTemplates.DeletedItems
            If Not OrderTemplate.IsNew Then lstToDelete.Add(OrderTemplate)
        Next
        For Each OrderTemplate As Supplier_OrderTemplate In sdsOrderTemplates
            If OrderTemplate.IsNew Or OrderTemplate.IsDirty Then lstToUpload.Add(OrderTemplate)
        Next

        ' PROCESS DELETED ITEMS
        Dim intDeleted As Integer
        ' If a delete batch throws, DeletedItems stays intact and a later save resends every ID.
        If lstToDelete.Count > 0 Then
            intDeleted = 0
            ReportProgress("Deleting order templates", intDeleted, lstToDelete.Count)

            ' Order template deletes are batched by BatchSizeOrderTemplateUpload, the same size as
            ' uploads.
            For Each OrderTemplate As Supplier_OrderTemplate In lstToDelete
                ' Add the item to the current batch
                lstDeleteBatch.Add(OrderTemplate.OrderTemplateID)

                ' Process a batch if it's time
                If lstDeleteBatch.Count >= BatchSizeOrderTemplateUpload Then
                    ' Make the API call to delete the order templates
                    OrderTemplateDeleteList(lstDeleteBatch)

                    ' Update the progress
                    intDeleted += lstDeleteBatch.Count
                    lstDeleteBatch.Clear()
                    ReportProgress("Deleting order templates", intDeleted, lstToDelete.Count)
                End If
            Next

            If lstDeleteBatch.Count > 0 Then
                ' Make the API call to delete the items
                OrderTemplateDeleteList(lstDeleteBatch)

                ' Update the progress
                intDeleted += lstDeleteBatch.Count
                lstDeleteBatch.Clear()
                ReportProgress("Deleting order templates", intDeleted, lstToDelete.Count)
            End If

            ' Clear the list of deleted items to avoid deleting the items again later
            sdsOrderTemplates.DeletedItems.Clear()
        End If

        ' PROCESS NEW AND EDITED
        Dim intUploaded As Integer
        If lstToUpload.Count > 0 Then
            intUploaded = 0
            ReportProgress("Uploading order templates", intUploaded, lstToUpload.Count)

            ' Upload batches go to the list endpoint. The single-template OrderTemplateUpload is
            ' not used here.
            For Each OrderTemplate As Supplier_OrderTemplate In lstToUpload
                ' Add the item to the current batch
                lstUploadBatch.Add(OrderTemplate)

                ' Process a batch if it's time
                If lstUploadBatch.Count >= BatchSizeOrderTemplateUpload Then
                    ' Make the API call to upload the items
                    OrderTemplateUploadList(lstUploadBatch)

                    ' Update the progress
                    intUploaded += lstUploadBatch.Count
                    lstUploadBatch.Clear()
                    ReportProgress("Uploading order templates", intUploaded, lstToUpload.Count)
                End If
            Next

            If lstUploadBatch.Count > 0 Then
                ' Make the API call to upload the items
                OrderTemplateUploadList(lstUploadBatch)

                ' Update the progress
                intUploaded += lstUploadBatch.Count
                lstUploadBatch.Clear()
                ReportProgress("Uploading order templates", intUploaded, lstToUpload.Count)
            End If
        End If
    End Sub

    Public Function OrderTemplateGetList() As List(Of Supplier_OrderTemplate)
        ' Make the API call
        Return PerformGet(Of List(Of Supplier_OrderTemplate))("v3/supplier/ordertemplates")
    End Function

    Public Function OrderTemplateGet(ByVal intOrderTemplateID As Integer) As Supplier_OrderTemplate
        ' Make the API call
        Return PerformGet(Of Supplier_OrderTemplate)("v3/supplier/ordertemplates/" & intOrderTemplateID)
    End Function

    Public Sub OrderTemplateUpload(ByVal sotOrderTemplate As Supplier_OrderTemplate)
        ' Make the API call
        PerformPost("v3/supplier/ordertemplates", sotOrderTemplate)
    End Sub

    Public Sub OrderTemplateUploadList(ByVal lstOrderTemplates As List(Of Supplier_OrderTemplate))
        ' Make the API call
        PerformPost("v3/supplier/ordertemplates/list", lstOrderTemplates)
    End Sub

    Public Sub OrderTemplateDelete(ByVal intOrderTemplateID As Integer)
        ' Make the API call
        PerformDelete("v3/supplier/ordertemplates/" & intOrderTemplateID)
    End Sub

    Public Sub OrderTemplateDeleteList(ByVal lstOrderTemplateIDs As List(Of Integer))
        ' Make the API call
        PerformPost("v3/supplier/ordertemplates/deletelist", lstOrderTemplateIDs)
    End Sub

    Public Sub CompanyGroupDelete(ByVal intCompanyGroupID As Integer)
        ' Make the API call
        PerformDelete("v3/supplier/companygroup/" & intCompanyGroupID)
    End Sub

    Public Sub CompanyGroupDeleteList(ByVal lstCompanyGroupIDs As List(Of Integer))
        ' Make the API call
        PerformPost("v3/supplier/companygroup/deletelist", lstCompanyGroupIDs)
    End Sub

    Public Function CompanyGroupGetCount() As Integer
        ' Make the API call
        Return PerformGet(Of Integer)("v3/supplier/companygroup/count")
    End Function

    Public Sub CompanyGroupUploadList(lstCompanyGroup As List(Of Supplier_CompanyGroup))
        ' Make the API call
        PerformPost("v3/supplier/companygroup", lstCompanyGroup)
    End Sub

    ''' <summary>
    ''' Same optional Limit and LastID paging parameters as CompanyGetList, against the company
    ''' group list endpoint.
    ''' </summary>
    Public Function CompanyGroupGetList(Optional ByVal intLimit As Integer? = Nothing, Optional ByVal intLastID As Integer? = Nothing) As List(Of Supplier_CompanyGroup)
        Dim lstParams As New List(Of Param)

        If intLimit.HasValue Then
            lstParams.Add(New Param("Limit", intLimit.Value))
        End If

        If intLastID.HasValue Then
            lstParams.Add(New Param("LastID", intLastID.Value))
        End If

        ' Make the API call
        Return PerformGet(Of List(Of Supplier_CompanyGroup))("v3/supplier/companygroup/companygroups", lstParams.ToArray)
    End Function

    Public Sub SaveCompanyGroups(ByVal sdsCompanies As SMSDataSource(Of Supplier_CompanyGroup))
        Dim lstToDelete As New List(Of Supplier_CompanyGroup)
        Dim lstToUpload As New List(Of Supplier_CompanyGroup)
        Dim lstDeleteBatch As New List(Of Integer)
        Dim lstUploadBatch As New List(Of Supplier_CompanyGroup)

        ' Ensure the API is open
        SessionCheck()

        ' Gather deleted/changed items
        For Each Company As Supplier_CompanyGroup In sdsCompanies.DeletedItems
            If Not Company.IsNew Then lstToDelete.Add(Company)
        Next
        For Each Company As Supplier_CompanyGroup In sdsCompanies
            If Company.IsNew Or Company.IsDirty Then lstToUpload.Add(Company)
        Next

        ' PROCESS DELETED ITEMS
        Dim intDeleted As Integer
        ' If a delete batch throws, DeletedItems stays intact and a later save resends every ID.
        If lstToDelete.Count > 0 Then
            intDeleted = 0
            ReportProgress("Deleting company groups", intDeleted, lstToDelete.Count)

            ' CompanyGroupID is nullable, and .Value throws for a group with no ID. Every deleted
            ' group that is not new must therefore carry an ID.
            For Each Company As Supplier_CompanyGroup In lstToDelete
                ' Add the item to the current batch
                lstDeleteBatch.Add(Company.CompanyGroupID.Value)

                ' Process a batch if it's time
                If lstDeleteBatch.Count >= BatchSizeCompanyGroupUpload Then
                    ' Make the API call to delete the companies group
                    CompanyGroupDeleteList(lstDeleteBatch)

                    ' Update the progress
                    intDeleted += lstDeleteBatch.Count
                    lstDeleteBatch.Clear()
                    ReportProgress("Deleting company groups", intDeleted, lstToDelete.Count)
                End If
            Next

            If lstDeleteBatch.Count > 0 Then
                ' Make the API call to delete the items
                CompanyGroupDeleteList(lstDeleteBatch)

                ' Update the progress
                intDeleted += lstDeleteBatch.Count
                lstDeleteBatch.Clear()
                ReportProgress("Deleting company groups", intDeleted, lstToDelete.Count)
            End If

            ' Clear the list of deleted items to avoid deleting the items again later
            sdsCompanies.DeletedItems.Clear()
        End If

        ' PROCESS NEW AND EDITED
        Dim intUploaded As Integer
        If lstToUpload.Count > 0 Then
            intUploaded = 0
            ReportProgress("Uploading company groups", intUploaded, lstToUpload.Count)

            ' Company group uploads use the same batch size as company group deletes.
            For Each Company As Supplier_CompanyGroup In lstToUpload
                ' Add the item to the current batch
                lstUploadBatch.Add(Company)

                ' Process a batch if it's time
                If lstUploadBatch.Count >= BatchSizeCompanyGroupUpload Then
                    ' Make the API call to upload the items
                    CompanyGroupUploadList(lstUploadBatch)

                    ' Update the progress
                    intUploaded += lstUploadBatch.Count
                    lstUploadBatch.Clear()
                    ReportProgress("Uploading company groups", intUploaded, lstToUpload.Count)
                End If
            Next

            If lstUploadBatch.Count > 0 Then
                ' Make the API call to upload the items
                CompanyGroupUploadList(lstUploadBatch)

                ' Update the progress
                intUploaded += lstUploadBatch.Count
                lstUploadBatch.Clear()
                ReportProgress("Uploading company groups", intUploaded, lstToUpload.Count)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Guid is written into the path in its default string form.
    ''' </summary>
    Public Sub CompanyProductNotesDelete(ByVal guidCompanyProductNoteID As Guid)
        ' Make the API call
        PerformDelete($"v3/supplier/companyproductnote/{guidCompanyProductNoteID}")
    End Sub

    ''' <summary>
    ''' Notes are deleted by Guid, unlike the other delete lists, which take Integer IDs.
    ''' </summary>
    Public Sub CompanyProductNotesDeleteList(ByVal lstCompanyProductNoteIDs As List(Of Guid))
        ' Make the API call
        PerformPost("v3/supplier/companyproductnote/deletelist", lstCompanyProductNoteIDs)
    End Sub

    Public Function CompanyProductNotesGetCount() As Integer
        ' Make the API call
        Return PerformGet(Of Integer)("v3/supplier/companyproductnote/count")
    End Function
End Class
