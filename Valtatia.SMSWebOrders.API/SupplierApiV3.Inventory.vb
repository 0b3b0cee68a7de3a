' Wraps the supplier's v2 REST routes for products and inventory. Each method builds a route,
' often from a product ID, and passes it to the inherited PerformGetAsync, PerformPostAsync,
' PerformPutAsync or PerformDeleteAsync helper. Products are written with POST and inventory with
' PUT, either one at a time or as a list. LoadOrderTemplatesAsync fetches order templates and
' wraps them in a data source, with every template and item marked as neither new nor dirty.
Imports System.Diagnostics.CodeAnalysis
Imports Newtonsoft.Json

Partial Public Class SupplierApiV3
    Inherits ApiBase

#Region "Products"
    ''' <summary>
    ''' The route embeds the ID, so product 42 gives "v2/supplier/product/42", and the image flag is
    ''' sent as the IncludeImage parameter.
    ''' </summary>
    Public Async Function ProductGetAsync(intProductID As Integer, blnIncludeImage As Boolean) As Task(Of Supplier_Product)
        Return Await PerformGetAsync(Of Supplier_Product)("v2/supplier/product/" & intProductID, New Param("IncludeImage", blnIncludeImage))
    End Function

    Public Async Function ProductUploadListAsync(lstProducts As List(Of Supplier_Product)) As Task
        Await PerformPostAsync("v2/supplier/product", lstProducts)
    End Function

    Public Async Function ProductUploadAsync(spProduct As Supplier_Product) As Task
        ' The route's ID is read from the product itself, so a Nothing product raises
        ' NullReferenceException before any request is made.
        Await PerformPostAsync("v2/supplier/product/" & spProduct.ProductID, spProduct)
    End Function

    Public Async Function ProductDeleteListAsync(lstProductIDs As List(Of Integer)) As Task
        ' Bulk deletion posts the ID list to the deletelist route rather than issuing a DELETE.
        Await PerformPostAsync("v2/supplier/product/deletelist", lstProductIDs)
    End Function

    Public Async Function ProductDeleteAsync(intProductID As Integer) As Task
        Await PerformDeleteAsync("v2/supplier/product/" & intProductID)
    End Function

#End Region


#Region "Inventory"
    Public Async Function ProductInventoryGetListAsync() As Task(Of List(Of Supplier_Inventory))
        Return Await PerformGetAsync(Of List(Of Supplier_Inventory))("v2/supplier/product/inventory")
    End Function

    Public Async Function ProductInventoryGetAsync(intProductID As Integer) As Task(Of Supplier_Inventory)
        Return Await PerformGetAsync(Of Supplier_Inventory)("v2/supplier/product/" & intProductID & "/inventory")
    End Function

    Public Async Function ProductInventoryUploadListAsync(lstInventory As List(Of Supplier_Inventory)) As Task
        Await PerformPutAsync("v2/supplier/product/inventory", lstInventory)
    End Function

    Public Async Function ProductInventoryUploadAsync(siInventory As Supplier_Inventory) As Task
        Await PerformPutAsync("v2/supplier/product/" & siInventory.ProductID & "/inventory", siInventory)
    End Function

#End Region

#Region "Supplier EDI Order Templates Connected"

    <SuppressMessage("Microsoft.Performance", "CA1806")>
    Public Async Function LoadOrderTemplatesAsync() As Task(Of SMSDataSource(Of Supplier_OrderTemplate))
        Dim datSource As New SMSDataSource(Of Supplier_OrderTemplate)
        SessionCheck()

        ReportProgress("Getting order templates", -1, -1)
        Dim lstTemplate As List(Of Supplier_OrderTemplate) = Await OrderTemplateGetListAsync()

        For Each otTemplate As Supplier_OrderTemplate In lstTemplate
            datSource.Add(otTemplate)

            For Each oti As Supplier_OrderTemplateItem In otTemplate.OrderTemplateItems
                ' The clearing runs inside the loop, so each template's flags are reset only after
                ' it has been added to the data source.
                oti.IsNew = False
                oti.IsDirty = False
            Next

            otTemplate.IsNew = False
            otTemplate.IsDirty = False
        Next

        Return datSource
    End Function

#End Region


End Class
