' Keeps supplier units of measure and price lists in step with a remote service, using the session
' key and base URI held by the partial SupplierApi class. Deleted units of measure that were saved
' before are removed by ID, and new or changed ones are uploaded together in one batch. Downloaded
' items have their change flags reset, and each request stamps m_dtLastRequestUtc. Loading or
' saving price lists first awaits CheckSessionAsync.
Imports Newtonsoft.Json

Partial Public Class SupplierApi
    Implements IDisposable

    Private Async Function SaveDeletedUnitsOfMeasureAsync(sdsMeasures As SMSDataSource(Of Supplier_UnitOfMeasure)) As Task
        If sdsMeasures.DeletedItems.Count > 0 Then
            ReportProgress("Deleting UOMs")
            ' Items still flagged IsNew never reached the server, so only their siblings' IDs are
            ' sent; for example, three deleted items with one new gives a list of two IDs.
            Await RemoveListUnitOfMeasureAsync(sdsMeasures.DeletedItems.Where(Function(uomMeasure As Supplier_UnitOfMeasure) As Boolean
                                                                                  Return Not uomMeasure.IsNew
                                                                              End Function).Select(Function(uomMeasure As Supplier_UnitOfMeasure) As Integer
                                                                                                       Return uomMeasure.UnitOfMeasureID
                                                                                                   End Function).ToList())
        End If
        ' The deleted list is cleared even when no request was made, so the same deletions are not
        ' sent again on the next save.
        sdsMeasures.DeletedItems.Clear()
    End Function
    Private Async Function SaveChangedUnitsOfMeasureAsync(sdsMeasures As SMSDataSource(Of Supplier_UnitOfMeasure)) As Task
        Dim lstMeasures As New List(Of Supplier_UnitOfMeasure)
        For Each uomMeasure As Supplier_UnitOfMeasure In sdsMeasures
            ' Unchanged items are skipped, and if none qualify no upload request is made.
            If uomMeasure.IsNew Or uomMeasure.IsDirty Then
                lstMeasures.Add(uomMeasure)
            End If
        Next
        If lstMeasures.Count > 0 Then
            ReportProgress("Uploading UOMs")
            Await PutAllUnitsOfMeasureAsync(lstMeasures)
        End If
    End Function

    Private Async Function PutAllUnitsOfMeasureAsync(lstMeasures As List(Of Supplier_UnitOfMeasure)) As Task
        Dim ucPutReq As New SupplierUnitOfMeasurePutAllRequest
        ucPutReq.SessionKey = Me.m_strSessionKey
        ucPutReq.UnitsOfMeasure = lstMeasures
        Await SupplierApi.ProcessAsync(Of ApiResponse)(Me.m_strBaseUri, "supplier/uom/putall", ucPutReq)
        Me.m_dtLastRequestUtc = DateTime.UtcNow
        ' The flags are reset only after ProcessAsync returns, so if the request throws, the items
        ' stay marked and a later save sends them again.
        For Each uomMeasure As Supplier_UnitOfMeasure In lstMeasures
            uomMeasure.IsNew = False
            uomMeasure.IsDirty = False
        Next
    End Function

    Private Async Function GetAllUnitsOfMeasureAsync() As Task(Of List(Of Supplier_UnitOfMeasure))
        Dim ugReq As New SupplierUnitOfMeasureGetAllRequest
        ugReq.SessionKey = Me.m_strSessionKey
        Dim ugRes As SupplierUnitOfMeasureGetAllResponse = Await SupplierApi.ProcessAsync(Of SupplierUnitOfMeasureGetAllResponse)(Me.m_strBaseUri, "supplier/uom/getall", ugReq)
        Me.m_dtLastRequestUtc = DateTime.UtcNow
        ' Downloaded items are marked clean so that a later save uploads them only if they are
        ' edited.
        For Each uomMeasure As Supplier_UnitOfMeasure In ugRes.UnitsOfMeasure
            uomMeasure.IsNew = False
            uomMeasure.IsDirty = False
        Next
        Return ugRes.UnitsOfMeasure
    End Function
    Private Async Function RemoveListUnitOfMeasureAsync(lstUnitOfMeasureIDs As List(Of Integer)) As Task
        Dim ulrReq As New SupplierUnitOfMeasureRemoveListRequest
        ulrReq.SessionKey = Me.m_strSessionKey
        ulrReq.UnitOfMeasureIDs = lstUnitOfMeasureIDs
        Await SupplierApi.ProcessAsync(Of ApiResponse)(Me.m_strBaseUri, "supplier/uom/removelist", ulrReq)
        Me.m_dtLastRequestUtc = DateTime.UtcNow
    End Function

    Public Async Function LoadPriceListsAsync() As Task(Of SMSDataSource(Of Supplier_PriceList))
        Dim sdsPriceLists As New SMSDataSource(Of Supplier_PriceList)
        ' The session is checked before the download so that GetAllPriceListsAsync runs with a
        ' current session.
        Await CheckSessionAsync()
        ReportProgress("Downloading price lists")
        Dim lstPriceLists As List(Of Supplier_PriceList) = Await GetAllPriceListsAsync()
        For Each plNext As Supplier_PriceList In lstPriceLists
            sdsPriceLists.Add(plNext)
        Next
        Return sdsPriceLists
    End Function

    Public Async Function SavePriceListsAsync(sdsPriceLists As SMSDataSource(Of Supplier_PriceList)) As Task
        Await CheckSessionAsync()
        ' Deletions are sent before new or changed price lists are uploaded.
        Await SaveDeletedPriceListsAsync(sdsPriceLists)
        Await SaveChangedPriceListsAsync(sdsPriceLists)
    End Function

End Class
