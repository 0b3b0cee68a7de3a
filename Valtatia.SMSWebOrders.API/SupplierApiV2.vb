' Builds the supplier v2 API on top of ApiBase, adding session handling and bulk load and save
' routines over SMSDataSource collections. A caller first opens a session with an API key and
' password, and the string that comes back is stored in SessionKey. Every Load and Save method
' checks the session before driving the per-record methods in the other parts of this class.
' Company and product loads page by the highest ID seen so far, and all loads mark each downloaded
' record as neither new nor dirty. Saves send deletions for removed records before uploading new
' or changed ones, in batches sized by the public BatchSize properties, reporting progress after
' each batch.
Partial Public Class SupplierApiV2
  Inherits ApiBase

#Region "Fields and Properties"
  ''' <summary>
  ''' Passed as Limit on each page request in LoadProducts, so 1,200 products come back in pages of
  ''' 500, 500 and 200 before the empty page that ends the loop.
  ''' </summary>
  Public Property BatchSizeProductDownload As Integer = 500
  ''' <summary>
  ''' Caps both delete and upload batches in SaveProducts and SaveProductsAsync.
  ''' </summary>
  Public Property BatchSizeProductUpload As Integer = 20
  ''' <summary>
  ''' Caps both delete and upload batches in SaveOrderTemplates and SaveOrderTemplatesAsync.
  ''' </summary>
  Public Property BatchSizeOrderTemplateUpload As Integer = 20
  ''' <summary>
  ''' Passed as Limit on each CompanyGetList call during LoadCompanies.
  ''' </summary>
  Public Property BatchSizeCompanyDownload As Integer = 1000
  ''' <summary>
  ''' Caps both delete and upload batches in the company saves. A value of 0 or less makes each item
  ''' its own batch, because Count &gt;= size then holds after every add.
  ''' </summary>
  Public Property BatchSizeCompanyUpload As Integer = 20
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Leaves all address setup to ApiBase's parameterless constructor.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  ''' strBaseUri is passed to ApiBase unchanged; the v2/supplier paths in this class are all
  ''' relative.
  ''' </summary>
  Public Sub New(ByVal strBaseUri As String)
    MyBase.New(strBaseUri)
  End Sub
#End Region

#Region "Utility Classes"
  ''' <summary>
  ''' Request body for opening a session. Only SessionOpen and SessionOpenAsync create it, sending
  ''' the key and password together to v2/supplier/auth.
  ''' </summary>
  Private Class Supplier_Auth
    Public Property ApiKey As String
    Public Property ApiPassword As String
    Public Sub New(ByVal strApiKey As String, ByVal strApiPassword As String)
      ApiKey = strApiKey
      ApiPassword = strApiPassword
    End Sub
  End Class
#End Region

