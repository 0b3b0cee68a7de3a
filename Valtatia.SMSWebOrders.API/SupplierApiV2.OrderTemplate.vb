' Maps order template operations to paths under v2/supplier/ordertemplates and passes them to the
' base class's request methods, with an awaited Async twin for each. Unlike companies and
' products, a single template is uploaded to the collection path with no ID in it. The list read
' takes no Limit or LastID, so LoadOrderTemplates reads all templates in one call.
Partial Public Class SupplierApiV2

#Region "Order Template"
  Public Function OrderTemplateGetList() As List(Of Supplier_OrderTemplate)
    Return PerformGet(Of List(Of Supplier_OrderTemplate))("v2/supplier/ordertemplates")
  End Function
  Public Function OrderTemplateGet(ByVal intOrderTemplateID As Integer) As Supplier_OrderTemplate
    Return PerformGet(Of Supplier_OrderTemplate)("v2/supplier/ordertemplates/" & intOrderTemplateID)
  End Function
  ''' <summary>
  ''' Posts to the collection path without an ID, so the path does not identify which template is
  ''' meant; only the body carries it.
  ''' </summary>
  Public Sub OrderTemplateUpload(ByVal sotOrderTemplate As Supplier_OrderTemplate)
    PerformPost("v2/supplier/ordertemplates", sotOrderTemplate)
  End Sub
  Public Sub OrderTemplateDelete(ByVal intOrderTemplateID As Integer)
    MyBase.PerformDelete("v2/supplier/ordertemplates/" & intOrderTemplateID)
  End Sub
  ''' <summary>
  ''' SaveOrderTemplates calls this with batches of at most BatchSizeOrderTemplateUpload IDs.
  ''' </summary>
  Public Sub OrderTemplateDeleteList(ByVal lstOrderTemplateIDs As List(Of Integer))
    MyBase.PerformPost("v2/supplier/ordertemplates/deletelist", lstOrderTemplateIDs)
  End Sub
#End Region

#Region "Order Template Async"
  Public Async Function OrderTemplateGetListAsync() As Task(Of List(Of Supplier_OrderTemplate))
    Return Await PerformGetAsync(Of List(Of Supplier_OrderTemplate))("v2/supplier/ordertemplates")
  End Function
  Public Async Function OrderTemplateGetAsync(ByVal intOrderTemplateID As Integer) As Task(Of Supplier_OrderTemplate)
    Return Await PerformGetAsync(Of Supplier_OrderTemplate)("v2/supplier/ordertemplates/" & intOrderTemplateID)
  End Function
  ''' <summary>
  ''' Same path and body as OrderTemplateUpload, awaited.
  ''' </summary>
  Public Async Function OrderTemplateUploadAsync(ByVal sotOrderTemplate As Supplier_OrderTemplate) As Task
    Await PerformPostAsync("v2/supplier/ordertemplates", sotOrderTemplate)
  End Function
  Public Async Function OrderTemplateDeleteAsync(ByVal intOrderTemplateID As Integer) As Task
    Await PerformDeleteAsync("v2/supplier/ordertemplates/" & intOrderTemplateID)
  End Function
  ''' <summary>
  ''' Awaited form used by SaveOrderTemplatesAsync for each delete batch.
  ''' </summary>
  Public Async Function OrderTemplateDeleteListAsync(ByVal lstOrderTemplateIDs As List(Of Integer)) As Task
    Await PerformPostAsync("v2/supplier/ordertemplates/deletelist", lstOrderTemplateIDs)
  End Function
#End Region

End Class
