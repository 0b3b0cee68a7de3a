' Synchronizes supplier orders, order templates and specials with a remote JSON service, using a
' session key held by the class. Load and get methods check the session, raise a progress event
' and fetch data through Process. They then clear IsNew and IsDirty on every downloaded object and
' its children, so change tracking starts clean. Save methods first remove deleted items that had
' already reached the server, then upload new or dirty items one at a time, raising progress
' before the first call and after each one. Every call goes through the shared Process helper and
' stamps m_dtLastRequestUtc only after it succeeds.
Imports System.Collections.Generic

Imports Newtonsoft.Json
Imports System.Net
Imports System.Text

Partial Public Class SupplierApi
    Implements IDisposable

    ''' <summary>
    ''' Unlike the public methods, this does not call CheckSession or report progress, so it relies
    ''' on its caller having a valid m_strSessionKey.
    ''' </summary>
    Private Sub RemoveCompany(intCompanyID As Integer)
        Dim objRequest As New SupplierCompanyRemoveRequest()
        objRequest.SessionKey = m_strSessionKey
        objRequest.CompanyID = intCompanyID
        Process(Of ApiResponse)(m_strBaseUri, "supplier/company/remove", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Returns the deserialized Orders collection itself rather than a copy, so the response must
    ''' contain an Orders collection, even an empty one.
    ''' </summary>
    Public Function GetNewOrders() As SMSDataSource(Of Supplier_Order)
        Dim objRequest As New SupplierOrderGetNewRequest()
        CheckSession()
        ReportProgress("Downloading orders")
        objRequest.SessionKey = m_strSessionKey
        Dim objResponse As SupplierOrderGetNewResponse = Process(Of SupplierOrderGetNewResponse)(m_strBaseUri, "supplier/order/getnew", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
        ' Each downloaded order and item is marked as neither new nor dirty, so later flags
        ' reflect only edits made after the download.
        For Each soOrder As Supplier_Order In objResponse.Orders
            For Each soiItem As Supplier_OrderItem In soOrder.OrderItems
                soiItem.IsNew = False
                soiItem.IsDirty = False
            Next
            soOrder.IsNew = False
            soOrder.IsDirty = False
        Next
        Return objResponse.Orders
    End Function

    ''' <summary>
    ''' Sends the whole ID list in a single request, so an empty list still makes one call to the
    ''' server.
    ''' </summary>
    Public Sub RemoveListOrder(lstOrderIDs As List(Of Integer))
        Dim objRequest As New SupplierOrderRemoveListRequest()
        CheckSession()
        ReportProgress("Deleting orders")
        objRequest.SessionKey = m_strSessionKey
        objRequest.OrderIDs = lstOrderIDs
        Process(Of ApiResponse)(m_strBaseUri, "supplier/order/removelist", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Copies the plain list into a fresh SMSDataSource, the collection type whose items and
    ''' DeletedItems the save methods read later.
    ''' </summary>
    Public Function LoadOrderTemplates() As SMSDataSource(Of Supplier_OrderTemplate)
        Dim lstOrderTemplates As List(Of Supplier_OrderTemplate)
        Dim sdsOrderTemplates As New SMSDataSource(Of Supplier_OrderTemplate)()
        CheckSession()
        ReportProgress("Downloading order templates")
        lstOrderTemplates = GetAllOrderTemplates()
        For Each sotOrderTemplate As Supplier_OrderTemplate In lstOrderTemplates
            sdsOrderTemplates.Add(sotOrderTemplate)
        Next
        Return sdsOrderTemplates
    End Function

    ''' <summary>
    ''' Deletions run before uploads. Because a failed call throws, an error during deletion stops
    ''' the method before anything is uploaded.
    ''' </summary>
    Public Sub SaveOrderTemplates(sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate))
        CheckSession()
        SaveDeletedOrderTemplates(sdsOrderTemplates)
        SaveChangedOrderTemplates(sdsOrderTemplates)
    End Sub

    Private Sub SaveDeletedOrderTemplates(sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate))
        Dim lstDeleted As New List(Of Supplier_OrderTemplate)()
        Dim intProgress As Integer
        ' With nothing deleted, no progress event is raised and no request is sent.
        If sdsOrderTemplates.DeletedItems.Count > 0 Then
            For Each sotOrderTemplate As Supplier_OrderTemplate In sdsOrderTemplates.DeletedItems
                ' A template that was never uploaded has no server copy, so it is left out of the
                ' removals but is still discarded when DeletedItems is cleared.
                If Not sotOrderTemplate.IsNew Then
                    lstDeleted.Add(sotOrderTemplate)
                End If
            Next
            ' Progress runs from 0 up to the number of removals. For example, 3 deleted templates
            ' of which 1 is new give the events 0/2, 1/2 and 2/2.
            ReportProgress("Deleting order templates", intProgress, lstDeleted.Count)
            For Each sotOrderTemplate As Supplier_OrderTemplate In lstDeleted
                RemoveOrderTemplate(sotOrderTemplate.OrderTemplateID)
                intProgress += 1
                ReportProgress("Deleting order templates", intProgress, lstDeleted.Count)
            Next
            ' DeletedItems is cleared only after every removal succeeds. If one fails, the list is
            ' kept, and a retry sends the removals that already succeeded again.
            sdsOrderTemplates.DeletedItems.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Only templates still in the collection are checked, so deleted ones are never uploaded here.
    ''' </summary>
    Private Sub SaveChangedOrderTemplates(sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate))
        Dim lstChanged As New List(Of Supplier_OrderTemplate)()
        Dim intProgress As Integer
        For Each sotOrderTemplate As Supplier_OrderTemplate In sdsOrderTemplates
            If sotOrderTemplate.IsNew Or sotOrderTemplate.IsDirty Then
                lstChanged.Add(sotOrderTemplate)
            End If
        Next
        ' With no new or dirty templates, no progress event is raised.
        If lstChanged.Count > 0 Then
            ReportProgress("Uploading order templates", intProgress, lstChanged.Count)
            For Each sotOrderTemplate As Supplier_OrderTemplate In lstChanged
                ' If one upload throws, the templates already sent stay clean and the rest keep
                ' their flags, so a retry resends only those.
                PutOrderTemplate(sotOrderTemplate)
                intProgress += 1
                ReportProgress("Uploading order templates", intProgress, lstChanged.Count)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends the whole template, including its items, in one request. The flags are cleared only
    ''' after Process returns, because Process throws when the call fails.
    ''' </summary>
    Private Sub PutOrderTemplate(sotOrderTemplate As Supplier_OrderTemplate)
        Dim objRequest As New SupplierOrderTemplatePutRequest()
        objRequest.SessionKey = m_strSessionKey
        objRequest.OrderTemplate = sotOrderTemplate
        Process(Of ApiResponse)(m_strBaseUri, "supplier/ordertemplate/put", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
        For Each sotiItem As Supplier_OrderTemplateItem In sotOrderTemplate.OrderTemplateItems
            sotiItem.IsNew = False
            sotiItem.IsDirty = False
        Next
        sotOrderTemplate.IsNew = False
        sotOrderTemplate.IsDirty = False
    End Sub

    ''' <summary>
    ''' Does not call CheckSession itself; LoadOrderTemplates does that before calling it.
    ''' </summary>
    Private Function GetAllOrderTemplates() As List(Of Supplier_OrderTemplate)
        Dim objRequest As New SupplierOrderTemplateGetAllRequest()
        objRequest.SessionKey = m_strSessionKey
        Dim objResponse As SupplierOrderTemplateGetAllResponse = Process(Of SupplierOrderTemplateGetAllResponse)(m_strBaseUri, "supplier/ordertemplate/getall", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
        For Each sotOrderTemplate As Supplier_OrderTemplate In objResponse.OrderTemplates
            For Each sotiItem As Supplier_OrderTemplateItem In sotOrderTemplate.OrderTemplateItems
                sotiItem.IsNew = False
                sotiItem.IsDirty = False
            Next
            sotOrderTemplate.IsNew = False
            sotOrderTemplate.IsDirty = False
        Next
        Return objResponse.OrderTemplates
    End Function

    ''' <summary>
    ''' Removes a template by its ID alone.
    ''' </summary>
    Private Sub RemoveOrderTemplate(intOrderTemplateID As Integer)
        Dim objRequest As New SupplierOrderTemplateRemoveRequest()
        objRequest.SessionKey = m_strSessionKey
        objRequest.OrderTemplateID = intOrderTemplateID
        Process(Of ApiResponse)(m_strBaseUri, "supplier/ordertemplate/remove", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Works the same way as LoadOrderTemplates, but for specials and their products.
    ''' </summary>
    Public Function LoadSpecials() As SMSDataSource(Of Supplier_Special)
        Dim lstSpecials As List(Of Supplier_Special)
        Dim sdsSpecials As New SMSDataSource(Of Supplier_Special)()
        CheckSession()
        ReportProgress("Downloading specials")
        lstSpecials = GetAllSpecials()
        For Each sSpecial As Supplier_Special In lstSpecials
            sdsSpecials.Add(sSpecial)
        Next
        Return sdsSpecials
    End Function

    ''' <summary>
    ''' Follows the same order as SaveOrderTemplates: deletions are sent first, then new or dirty
    ''' specials are uploaded.
    ''' </summary>
    Public Sub SaveSpecials(sdsSpecials As SMSDataSource(Of Supplier_Special))
        CheckSession()
        SaveDeletedSpecials(sdsSpecials)
        SaveChangedSpecials(sdsSpecials)
    End Sub

    Private Sub SaveDeletedSpecials(sdsSpecials As SMSDataSource(Of Supplier_Special))
        Dim lstDeleted As New List(Of Supplier_Special)()
        Dim intProgress As Integer
        If sdsSpecials.DeletedItems.Count > 0 Then
            For Each sSpecial As Supplier_Special In sdsSpecials.DeletedItems
                ' Specials that are still new have never been uploaded, so they are skipped but
                ' still discarded by the Clear that follows the loop.
                If Not sSpecial.IsNew Then
                    lstDeleted.Add(sSpecial)
                End If
            Next
            ReportProgress("Deleting specials", intProgress, lstDeleted.Count)
            For Each sSpecial As Supplier_Special In lstDeleted
                RemoveSpecial(sSpecial.SpecialID)
                intProgress += 1
                ReportProgress("Deleting specials", intProgress, lstDeleted.Count)
            Next
            ' Cleared only after every removal succeeds, so a failure leaves the deleted list in
            ' place for a retry.
            sdsSpecials.DeletedItems.Clear()
        End If
    End Sub

    Private Sub SaveChangedSpecials(sdsCompanies As SMSDataSource(Of Supplier_Special))
        Dim lstChanged As New List(Of Supplier_Special)()
        Dim intProgress As Integer
        ' Only specials still held in the source are tested for upload, so deleted ones are not
        ' uploaded here.
        For Each sSpecial As Supplier_Special In sdsCompanies
            If sSpecial.IsNew Or sSpecial.IsDirty Then
                lstChanged.Add(sSpecial)
            End If
        Next
        If lstChanged.Count > 0 Then
            ReportProgress("Uploading specials", intProgress, lstChanged.Count)
            For Each sSpecial As Supplier_Special In lstChanged
                PutSpecial(sSpecial)
                intProgress += 1
                ReportProgress("Uploading specials", intProgress, lstChanged.Count)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uploads the special together with its Products, then marks the special and each product as
    ''' clean.
    ''' </summary>
    Private Sub PutSpecial(sSpecial As Supplier_Special)
        Dim objRequest As New SupplierSpecialPutRequest()
        objRequest.SessionKey = m_strSessionKey
        objRequest.Special = sSpecial
        Process(Of ApiResponse)(m_strBaseUri, "supplier/special/put", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
        For Each sspProduct As Supplier_SpecialProduct In sSpecial.Products
            sspProduct.IsNew = False
            sspProduct.IsDirty = False
        Next
        sSpecial.IsNew = False
        sSpecial.IsDirty = False
    End Sub

    ''' <summary>
    ''' Clears the tracking flags on each downloaded special and its products before handing the
    ''' list to LoadSpecials.
    ''' </summary>
    Private Function GetAllSpecials() As List(Of Supplier_Special)
        Dim objRequest As New SupplierSpecialGetAllRequest()
        objRequest.SessionKey = m_strSessionKey
        Dim objResponse As SupplierSpecialGetAllResponse = Process(Of SupplierSpecialGetAllResponse)(m_strBaseUri, "supplier/special/getall", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
        For Each sSpecial As Supplier_Special In objResponse.Specials
            For Each sspProduct As Supplier_SpecialProduct In sSpecial.Products
                sspProduct.IsNew = False
                sspProduct.IsDirty = False
            Next
            sSpecial.IsNew = False
            sSpecial.IsDirty = False
        Next
        Return objResponse.Specials
    End Function

    ''' <summary>
    ''' Removes a special by its ID alone.
    ''' </summary>
    Private Sub RemoveSpecial(intSpecialID As Integer)
        Dim objRequest As New SupplierSpecialRemoveRequest()
        objRequest.SessionKey = m_strSessionKey
        objRequest.SpecialID = intSpecialID
        Process(Of ApiResponse)(m_strBaseUri, "supplier/special/remove", objRequest)
        m_dtLastRequestUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Constraining T to ApiResponse lets the method read Success and the error fields on any
    ''' response type. Making it Shared means the caller must pass the base URI, and the caller
    ''' stamps the request time.
    ''' </summary>
    Private Shared Function Process(Of T As ApiResponse)(strBaseUri As String, strPath As String, objRequest As Object) As T
        If Not strBaseUri.EndsWith("/") AndAlso Not strBaseUri.EndsWith("\") Then
            strBaseUri &= "/"
        End If
        Dim objResponse As T
        ' The same JsonConfig settings are used to serialize the request and to deserialize the
        ' response, so both sides use the same property and value formats.
        Dim strRequest As String = JsonConvert.SerializeObject(objRequest, JsonConfig.GetSettings())
        Dim bytRequest As Byte() = Encoding.UTF8.GetBytes(strRequest)
        Dim bytResponse As Byte()
        Using wcClient As New TimeoutWebClient()
            wcClient.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            wcClient.Encoding = Encoding.UTF8
            wcClient.Timeout = TimeSpan.FromMinutes(30)
            ' WebClient.UploadData sends the bytes with POST. A transport or HTTP error throws
            ' here, before any response is read.
            bytResponse = wcClient.UploadData(New Uri(New Uri(strBaseUri), strPath), bytRequest)
        End Using
        ' Failures that the service reports inside a successful HTTP response are detected only
        ' through the Success field of the deserialized body.
        objResponse = JsonConvert.DeserializeObject(Of T)(Encoding.UTF8.GetString(bytResponse), JsonConfig.GetSettings())
        If Not objResponse.Success Then
            ' Turns a reported failure into an ApiException carrying the service's error type and
            ' message, so callers never receive a response with Success set to False.
            Throw New ApiException(objResponse.ErrorType, objResponse.ErrorMessage)
        End If
        Return objResponse
    End Function

    Private Sub ReportProgress(strOperation As String)
        ' Passes -1 for both the current and maximum values, marking a step that has no known
        ' count.
        RaiseEvent OperationProgress(Me, New OperationProgressEventArgs(strOperation, -1, -1))
    End Sub

    Private Sub ReportProgress(strOperation As String, intProgress As Integer, intProgressMax As Integer)
        RaiseEvent OperationProgress(Me, New OperationProgressEventArgs(strOperation, intProgress, intProgressMax))
    End Sub

    ''' <summary>
    ''' Close runs only when Dispose is called explicitly. The flag is set in every case, so later
    ''' calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing Then
                Close()
            End If
        End If
        m_blnDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Base class for every response shape. Process reads Success, ErrorType and ErrorMessage from
    ''' it after deserializing.
    ''' </summary>
    Private Class ApiResponse

        Public Property Success As Boolean
        Public Property ErrorType As String
        Public Property ErrorMessage As String
    End Class

    ''' <summary>
    ''' The only request shown without a SessionKey. It carries the API credentials used to obtain
    ''' the key that SupplierSessionOpenResponse returns.
    ''' </summary>
    Private Class SupplierSessionOpenRequest

        Public Property ApiKey As String
        Public Property ApiPassword As String
    End Class

    Private Class SupplierSessionOpenResponse
        Inherits ApiResponse

        Public Property SessionKey As String
    End Class

    Private Class SupplierSessionCheckRequest

        Public Property SessionKey As String
    End Class

    Private Class SupplierSessionCloseRequest

        Public Property SessionKey As String
    End Class

    ''' <summary>
    ''' Each entity has request and response shapes for put, put-all, get, get-all, remove and
    ''' remove-list. Their property names become JSON field names, subject to the JsonConfig
    ''' settings.
    ''' </summary>
    Private Class SupplierUnitOfMeasurePutRequest

        Public Property SessionKey As String
        Public Property UnitOfMeasure As Supplier_UnitOfMeasure
    End Class

    Private Class SupplierUnitOfMeasurePutAllRequest

        Public Property SessionKey As String
        Public Property UnitsOfMeasure As List(Of Supplier_UnitOfMeasure)
    End Class

    ''' <summary>
    ''' Get and remove requests identify a single record by its integer ID; the list variants carry
    ''' a list of IDs.
    ''' </summary>
    Private Class SupplierUnitOfMeasureGetRequest

        Public Property SessionKey As String
        Public Property UnitOfMeasureID As Integer
    End Class

    Private Class SupplierUnitOfMeasureGetResponse
        Inherits ApiResponse

        Public Property UnitOfMeasure As Supplier_UnitOfMeasure
    End Class

    Private Class SupplierUnitOfMeasureGetAllRequest

        Public Property SessionKey As String
    End Class

    Private Class SupplierUnitOfMeasureGetAllResponse
        Inherits ApiResponse

        Public Property UnitsOfMeasure As List(Of Supplier_UnitOfMeasure)
    End Class

    Private Class SupplierUnitOfMeasureRemoveRequest

        Public Property SessionKey As String
        Public Property UnitOfMeasureID As Integer
    End Class

    Private Class SupplierUnitOfMeasureRemoveListRequest

        Public Property SessionKey As String
        Public Property UnitOfMeasureIDs As List(Of Integer)
    End Class

    Private Class SupplierPriceListPutRequest

        Public Property SessionKey As String
        Public Property PriceList As Supplier_PriceList
    End Class

    Private Class SupplierPriceListPutAllRequest

        Public Property SessionKey As String
        Public Property PriceLists As List(Of Supplier_PriceList)
    End Class

    Private Class SupplierPriceListGetRequest

        Public Property SessionKey As String
        Public Property PriceListID As Integer
    End Class

    Private Class SupplierPriceListGetResponse
        Inherits ApiResponse

        Public Property PriceList As Supplier_PriceList
    End Class

    Private Class SupplierPriceListGetAllRequest

        Public Property SessionKey As String
    End Class

    Private Class SupplierPriceListGetAllResponse
        Inherits ApiResponse

        Public Property PriceLists As List(Of Supplier_PriceList)
    End Class

    Private Class SupplierPriceListRemoveRequest

        Public Property SessionKey As String
        Public Property PriceListID As Integer
    End Class

    Private Class SupplierPriceListRemoveListRequest

        Public Property SessionKey As String
        Public Property PriceListIDs As List(Of Integer)
    End Class

    Partial Private Class SupplierProductPutRequest

        Public Property SessionKey As String
    End Class
End Class