#Region "Session"
  ''' <summary>
  ''' Posts the credentials and stores the returned string as SessionKey, replacing any earlier key.
  ''' The progress message is reported before the request, so it appears even if the request throws.
  ''' </summary>
  Public Sub SessionOpen(ByVal strApiKey As String, ByVal strApiPassword As String)
    ReportProgress("Opening API")
    SessionKey = MyBase.PerformPost(Of String)("v2/supplier/auth", New Supplier_Auth(strApiKey, strApiPassword))
  End Sub

  ''' <summary>
  ''' Reads the auth path with no result type. The Load and Save methods call it first, so the
  ''' session is checked before any data request is made.
  ''' </summary>
  Public Sub SessionCheck()
    PerformGet("v2/supplier/auth")
  End Sub

  ''' <summary>
  ''' SessionKey is set to Nothing only after the delete call returns, so if that call throws, the
  ''' old key stays in place.
  ''' </summary>
  Public Sub SessionClose()
    ReportProgress("Closing API")
    PerformDelete("v2/supplier/auth")
    SessionKey = Nothing
  End Sub

  ''' <summary>
  ''' Same as SessionOpen, with the post awaited before SessionKey is assigned.
  ''' </summary>
  Public Async Function SessionOpenAsync(ByVal strApiKey As String, ByVal strApiPassword As String) As Task
    ReportProgress("Opening API")
    SessionKey = Await PerformPostAsync(Of String)("v2/supplier/auth", New Supplier_Auth(strApiKey, strApiPassword))
  End Function

  ''' <summary>
  ''' Awaited form of SessionCheck, used first by the Save methods and by LoadProductsAsync.
  ''' </summary>
  Public Async Function SessionCheckAsync() As Task
    Await PerformGetAsync("v2/supplier/auth")
  End Function

  ''' <summary>
  ''' As in SessionClose, the key is cleared only after the awaited delete completes.
  ''' </summary>
  Public Async Function SessionCloseAsync() As Task
    ReportProgress("Closing API")
    Await PerformDeleteAsync("v2/supplier/auth")
    SessionKey = Nothing
  End Function
#End Region

#Region "Load and Save Data"
  ''' <summary>
  ''' Downloads all companies page by page into a new SMSDataSource. The count is read once and
  ''' serves only as the progress total; the loop stops on the first empty page, not when it reaches
  ''' the count.
  ''' </summary>
  Public Function LoadCompanies() As SMSDataSource(Of Supplier_Company)
    Dim sdsResult As New SMSDataSource(Of Supplier_Company)
    Dim lngProcessedRecords As Integer
    Dim lngTotalRecords As Integer
    ' Starts at 0 and then holds the highest CompanyID received so far, which is sent as LastID
    ' for the next page.
    Dim lngLastID As Integer
    Dim lstItems As List(Of Supplier_Company)

    '{"Checking session"}
    SessionCheck()

    '{"Getting company count"}
    ReportProgress("Getting company count", -1, -1)
    ' Used only for progress reporting, so a wrong count changes the messages but not which
    ' records are downloaded.
    lngTotalRecords = CompanyGetCount()

    '{"Downloading companies"}
    ReportProgress("Downloading companies", lngProcessedRecords, lngTotalRecords)
    ' Do...Loop Until runs the body before testing, so at least one page request is made even when
    ' there are no companies. The loop ends only when a request returns an empty list.
    Do
      lstItems = CompanyGetList(Me.BatchSizeCompanyDownload, lngLastID)
      For Each htItem As Supplier_Company In lstItems
        ' Downloaded records are marked unchanged, so SaveCompanies picks only records that are
        ' added or edited after the load.
        htItem.IsNew = False
        htItem.IsDirty = False
        sdsResult.Add(htItem)
        ' Math.Max keeps lngLastID from moving backwards when a page is not in ID order.
        lngLastID = Math.Max(lngLastID, htItem.CompanyID)
      Next
      lngProcessedRecords += lstItems.Count
      ' The reported total is raised to the processed count when more records arrive than the
      ' count gave. For example, a count of 2500 with 2600 received shows 2600 of 2600.
      ReportProgress("Downloading companies", lngProcessedRecords, Math.Max(lngProcessedRecords, lngTotalRecords))
    Loop Until lstItems.Count = 0

    Return sdsResult
  End Function
  ''' <summary>
  ''' Sends local changes from an SMSDataSource to the API in two phases: removed records are
  ''' deleted first, then new or dirty records are uploaded. Both phases use batches of
  ''' BatchSizeCompanyUpload.
  ''' </summary>
  Public Sub SaveCompanies(ByVal sdsCompanies As SMSDataSource(Of Supplier_Company))
    Dim lstDeleted As New List(Of Supplier_Company)
    Dim lstUpdated As New List(Of Supplier_Company)
    Dim lstDeleteBatch As New List(Of Integer)
    Dim lstUploadBatch As New List(Of Supplier_Company)
    Dim lngProcessedRecords As Integer

    '{"Checking session"}
    SessionCheck()

    '{"Make temp collections"}
    For Each htItem As Supplier_Company In sdsCompanies.DeletedItems
      ' Removed records that were still new were never uploaded, so they are dropped without a
      ' delete request.
      If Not htItem.IsNew Then
        lstDeleted.Add(htItem)
      End If
    Next
    For Each htItem As Supplier_Company In sdsCompanies
      ' A record is selected if either flag is set, so new and edited companies both go through
      ' CompanyUploadList.
      If htItem.IsNew Or htItem.IsDirty Then
        lstUpdated.Add(htItem)
      End If
    Next

    '{"Delete removed items from cloud"}
    If lstDeleted.Count > 0 Then
      lngProcessedRecords = 0
      '{"Deleting companies"}
      ReportProgress("Deleting companies", lngProcessedRecords, lstDeleted.Count)
      ' IDs are gathered and sent each time the batch reaches the size. With 45 deletions and size
      ' 20, the loop sends 20 and then 20, and the remaining 5 are sent after it.
      For Each htItem As Supplier_Company In lstDeleted
        lstDeleteBatch.Add(htItem.CompanyID)
        If lstDeleteBatch.Count >= Me.BatchSizeCompanyUpload Then
          CompanyDeleteList(lstDeleteBatch)
          lngProcessedRecords += lstDeleteBatch.Count
          lstDeleteBatch.Clear()
          '{"Deleting companies"}
          ReportProgress("Deleting companies", lngProcessedRecords, lstDeleted.Count)
        End If
      Next
      ' Sends the partial last batch that the loop leaves behind; this is skipped when the count
      ' divides evenly by the batch size.
      If lstDeleteBatch.Count > 0 Then
        CompanyDeleteList(lstDeleteBatch)
        lngProcessedRecords += lstDeleteBatch.Count
        lstDeleteBatch.Clear()
        '{"Deleting companies"}
        ReportProgress("Deleting companies", lngProcessedRecords, lstDeleted.Count)
      End If
      ' Cleared only after every delete batch has been sent, so if a call throws, the removed
      ' records remain in DeletedItems.
      sdsCompanies.DeletedItems.Clear()
    End If

    '{"Upload changes to the cloud"}
    If lstUpdated.Count > 0 Then
      lngProcessedRecords = 0
      '{"Uploading companies"}
      ReportProgress("Uploading companies", lngProcessedRecords, lstUpdated.Count)
      ' Batches the upload in the same way as the deletes, except that whole company objects are
      ' collected rather than IDs.
      For Each htItem As Supplier_Company In lstUpdated
        lstUploadBatch.Add(htItem)
        If lstUploadBatch.Count >= Me.BatchSizeCompanyUpload Then
          CompanyUploadList(lstUploadBatch)
          lngProcessedRecords += lstUploadBatch.Count
          lstUploadBatch.Clear()
          '{"Uploading companies"}
          ReportProgress("Uploading companies", lngProcessedRecords, lstUpdated.Count)
        End If
      Next
      ' Flushes the final partial upload batch, for example the last 5 of 45 records with size 20.
      If lstUploadBatch.Count > 0 Then
        CompanyUploadList(lstUploadBatch)
        lngProcessedRecords += lstUploadBatch.Count
        lstUploadBatch.Clear()
        '{"Uploading companies"}
        ReportProgress("Uploading companies", lngProcessedRecords, lstUpdated.Count)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Awaited counterpart of LoadCompanies, with the same paging, flag clearing and progress totals.
  ''' </summary>
  Public Async Function LoadCompaniesAsync() As Task(Of SMSDataSource(Of Supplier_Company))
    Dim sdsResult As New SMSDataSource(Of Supplier_Company)
    Dim lngProcessedRecords As Integer
    Dim lngTotalRecords As Integer
    Dim lngLastID As Integer
    Dim lstItems As List(Of Supplier_Company)

    '{"Checking session"}
    SessionCheck()

    '{"Getting company count"}
    ReportProgress("Getting company count", -1, -1)
    lngTotalRecords = Await CompanyGetCountAsync()

    '{"Downloading companies"}
    ReportProgress("Downloading companies", lngProcessedRecords, lngTotalRecords)
    Do
      ' Each page is awaited before lngLastID is updated from it, so pages are requested strictly
      ' one after another.
      lstItems = Await CompanyGetListAsync(Me.BatchSizeCompanyDownload, lngLastID)
      For Each htItem As Supplier_Company In lstItems
        htItem.IsNew = False
        htItem.IsDirty = False
        sdsResult.Add(htItem)
        ' Same Math.Max rule as LoadCompanies, so an out-of-order page cannot move the next LastID
        ' backwards.
        lngLastID = Math.Max(lngLastID, htItem.CompanyID)
      Next
      lngProcessedRecords += lstItems.Count
      ReportProgress("Downloading companies", lngProcessedRecords, Math.Max(lngProcessedRecords, lngTotalRecords))
    Loop Until lstItems.Count = 0

    Return sdsResult
  End Function
  ''' <summary>
  ''' Follows the same order as SaveCompanies: every delete batch is awaited before any upload
  ''' starts, and each batch waits for the previous one.
  ''' </summary>
  Public Async Function SaveCompaniesAsync(ByVal sdsCompanies As SMSDataSource(Of Supplier_Company)) As Task
    Dim lstDeleted As New List(Of Supplier_Company)
    Dim lstUpdated As New List(Of Supplier_Company)
    Dim lstDeleteBatch As New List(Of Integer)
    Dim lstUploadBatch As New List(Of Supplier_Company)
    Dim lngProcessedRecords As Integer

    '{"Checking session"}
    Await SessionCheckAsync()

    '{"Make temp collections"}
    For Each htItem As Supplier_Company In sdsCompanies.DeletedItems
      ' Never-uploaded records are skipped here as in SaveCompanies.
      If Not htItem.IsNew Then
        lstDeleted.Add(htItem)
      End If
    Next
    For Each htItem As Supplier_Company In sdsCompanies
      If htItem.IsNew Or htItem.IsDirty Then
        lstUpdated.Add(htItem)
      End If
    Next

    '{"Delete removed items from cloud"}
    If lstDeleted.Count > 0 Then
      lngProcessedRecords = 0
      ReportProgress("Deleting companies", lngProcessedRecords, lstDeleted.Count)
      For Each htItem As Supplier_Company In lstDeleted
        lstDeleteBatch.Add(htItem.CompanyID)
        ' The same threshold test as the synchronous save, so batch contents and sizes match for
        ' the same input.
        If lstDeleteBatch.Count >= Me.BatchSizeCompanyUpload Then
          Await CompanyDeleteListAsync(lstDeleteBatch)
          lngProcessedRecords += lstDeleteBatch.Count
          lstDeleteBatch.Clear()
          ReportProgress("Deleting companies", lngProcessedRecords, lstDeleted.Count)
        End If
      Next
      If lstDeleteBatch.Count > 0 Then
        Await CompanyDeleteListAsync(lstDeleteBatch)
        lngProcessedRecords += lstDeleteBatch.Count
        lstDeleteBatch.Clear()
        ReportProgress("Deleting companies", lngProcessedRecords, lstDeleted.Count)
      End If
      ' Reached only if every awaited delete batch completed.
      sdsCompanies.DeletedItems.Clear()
    End If

    '{"Upload changes to the cloud"}
    If lstUpdated.Count > 0 Then
      lngProcessedRecords = 0
      ReportProgress("Uploading companies", lngProcessedRecords, lstUpdated.Count)
      For Each htItem As Supplier_Company In lstUpdated
        lstUploadBatch.Add(htItem)
        If lstUploadBatch.Count >= Me.BatchSizeCompanyUpload Then
          ' Each awaited upload finishes before lngProcessedRecords counts it, so progress never
          ' runs ahead of confirmed calls.
          Await CompanyUploadListAsync(lstUploadBatch)
          lngProcessedRecords += lstUploadBatch.Count
          lstUploadBatch.Clear()
          ReportProgress("Uploading companies", lngProcessedRecords, lstUpdated.Count)
        End If
      Next
      If lstUploadBatch.Count > 0 Then
        Await CompanyUploadListAsync(lstUploadBatch)
        lngProcessedRecords += lstUploadBatch.Count
        lstUploadBatch.Clear()
        ReportProgress("Uploading companies", lngProcessedRecords, lstUpdated.Count)
      End If
    End If
  End Function

  ''' <summary>
  ''' Pages through products like LoadCompanies, passing blnIncludeImage unchanged to every page
  ''' request and using BatchSizeProductDownload as the page size.
  ''' </summary>
  Public Function LoadProducts(Optional ByVal blnIncludeImage As Boolean = False) As SMSDataSource(Of Supplier_Product)
    Dim sdsResult As New SMSDataSource(Of Supplier_Product)
    Dim lngProcessedRecords As Integer
    Dim lngTotalRecords As Integer
    Dim lngLastID As Integer
    Dim lstItems As List(Of Supplier_Product)

    '{"Checking session"}
    SessionCheck()

    '{"Getting product count"}
    ReportProgress("Getting product count", -1, -1)
    ' Serves only as the progress total, as in LoadCompanies.
    lngTotalRecords = ProductGetCount()

    '{"Downloading products"}
    ReportProgress("Downloading products", lngProcessedRecords, lngTotalRecords)
    Do
      ' lngLastID is 0 on the first pass and is then the highest ProductID seen so far.
      lstItems = ProductGetList(blnIncludeImage, Me.BatchSizeProductDownload, lngLastID)
      For Each htItem As Supplier_Product In lstItems
        htItem.IsNew = False
        htItem.IsDirty = False
        sdsResult.Add(htItem)
        ' Math.Max holds the highest ProductID even if a page arrives out of order.
        lngLastID = Math.Max(lngLastID, htItem.ProductID)
      Next
      lngProcessedRecords += lstItems.Count
      ' Raises the shown total to the processed count if more products arrived than counted.
      ReportProgress("Downloading products", lngProcessedRecords, Math.Max(lngProcessedRecords, lngTotalRecords))
    Loop Until lstItems.Count = 0

    Return sdsResult
  End Function
  ''' <summary>
  ''' Sends removed products as delete batches and then new or dirty products as upload batches, all
  ''' sized by BatchSizeProductUpload.
  ''' </summary>
  Public Sub SaveProducts(ByVal sdsProducts As SMSDataSource(Of Supplier_Product))
    Dim lstDeleted As New List(Of Supplier_Product)
    Dim lstUpdated As New List(Of Supplier_Product)
    Dim lstDeleteBatch As New List(Of Integer)
    Dim lstUploadBatch As New List(Of Supplier_Product)
    Dim lngProcessedRecords As Integer

    '{"Checking session"}
    SessionCheck()

    '{"Make temp collections"}
    For Each htItem As Supplier_Product In sdsProducts.DeletedItems
      ' A product that was added and removed before any save needs no delete request.
      If Not htItem.IsNew Then
        lstDeleted.Add(htItem)
      End If
    Next
    For Each htItem As Supplier_Product In sdsProducts
      ' Either flag selects the product for ProductUploadList.
      If htItem.IsNew Or htItem.IsDirty Then
        lstUpdated.Add(htItem)
      End If
    Next

    '{"Delete removed items from cloud"}
    If lstDeleted.Count > 0 Then
      lngProcessedRecords = 0
      '{"Deleting products"}
      ReportProgress("Deleting products", lngProcessedRecords, lstDeleted.Count)
      ' Product IDs are collected and flushed at the batch size; with size 20 and 41 deletions,
      ' this sends 20, 20 and then 1.
      For Each htItem As Supplier_Product In lstDeleted
        lstDeleteBatch.Add(htItem.ProductID)
        If lstDeleteBatch.Count >= Me.BatchSizeProductUpload Then
          ProductDeleteList(lstDeleteBatch)
          lngProcessedRecords += lstDeleteBatch.Count
          lstDeleteBatch.Clear()
          ReportProgress("Deleting products", lngProcessedRecords, lstDeleted.Count)
        End If
      Next
      ' Sends the remainder left by the loop.
      If lstDeleteBatch.Count > 0 Then
        ProductDeleteList(lstDeleteBatch)
        lngProcessedRecords += lstDeleteBatch.Count
        lstDeleteBatch.Clear()
        ReportProgress("Deleting products", lngProcessedRecords, lstDeleted.Count)
      End If
      ' Cleared only once all delete batches have gone out without throwing.
      sdsProducts.DeletedItems.Clear()
    End If

    '{"Upload changes to the cloud"}
    If lstUpdated.Count > 0 Then
      lngProcessedRecords = 0
      ReportProgress("Uploading products", lngProcessedRecords, lstUpdated.Count)
      ' Whole product objects are batched the same way and posted through ProductUploadList.
      For Each htItem As Supplier_Product In lstUpdated
        lstUploadBatch.Add(htItem)
        If lstUploadBatch.Count >= Me.BatchSizeProductUpload Then
          ProductUploadList(lstUploadBatch)
          lngProcessedRecords += lstUploadBatch.Count
          lstUploadBatch.Clear()
          ReportProgress("Uploading products", lngProcessedRecords, lstUpdated.Count)
        End If
      Next
      ' Flushes the final partial upload batch.
      If lstUploadBatch.Count > 0 Then
        ProductUploadList(lstUploadBatch)
        lngProcessedRecords += lstUploadBatch.Count
        lstUploadBatch.Clear()
        ReportProgress("Uploading products", lngProcessedRecords, lstUpdated.Count)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Awaited counterpart of LoadProducts with the same paging and flag clearing.
  ''' </summary>
  Public Async Function LoadProductsAsync(Optional ByVal blnIncludeImage As Boolean = False) As Task(Of SMSDataSource(Of Supplier_Product))
    Dim sdsResult As New SMSDataSource(Of Supplier_Product)
    Dim lngProcessedRecords As Integer
    Dim lngTotalRecords As Integer
    Dim lngLastID As Integer
    Dim lstItems As List(Of Supplier_Product)

    '{"Checking session"}
    Await SessionCheckAsync()

    '{"Getting product count"}
    ReportProgress("Getting product count", -1, -1)
    ' The count is awaited before any page is requested, so the first progress message already has
    ' a total.
    lngTotalRecords = Await ProductGetCountAsync()

    '{"Downloading products"}
    ReportProgress("Downloading products", lngProcessedRecords, lngTotalRecords)
    Do
      ' Each page is awaited before the next LastID is computed.
      lstItems = Await ProductGetListAsync(blnIncludeImage, Me.BatchSizeProductDownload, lngLastID)
      For Each htItem As Supplier_Product In lstItems
        htItem.IsNew = False
        htItem.IsDirty = False
        sdsResult.Add(htItem)
        lngLastID = Math.Max(lngLastID, htItem.ProductID)
      Next
      lngProcessedRecords += lstItems.Count
      ReportProgress("Downloading products", lngProcessedRecords, Math.Max(lngProcessedRecords, lngTotalRecords))
    Loop Until lstItems.Count = 0

    Return sdsResult
  End Function
  ''' <summary>
  ''' Awaited counterpart of SaveProducts: all delete batches complete before uploads begin.
  ''' </summary>
  Public Async Function SaveProductsAsync(ByVal sdsProducts As SMSDataSource(Of Supplier_Product)) As Task
    Dim lstDeleted As New List(Of Supplier_Product)
    Dim lstUpdated As New List(Of Supplier_Product)
    Dim lstDeleteBatch As New List(Of Integer)
    Dim lstUploadBatch As New List(Of Supplier_Product)
    Dim lngProcessedRecords As Integer

    '{"Checking session"}
    Await SessionCheckAsync()

    '{"Make temp collections"}
    For Each htItem As Supplier_Product In sdsProducts.DeletedItems
      ' Products still marked new are not sent for deletion.
      If Not htItem.IsNew Then
        lstDeleted.Add(htItem)
      End If
    Next
    For Each htItem As Supplier_Product In sdsProducts
      If htItem.IsNew Or htItem.IsDirty Then
        lstUpdated.Add(htItem)
      End If
    Next

    '{"Delete removed items from cloud"}
    If lstDeleted.Count > 0 Then
      lngProcessedRecords = 0
      ReportProgress("Deleting products", lngProcessedRecords, lstDeleted.Count)
      ' Batches are cut at BatchSizeProductUpload, exactly as in SaveProducts.
      For Each htItem As Supplier_Product In lstDeleted
        lstDeleteBatch.Add(htItem.ProductID)
        If lstDeleteBatch.Count >= Me.BatchSizeProductUpload Then
          Await ProductDeleteListAsync(lstDeleteBatch)
          lngProcessedRecords += lstDeleteBatch.Count
          lstDeleteBatch.Clear()
          ReportProgress("Deleting products", lngProcessedRecords, lstDeleted.Count)
        End If
      Next
      If lstDeleteBatch.Count > 0 Then
        Await ProductDeleteListAsync(lstDeleteBatch)
        lngProcessedRecords += lstDeleteBatch.Count
        lstDeleteBatch.Clear()
        ReportProgress("Deleting products", lngProcessedRecords, lstDeleted.Count)
      End If
      ' Left untouched if any awaited delete batch throws.
      sdsProducts.DeletedItems.Clear()
    End If

    '{"Upload changes to the cloud"}
    If lstUpdated.Count > 0 Then
      lngProcessedRecords = 0
      ReportProgress("Uploading products", lngProcessedRecords, lstUpdated.Count)
      ' Uploads run one awaited batch at a time through ProductUploadListAsync.
      For Each htItem As Supplier_Product In lstUpdated
        lstUploadBatch.Add(htItem)
        If lstUploadBatch.Count >= Me.BatchSizeProductUpload Then
          Await ProductUploadListAsync(lstUploadBatch)
          lngProcessedRecords += lstUploadBatch.Count
          lstUploadBatch.Clear()
          ReportProgress("Uploading products", lngProcessedRecords, lstUpdated.Count)
        End If
      Next
      If lstUploadBatch.Count > 0 Then
        Await ProductUploadListAsync(lstUploadBatch)
        lngProcessedRecords += lstUploadBatch.Count
        lstUploadBatch.Clear()
        ReportProgress("Uploading products", lngProcessedRecords, lstUpdated.Count)
      End If
    End If
  End Function

  ''' <summary>
  ''' Reads all order templates in one call without paging, so only the single progress message with
  ''' -1 counts is reported.
  ''' </summary>
  Public Function LoadOrderTemplates() As SMSDataSource(Of Supplier_OrderTemplate)
    Dim sdsResult As New SMSDataSource(Of Supplier_OrderTemplate)
    Dim lstItems As List(Of Supplier_OrderTemplate)

    '{"Checking session"}
    SessionCheck()

    '{"Getting order templates"}
    ReportProgress("Getting order templates", -1, -1)
    lstItems = OrderTemplateGetList()
    ' Each template is added first, and then it and each of its nested items are marked neither
    ' new nor dirty, so SaveOrderTemplates will not select them until they change.
    For Each sotItem As Supplier_OrderTemplate In lstItems
      sdsResult.Add(sotItem)
      For Each sotiItem As Supplier_OrderTemplateItem In sotItem.OrderTemplateItems
        sotiItem.IsNew = False
        sotiItem.IsDirty = False
      Next
      sotItem.IsNew = False
      sotItem.IsDirty = False
    Next

    Return sdsResult
  End Function
  ''' <summary>
  ''' Uses the same delete-then-upload batching as SaveCompanies, sized by
  ''' BatchSizeOrderTemplateUpload. Only each template's own IsNew and IsDirty are tested; the flags
  ''' on nested items are not read here.
  ''' </summary>
  Public Sub SaveOrderTemplates(ByVal sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate))
    Dim lstDeleted As New List(Of Supplier_OrderTemplate)
    Dim lstUpdated As New List(Of Supplier_OrderTemplate)
    Dim lstDeleteBatch As New List(Of Integer)
    Dim lstUploadBatch As New List(Of Supplier_OrderTemplate)
    Dim lngProcessedRecords As Integer

    '{"Checking session"}
    SessionCheck()

    '{"Make temp collections"}
    For Each htItem As Supplier_OrderTemplate In sdsOrderTemplates.DeletedItems
      ' Templates never uploaded are dropped without a delete request.
      If Not htItem.IsNew Then
        lstDeleted.Add(htItem)
      End If
    Next
    For Each htItem As Supplier_OrderTemplate In sdsOrderTemplates
      If htItem.IsNew Or htItem.IsDirty Then
        lstUpdated.Add(htItem)
      End If
    Next

    '{"Delete removed items from cloud"}
    If lstDeleted.Count > 0 Then
      lngProcessedRecords = 0
      '{"Deleting order templates"}
      ReportProgress("Deleting order templates", lngProcessedRecords, lstDeleted.Count)
      For Each htItem As Supplier_OrderTemplate In lstDeleted
        ' Template IDs are sent in batches to ordertemplates/deletelist through
        ' OrderTemplateDeleteList.
        lstDeleteBatch.Add(htItem.OrderTemplateID)
        If lstDeleteBatch.Count >= Me.BatchSizeOrderTemplateUpload Then
          OrderTemplateDeleteList(lstDeleteBatch)
          lngProcessedRecords += lstDeleteBatch.Count
          lstDeleteBatch.Clear()
          ReportProgress("Deleting order templates", lngProcessedRecords, lstDeleted.Count)
        End If
      Next
      ' Sends the last partial delete batch.
      If lstDeleteBatch.Count > 0 Then
        OrderTemplateDeleteList(lstDeleteBatch)
        lngProcessedRecords += lstDeleteBatch.Count
        lstDeleteBatch.Clear()
        ReportProgress("Deleting order templates", lngProcessedRecords, lstDeleted.Count)
      End If
      ' Cleared only after every delete batch has gone out.
      sdsOrderTemplates.DeletedItems.Clear()
    End If

    '{"Upload changes to the cloud"}
    If lstUpdated.Count > 0 Then
      lngProcessedRecords = 0
      '{"Uploading order templates"}
      ReportProgress("Uploading order templates", lngProcessedRecords, lstUpdated.Count)
      For Each htItem As Supplier_OrderTemplate In lstUpdated
        ' Collected templates are posted in batches to ordertemplates/list through
        ' OrderTemplateUploadList, not one at a time to the collection path.
        lstUploadBatch.Add(htItem)
        If lstUploadBatch.Count >= Me.BatchSizeOrderTemplateUpload Then
          OrderTemplateUploadList(lstUploadBatch)
          lngProcessedRecords += lstUploadBatch.Count
          lstUploadBatch.Clear()
          ReportProgress("Uploading order templates", lngProcessedRecords, lstUpdated.Count)
        End If
      Next
      ' Flushes the final partial upload batch.
      If lstUploadBatch.Count > 0 Then
        OrderTemplateUploadList(lstUploadBatch)
        lngProcessedRecords += lstUploadBatch.Count
        lstUploadBatch.Clear()
        ReportProgress("Uploading order templates", lngProcessedRecords, lstUpdated.Count)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Awaited counterpart of LoadOrderTemplates, with the same single list read and flag clearing.
  ''' </summary>
  Public Async Function LoadOrderTemplatesAsync() As Task(Of SMSDataSource(Of Supplier_OrderTemplate))
    Dim sdsResult As New SMSDataSource(Of Supplier_OrderTemplate)
    Dim lstItems As List(Of Supplier_OrderTemplate)

    '{"Checking session"}
    SessionCheck()

    '{"Getting order templates"}
    ReportProgress("Getting order templates", -1, -1)
    lstItems = Await OrderTemplateGetListAsync()
    ' As in LoadOrderTemplates, both the templates and their items are cleared after being added.
    For Each sotItem As Supplier_OrderTemplate In lstItems
      sdsResult.Add(sotItem)
      For Each sotiItem As Supplier_OrderTemplateItem In sotItem.OrderTemplateItems
        sotiItem.IsNew = False
        sotiItem.IsDirty = False
      Next
      sotItem.IsNew = False
      sotItem.IsDirty = False
    Next

    Return sdsResult
  End Function
  ''' <summary>
  ''' Awaited counterpart of SaveOrderTemplates, with deletes completing before any upload and
  ''' batches awaited one by one.
  ''' </summary>
  Public Async Function SaveOrderTemplatesAsync(ByVal sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate)) As Task
    Dim lstDeleted As New List(Of Supplier_OrderTemplate)
    Dim lstUpdated As New List(Of Supplier_OrderTemplate)
    Dim lstDeleteBatch As New List(Of Integer)
    Dim lstUploadBatch As New List(Of Supplier_OrderTemplate)
    Dim lngProcessedRecords As Integer

    '{"Checking session"}
    Await SessionCheckAsync()

    '{"Make temp collections"}
    For Each htItem As Supplier_OrderTemplate In sdsOrderTemplates.DeletedItems
      If Not htItem.IsNew Then
        lstDeleted.Add(htItem)
      End If
    Next
    For Each htItem As Supplier_OrderTemplate In sdsOrderTemplates
      If htItem.IsNew Or htItem.IsDirty Then
        lstUpdated.Add(htItem)
      End If
    Next

    '{"Delete removed items from cloud"}
    If lstDeleted.Count > 0 Then
      lngProcessedRecords = 0
      ReportProgress("Deleting order templates", lngProcessedRecords, lstDeleted.Count)
      For Each htItem As Supplier_OrderTemplate In lstDeleted
        lstDeleteBatch.Add(htItem.OrderTemplateID)
        ' Cut at BatchSizeOrderTemplateUpload as in the synchronous save.
        If lstDeleteBatch.Count >= Me.BatchSizeOrderTemplateUpload Then
          Await OrderTemplateDeleteListAsync(lstDeleteBatch)
          lngProcessedRecords += lstDeleteBatch.Count
          lstDeleteBatch.Clear()
          ReportProgress("Deleting order templates", lngProcessedRecords, lstDeleted.Count)
        End If
      Next
      If lstDeleteBatch.Count > 0 Then
        Await OrderTemplateDeleteListAsync(lstDeleteBatch)
        lngProcessedRecords += lstDeleteBatch.Count
        lstDeleteBatch.Clear()
        ReportProgress("Deleting order templates", lngProcessedRecords, lstDeleted.Count)
      End If
      ' Reached only when every awaited delete batch has completed.
      sdsOrderTemplates.DeletedItems.Clear()
    End If

    '{"Upload changes to the cloud"}
    If lstUpdated.Count > 0 Then
      lngProcessedRecords = 0
      ReportProgress("Uploading order templates", lngProcessedRecords, lstUpdated.Count)
      For Each htItem As Supplier_OrderTemplate In lstUpdated
        lstUploadBatch.Add(htItem)
        If lstUploadBatch.Count >= Me.BatchSizeOrderTemplateUpload Then
          ' Each batch is awaited before counting it and starting the next.
          Await OrderTemplateUploadListAsync(lstUploadBatch)
          lngProcessedRecords += lstUploadBatch.Count
          lstUploadBatch.Clear()
          ReportProgress("Uploading order templates", lngProcessedRecords, lstUpdated.Count)
        End If
      Next
      If lstUploadBatch.Count > 0 Then
        Await OrderTemplateUploadListAsync(lstUploadBatch)
        lngProcessedRecords += lstUploadBatch.Count
        lstUploadBatch.Clear()
        ReportProgress("Uploading order templates", lngProcessedRecords, lstUpdated.Count)
      End If
    End If
  End Function
