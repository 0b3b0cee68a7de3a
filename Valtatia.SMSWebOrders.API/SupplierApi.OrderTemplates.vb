' Downloads a supplier's order templates from the web API and sends local edits back to it.
' LoadOrderTemplatesAsync fetches all templates, clears their new and dirty flags, and wraps them
' in an SMSDataSource. SaveOrderTemplatesAsync takes that data source back. It first sends a
' remove request for each deleted template that had been saved, then a put request for each new or
' dirty one. Both public entry points check the session before any request. Each request carries
' m_strSessionKey and sets m_dtLastRequestUtc once it completes, and progress is reported as done
' over total counts.
#Disable Warning IDE0130 ' Namespace does not match folder structure
#Enable Warning IDE0130 ' Namespace does not match folder structure

Partial Public Class SupplierApi
    Implements IDisposable

    ''' <summary>
    ''' Templates come back with their flags already cleared by GetAllOrderTemplatesAsync, so a
    ''' freshly loaded data source has nothing pending to save.
    ''' </summary>
    Public Async Function LoadOrderTemplatesAsync() As Task(Of SMSDataSource(Of Supplier_OrderTemplate))

        Dim sdsOrderTemplates As New SMSDataSource(Of Supplier_OrderTemplate)
        Dim listOrderTemplates As List(Of Supplier_OrderTemplate)

        Await Me.CheckSessionAsync()

        Me.ReportProgress("Downloading order templates")

        listOrderTemplates = Await Me.GetAllOrderTemplatesAsync()

        For Each otOrderTemplate As Supplier_OrderTemplate In listOrderTemplates
            sdsOrderTemplates.Add(otOrderTemplate)
        Next

        Return sdsOrderTemplates

    End Function

    Public Async Function SaveOrderTemplatesAsync(sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate)) As Task

        Await Me.CheckSessionAsync()

        ' Deletions are sent before new and changed templates are uploaded.
        Await Me.SaveDeletedOrderTemplatesAsync(sdsOrderTemplates)

        Await Me.SaveChangedOrderTemplatesAsync(sdsOrderTemplates)

    End Function

    Private Async Function SaveDeletedOrderTemplatesAsync(sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate)) As Task

        ' Process deleted items first
        Dim listDeletedOrderTemplates As New List(Of Supplier_OrderTemplate)

        If sdsOrderTemplates.DeletedItems.Count > 0 Then
            For Each xitDeleted As Supplier_OrderTemplate In sdsOrderTemplates.DeletedItems
                If xitDeleted.IsNew = False Then
                    ' Don't deal with new items that haven't been saved
                    listDeletedOrderTemplates.Add(xitDeleted)
                End If
            Next
            Dim n As Integer = 0
            ' Progress starts at zero before the first request and rises by one after each; with
            ' three deletions the counts go 0, 1, 2, 3 of 3.
            Me.ReportProgress("Deleting order templates", n, listDeletedOrderTemplates.Count)
            For Each otOrderTemplate As Supplier_OrderTemplate In listDeletedOrderTemplates
                Await Me.RemoveOrderTemplateAsync(otOrderTemplate.OrderTemplateID)
                n += 1
                Me.ReportProgress("Deleting order templates", n, listDeletedOrderTemplates.Count)
            Next
            ' DeletedItems is cleared only after the loop finishes. If an awaited remove throws,
            ' the list is kept, so a later save sends every remove again, including ones that
            ' already went through.
            sdsOrderTemplates.DeletedItems.Clear()
        End If

    End Function

    Private Async Function SaveChangedOrderTemplatesAsync(sdsOrderTemplates As SMSDataSource(Of Supplier_OrderTemplate)) As Task
        ' Now process new and changed items
        Dim listSaveOrderTemplates As New List(Of Supplier_OrderTemplate)

        ' Put new or dirty items into list
        For Each otOrderTemplate As Supplier_OrderTemplate In sdsOrderTemplates
            ' Or, not OrElse, evaluates both flags, and a template is selected if either is True.
            If otOrderTemplate.IsNew = True Or otOrderTemplate.IsDirty = True Then
                listSaveOrderTemplates.Add(otOrderTemplate)
            End If
        Next
        ' With nothing new or dirty, no progress is reported and no request is made.
        If listSaveOrderTemplates.Count > 0 Then
            Dim n As Integer = 0
            Me.ReportProgress("Uploading order templates", n, listSaveOrderTemplates.Count)
            For Each otOrderTemplate As Supplier_OrderTemplate In listSaveOrderTemplates
                ' Save it
                Await Me.PutOrderTemplateAsync(otOrderTemplate)
                n += 1
                Me.ReportProgress("Uploading order templates", n, listSaveOrderTemplates.Count)
            Next
        End If
    End Function

    Private Async Function PutOrderTemplateAsync(sotOrderTemplate As Supplier_OrderTemplate) As Task
        Dim sotpReq As New SupplierOrderTemplatePutRequest
        sotpReq.SessionKey = m_strSessionKey
        sotpReq.OrderTemplate = sotOrderTemplate
        ' The whole template, with its items, goes in one put. The flags below are reset only
        ' after the await completes, so a request that throws leaves them set for the next save.
        Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "supplier/ordertemplate/put", sotpReq)
        m_dtLastRequestUtc = DateTime.UtcNow

        ' Loop thru items
        For Each xitItem As Supplier_OrderTemplateItem In sotOrderTemplate.OrderTemplateItems
            xitItem.IsNew = False
            xitItem.IsDirty = False
        Next

        ' Mark as no longer dirty
        sotOrderTemplate.IsNew = False
        sotOrderTemplate.IsDirty = False
    End Function

    Private Async Function GetAllOrderTemplatesAsync() As Task(Of List(Of Supplier_OrderTemplate))
        ' Get rows for type <Supplier_OrderTemplate>
        Dim sotgaReq As New SupplierOrderTemplateGetAllRequest
        sotgaReq.SessionKey = m_strSessionKey
        Dim sotgaResp As SupplierOrderTemplateGetAllResponse = Await ProcessAsync(Of SupplierOrderTemplateGetAllResponse)(
            m_strBaseUri, "supplier/ordertemplate/getall", sotgaReq)
        m_dtLastRequestUtc = DateTime.UtcNow
        ' Clearing flags on downloaded templates and their items keeps
        ' SaveChangedOrderTemplatesAsync from uploading them again unless they are edited.
        For Each xit As Supplier_OrderTemplate In sotgaResp.OrderTemplates
            For Each xitItem As Supplier_OrderTemplateItem In xit.OrderTemplateItems
                xitItem.IsNew = False
                xitItem.IsDirty = False
            Next
            ' Mark as no longer dirty
            xit.IsNew = False
            xit.IsDirty = False
        Next
        Return sotgaResp.OrderTemplates
    End Function
    Private Async Function RemoveOrderTemplateAsync(intOrderTemplateID As Integer) As Task
        Dim sotrReq As New SupplierOrderTemplateRemoveRequest
        sotrReq.SessionKey = m_strSessionKey
        sotrReq.OrderTemplateID = intOrderTemplateID
        ' Only the ID is sent, and the response is awaited as a plain ApiResponse that this method
        ' does not inspect.
        Await ProcessAsync(Of ApiResponse)(m_strBaseUri, "supplier/ordertemplate/remove", sotrReq)
        m_dtLastRequestUtc = DateTime.UtcNow
    End Function

End Class
#Disable Warning IDE0130 ' Namespace does not match folder structure
#Enable Warning IDE0130 ' Namespace does not match folder structure
