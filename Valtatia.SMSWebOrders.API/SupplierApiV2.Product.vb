' Maps product and inventory operations to paths under v2/supplier/product and passes them to the
' base class's request methods, with an awaited Async twin for each. Every product read that takes
' blnIncludeImage sends it as IncludeImage. Limit and LastID are added only when given, which lets
' LoadProducts page by the last ProductID seen. Inventory has its own subpaths: a list at
' product/inventory and one record at product/{ID}/inventory, both written with PerformPut rather
' than PerformPost.
Partial Public Class SupplierApiV2

#Region "Product"
  Public Function ProductGetCount() As Integer
    Return PerformGet(Of Integer)("v2/supplier/product/count")
  End Function
  ''' <summary>
  ''' IncludeImage is added first and unconditionally, so the array holds one to three parameters.
  ''' For example, False with intLimit 500 and intLastID 1200 gives IncludeImage, Limit and LastID
  ''' in that order.
  ''' </summary>
  Public Function ProductGetList(ByVal blnIncludeImage As Boolean, Optional ByVal intLimit As Integer? = Nothing, Optional ByVal intLastID As Integer? = Nothing) As List(Of Supplier_Product)
    Dim lstParamList As New List(Of Param)
    lstParamList.Add(New Param("IncludeImage", blnIncludeImage))
    If intLimit.HasValue Then lstParamList.Add(New Param("Limit", intLimit.Value))
    If intLastID.HasValue Then lstParamList.Add(New Param("LastID", intLastID.Value))
    Return PerformGet(Of List(Of Supplier_Product))("v2/supplier/product", lstParamList.ToArray)
  End Function
  ''' <summary>
  ''' The ID goes in the path and IncludeImage as a named parameter.
  ''' </summary>
  Public Function ProductGet(ByVal intProductID As Integer, ByVal blnIncludeImage As Boolean) As Supplier_Product
    Return PerformGet(Of Supplier_Product)("v2/supplier/product/" & intProductID, New Param("IncludeImage", blnIncludeImage))
  End Function
  ''' <summary>
  ''' The path is built from spProduct.ProductID, so the ID must be set on the object before
  ''' uploading; the whole product is the body.
  ''' </summary>
  Public Sub ProductUpload(ByVal spProduct As Supplier_Product)
    PerformPost("v2/supplier/product/" & spProduct.ProductID, spProduct)
  End Sub
  ''' <summary>
  ''' SaveProducts calls this with batches of at most BatchSizeProductUpload IDs.
  ''' </summary>
  Public Sub ProductDeleteList(ByVal lstProductIDs As List(Of Integer))
    PerformPost("v2/supplier/product/deletelist", lstProductIDs)
  End Sub
  Public Sub ProductDelete(ByVal intProductID As Integer)
    MyBase.PerformDelete("v2/supplier/product/" & intProductID)
  End Sub

  ''' <summary>
  ''' Reads the inventory list in one call, with no paging parameters.
  ''' </summary>
  Public Function ProductInventoryGetList() As List(Of Supplier_Inventory)
    Return PerformGet(Of List(Of Supplier_Inventory))("v2/supplier/product/inventory")
  End Function
  Public Function ProductInventoryGet(ByVal intProductID As Integer) As Supplier_Inventory
    Return PerformGet(Of Supplier_Inventory)("v2/supplier/product/" & intProductID & "/inventory")
  End Function
  ''' <summary>
  ''' The product ID in the path comes from the inventory record, so ProductID 7 targets
  ''' v2/supplier/product/7/inventory.
  ''' </summary>
  Public Sub ProductInventoryUpload(ByVal siInventory As Supplier_Inventory)
    PerformPut("v2/supplier/product/" & siInventory.ProductID & "/inventory", siInventory)
  End Sub
#End Region

#Region "Product Async"
  Public Async Function ProductGetCountAsync() As Task(Of Integer)
    Return Await PerformGetAsync(Of Integer)("v2/supplier/product/count")
  End Function
  ''' <summary>
  ''' Same parameter building as ProductGetList, with the request awaited.
  ''' </summary>
  Public Async Function ProductGetListAsync(ByVal blnIncludeImage As Boolean, Optional ByVal intLimit As Integer? = Nothing, Optional ByVal intLastID As Integer? = Nothing) As Task(Of List(Of Supplier_Product))
    Dim lstParamList As New List(Of Param)
    lstParamList.Add(New Param("IncludeImage", blnIncludeImage))
    If intLimit.HasValue Then lstParamList.Add(New Param("Limit", intLimit.Value))
    If intLastID.HasValue Then lstParamList.Add(New Param("LastID", intLastID.Value))
    Return Await PerformGetAsync(Of List(Of Supplier_Product))("v2/supplier/product", lstParamList.ToArray)
  End Function
  Public Async Function ProductGetAsync(ByVal intProductID As Integer, ByVal blnIncludeImage As Boolean) As Task(Of Supplier_Product)
    Return Await PerformGetAsync(Of Supplier_Product)("v2/supplier/product/" & intProductID, New Param("IncludeImage", blnIncludeImage))
  End Function
  Public Async Function ProductUploadAsync(ByVal spProduct As Supplier_Product) As Task
    Await PerformPostAsync("v2/supplier/product/" & spProduct.ProductID, spProduct)
  End Function
  Public Async Function ProductDeleteListAsync(ByVal lstProductIDs As List(Of Integer)) As Task
    Await PerformPostAsync("v2/supplier/product/deletelist", lstProductIDs)
  End Function
  Public Async Function ProductDeleteAsync(ByVal intProductID As Integer) As Task
    Await PerformDeleteAsync("v2/supplier/product/" & intProductID)
  End Function

  Public Async Function ProductInventoryGetListAsync() As Task(Of List(Of Supplier_Inventory))
    Return Await PerformGetAsync(Of List(Of Supplier_Inventory))("v2/supplier/product/inventory")
  End Function
  Public Async Function ProductInventoryGetAsync(ByVal intProductID As Integer) As Task(Of Supplier_Inventory)
    Return Await PerformGetAsync(Of Supplier_Inventory)("v2/supplier/product/" & intProductID & "/inventory")
  End Function
  ''' <summary>
  ''' Same path rule as ProductInventoryUpload: the ID is taken from siInventory.ProductID.
  ''' </summary>
  Public Async Function ProductInventoryUploadAsync(ByVal siInventory As Supplier_Inventory) As Task
    Await PerformPutAsync("v2/supplier/product/" & siInventory.ProductID & "/inventory", siInventory)
  End Function
#End Region

End Class
