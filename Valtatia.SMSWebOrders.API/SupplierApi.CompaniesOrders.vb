'#####################################################################################################
'#####################################################################################################
'#####################################################################################################

Partial Public Class SupplierApi
    Implements IDisposable

#Region "Companies"

    '##################################################################################################

    Private Async Function SaveChangedCompaniesAsync(sdsCompanies As SMSDataSource(Of Supplier_Company)) As Task
        ' Gathers only companies flagged as new or edited, so unchanged rows from the data source
        ' are never sent back to the server.
        Dim lstCompanies As New List(Of Supplier_Company)
        For Each scCompany In sdsCompanies
            If scCompany.IsNew Or scCompany.IsDirty Then
                lstCompanies.Add(scCompany)
            End If
        Next
        ' With nothing to upload, the method returns without reporting any progress.
        If lstCompanies.Count <= 0 Then Return
        Dim intCurrentCount As Integer = 0
        ' Progress is reported once before the first upload and again after each one, so three
        ' companies give 0/3, 1/3, 2/3 and 3/3.
        ReportProgress("Uploading companies", intCurrentCount, lstCompanies.Count)
        For Each scCompany In lstCompanies
            ' Uploads run one at a time; if a put throws, the rest of the list is not sent and
            ' their flags stay set.
            Await PutCompanyAsync(scCompany)
            intCurrentCount += 1
            ReportProgress("Uploading companies", intCurrentCount, lstCompanies.Count)
        Next
    End Function

    '##################################################################################################

    Private Async Function PutCompanyAsync(scCompany As Supplier_Company) As Task
        Dim reqPutRequest As New SupplierCompanyPutRequest
        reqPutRequest.SessionKey = Me.m_strSessionKey
        reqPutRequest.Company = scCompany
        ' The response is not inspected here; only reaching the lines below marks the company as
        ' saved.
        Dim resPutResponse As ApiResponse = Await SupplierApi.ProcessAsync(Of ApiResponse)(Me.m_strBaseUri, "supplier/company/put", reqPutRequest)
        ' Records when the server was last contacted, and is updated only after the call returns.
        Me.m_dtLastRequestUtc = DateTime.UtcNow
        ' Prices travel inside the company request, so they are marked clean together with their
        ' company. If the put threw, these flags stay set and the company is uploaded again on the
        ' next save.
        For Each scCompanyPrice In scCompany.CompanyPrices
            scCompanyPrice.IsNew = False
            scCompanyPrice.IsDirty = False
        Next
        scCompany.IsNew = False
        scCompany.IsDirty = False
    End Function

    '##################################################################################################

    Private Async Function GetAllCountCompaniesAsync() As Task(Of Integer)
        ' Asks the server how many companies it holds for this session.
        Dim reqGetAllCountRequest As New SupplierCompanyGetAllCountRequest
        reqGetAllCountRequest.SessionKey = Me.m_strSessionKey
        Dim resGetAllCountResponse As SupplierCompanyGetAllCountResponse = Await SupplierApi.ProcessAsync(Of SupplierCompanyGetAllCountResponse)(Me.m_strBaseUri, "supplier/company/getallcount", reqGetAllCountRequest)
        Me.m_dtLastRequestUtc = DateTime.UtcNow
        Return resGetAllCountResponse.Count
    End Function

    '##################################################################################################

    Private Async Function GetAllLimitCompaniesAsync(intLimitCount As Integer, intLastID As Integer) As Task(Of (List(Of Supplier_Company), LastID As Integer))
        ' Passes the page size and the last ID to the server and hands back the server's LastID
        ' together with the company list.
        Dim reqGetAllLimitRequest As New SupplierCompanyGetAllLimitRequest
        reqGetAllLimitRequest.SessionKey = Me.m_strSessionKey
        reqGetAllLimitRequest.LimitCount = intLimitCount
        reqGetAllLimitRequest.LastID = intLastID
        Dim resGetAllLimitResponse As SupplierCompanyGetAllLimitResponse = Await SupplierApi.ProcessAsync(Of SupplierCompanyGetAllLimitResponse)(Me.m_strBaseUri, "supplier/company/getalllimit", reqGetAllLimitRequest)
        Me.m_dtLastRequestUtc = DateTime.UtcNow
        ' Downloaded companies and their prices are marked clean, so SaveChangedCompaniesAsync
        ' skips them unless they are edited afterwards.
        For Each scCompany In resGetAllLimitResponse.Companies
            For Each scCompanyPrice In scCompany.CompanyPrices
                scCompanyPrice.IsNew = False
                scCompanyPrice.IsDirty = False
            Next
            scCompany.IsNew = False
            scCompany.IsDirty = False
        Next
        Return (resGetAllLimitResponse.Companies, resGetAllLimitResponse.LastID)
    End Function

    '##################################################################################################

    Private Async Function RemoveCompanyAsync(intCompanyID As Integer) As Task
        ' Deletes one company on the server by its ID; the response is not read.
        Dim reqRemove As New SupplierCompanyRemoveRequest
        reqRemove.SessionKey = Me.m_strSessionKey
        reqRemove.CompanyID = intCompanyID
        Dim resRemove As ApiResponse = Await SupplierApi.ProcessAsync(Of ApiResponse)(Me.m_strBaseUri, "supplier/company/remove", reqRemove)
        Me.m_dtLastRequestUtc = DateTime.UtcNow
    End Function

    '##################################################################################################