#End Region

#Region "Data Methods"
  ''' <summary>
  ''' Posts a whole batch of companies to the collection path with no ID in it. SaveCompanies uses
  ''' this for new and changed records alike.
  ''' </summary>
  Public Sub CompanyUploadList(ByVal lstCompanies As List(Of Supplier_Company))
    PerformPost("v2/supplier/company", lstCompanies)
  End Sub
  ''' <summary>
  ''' Awaited form used by SaveCompaniesAsync for each upload batch.
  ''' </summary>
  Public Async Function CompanyUploadListAsync(ByVal lstCompanies As List(Of Supplier_Company)) As Task
    Await PerformPostAsync("v2/supplier/company", lstCompanies)
  End Function


  ''' <summary>
  ''' Posts a batch of products to the collection path; SaveProducts uses it for new and changed
  ''' products alike.
  ''' </summary>
  Public Sub ProductUploadList(ByVal lstProducts As List(Of Supplier_Product))
    PerformPost("v2/supplier/product", lstProducts)
  End Sub
  ''' <summary>
  ''' Awaited form used by SaveProductsAsync.
  ''' </summary>
  Public Async Function ProductUploadListAsync(ByVal lstProducts As List(Of Supplier_Product)) As Task
    Await PerformPostAsync("v2/supplier/product", lstProducts)
  End Function


  ''' <summary>
  ''' Sends the whole list to the shared inventory path through PerformPut, the same request method
  ''' that ProductInventoryUpload uses for one record.
  ''' </summary>
  Public Sub ProductInventoryUploadList(ByVal lstInventory As List(Of Supplier_Inventory))
    MyBase.PerformPut(Of List(Of Supplier_Inventory))("v2/supplier/product/inventory", lstInventory)
  End Sub
  ''' <summary>
  ''' Awaited form with the same path and list body.
  ''' </summary>
  Public Async Function ProductInventoryUploadListAsync(ByVal lstInventory As List(Of Supplier_Inventory)) As Task
    Await PerformPutAsync("v2/supplier/product/inventory", lstInventory)
  End Function

  ''' <summary>
  ''' Posts templates to the list subpath, which is separate from the collection path that
  ''' OrderTemplateUpload uses for a single template.
  ''' </summary>
  Public Sub OrderTemplateUploadList(ByVal lstOrderTemplates As List(Of Supplier_OrderTemplate))
    Me.PerformPost("v2/supplier/ordertemplates/list", lstOrderTemplates)
  End Sub
  ''' <summary>
  ''' Awaited form used by SaveOrderTemplatesAsync for each upload batch.
  ''' </summary>
  Public Async Function OrderTemplateUploadListAsync(ByVal lstOrderTemplates As List(Of Supplier_OrderTemplate)) As Task
    Await Me.PerformPostAsync("v2/supplier/ordertemplates/list", lstOrderTemplates)
  End Function
#End Region

End Class