#End Region

#Region "Orders"

    '##################################################################################################

    Public Async Function GetNewOrdersAsync() As Task(Of SMSDataSource(Of Supplier_Order))
        ' Unlike the private company methods, this public call checks the session itself before
        ' sending.
        Dim reqGetNewReques As New SupplierOrderGetNewRequest
        Await CheckSessionAsync()
        ReportProgress("Downloading orders")
        ' The session key is read only after CheckSessionAsync, so the request carries the key as
        ' it stands after the check.
        reqGetNewReques.SessionKey = Me.m_strSessionKey
        Dim resGetNewResponse As SupplierOrderGetNewResponse = Await SupplierApi.ProcessAsync(Of SupplierOrderGetNewResponse)(Me.m_strBaseUri, "supplier/order/getnew", reqGetNewReques)
        Me.m_dtLastRequestUtc = DateTime.UtcNow
        ' Orders and their items arrive marked clean, so they count as unchanged until the caller
        ' edits them.
        For Each soOrder In resGetNewResponse.Orders
            For Each oiItem In soOrder.OrderItems
                oiItem.IsNew = False
                oiItem.IsDirty = False
            Next
            soOrder.IsNew = False
            soOrder.IsDirty = False
        Next
        ' Returns the Orders collection taken from the response.
        Return resGetNewResponse.Orders
    End Function

    '##################################################################################################

    Public Async Function RemoveListOrderAsync(lstOrderIDs As List(Of Integer)) As Task
        Dim reqRemoveListRequest As New SupplierOrderRemoveListRequest
        ' Checks the session before the key is copied into the request, in the same order as
        ' GetNewOrdersAsync.
        Await CheckSessionAsync()
        ReportProgress("Deleting orders")
        reqRemoveListRequest.SessionKey = Me.m_strSessionKey
        ' The caller's list of IDs is sent as it is, in one request.
        reqRemoveListRequest.OrderIDs = lstOrderIDs
        Dim resRemoveResponse As ApiResponse = Await SupplierApi.ProcessAsync(Of ApiResponse)(Me.m_strBaseUri, "supplier/order/removelist", reqRemoveListRequest)
        ' Only the timestamp changes here; nothing from the response is read.
        Me.m_dtLastRequestUtc = DateTime.UtcNow
    End Function

    '##################################################################################################

#End Region

End Class

'#####################################################################################################
'#####################################################################################################
'#####################################################################################################
