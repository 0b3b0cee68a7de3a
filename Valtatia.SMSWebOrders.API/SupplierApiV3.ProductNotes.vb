' Wraps supplier API v3 endpoints for order templates, company groups and company product notes,
' each building a route under "v3/supplier" and passing it to the inherited Perform helpers. Most
' members are single calls; LoadCompanyGroupsAsync and SaveCompanyProductNotes coordinate several
' steps. Loading fetches a count for progress, then the list, marking every item as existing and
' unchanged. Saving reads the data source's deleted and changed items, sends deletions first in
' batches and clears the deleted list, then uploads new or edited notes in batches, reporting
' progress after each batch.
Partial Public Class SupplierApiV3
  Inherits ApiBase

#Region "Batch Size for Uploads"


#End Region

#Region "ORDER GROUPS"

  ''' <summary>
  ''' Pairs an API key with its password, both set together by the constructor.
  ''' </summary>
  Private Class Supplier_Auth
    Property ApiKey As String
    Property ApiPassword As String

    Public Sub New(strApiKey As String, strApiPassword As String)
      ApiKey = strApiKey
      ApiPassword = strApiPassword
    End Sub

  End Class


#End Region

#Region "QUICK ORDER TEMPLATES"

  ''' <summary>
  ''' Gets Order template by the template ID
  ''' </summary>
  ''' <param name="intOrderTemplateID"></param>
  ''' <returns></returns>
  Public Async Function OrderTemplateGetAsync(intOrderTemplateID As Integer) As Task(Of Supplier_OrderTemplate)

    ' The ID is appended to the path, so the template is addressed as a resource rather than by
    ' query parameter.
    Return Await PerformGetAsync(Of Supplier_OrderTemplate)("v3/supplier/ordertemplates/" & intOrderTemplateID)

  End Function


  ''' <summary>
  ''' Uploads the order template
  ''' </summary>
  ''' <param name="sotOrderTemplate"></param>
  Public Async Function OrderTemplateUploadAsync(sotOrderTemplate As Supplier_OrderTemplate) As Task

    Await PerformPostAsync("v3/supplier/ordertemplates", sotOrderTemplate)

  End Function

  ''' <summary>
  ''' Uploads list of order templates
  ''' </summary>
  ''' <param name="lstOrderTemplates"></param>
  Public Async Function OrderTemplateUploadListAsync(lstOrderTemplates As List(Of Supplier_OrderTemplate)) As Task

    ' The whole list goes in one request; no batching is applied here.
    Await PerformPostAsync("v3/supplier/ordertemplates/list", lstOrderTemplates)

  End Function

  ''' <summary>
  ''' Deletes order template
  ''' </summary>
  ''' <param name="intOrderTemplateID"></param>
  ''' <returns></returns>
  Public Async Function OrderTemplateDeleteAsync(intOrderTemplateID As Integer) As Task

    Await PerformDeleteAsync("v3/supplier/ordertemplates/" & intOrderTemplateID)

  End Function

  ''' <summary>
  ''' Deletes list of order templates
  ''' </summary>
  ''' <returns></returns>
  Public Async Function OrderTemplateDeleteListAsync(lstOrderTemplateIDs As List(Of Integer)) As Task

    ' Deleting many IDs uses a POST to a deletelist route so the IDs can travel in the request
    ' body.
    Await PerformPostAsync("v3/supplier/ordertemplates/deletelist", lstOrderTemplateIDs)

  End Function

#End Region

#Region "COMPANY GROUPS"

  ''' <summary>
  ''' Get Current list of company groups
  ''' </summary>
  ''' <returns></returns>
  Public Async Function LoadCompanyGroupsAsync() As Task(Of SMSDataSource(Of Supplier_CompanyGroup))

    Dim sdsGroups As New SMSDataSource(Of Supplier_CompanyGroup)

    SessionCheck()
    ReportProgress("Getting company group count", -1, -1)

    Dim intCounter As Integer = 0
    ' The count is fetched before the list so the first progress report has a total to show.
    Dim intCompanyGroupCount As Integer = Await CompanyGroupGetCountAsync()

    ReportProgress("Downloading company groups", intCounter, intCompanyGroupCount)

    ' Set is new to false as every item is coming from the server
    For Each cgpCompanyGroup In Await CompanyGroupGetListAsync()
      ' Server items are flagged as existing and unchanged, so a save that filters on IsNew or
      ' IsDirty skips them until they are edited.
      cgpCompanyGroup.IsNew = False
      cgpCompanyGroup.IsDirty = False
      sdsGroups.Add(cgpCompanyGroup)
    Next

    ReportProgress("Downloading companies", intCounter, Math.Max(intCounter, intCompanyGroupCount))
    Return sdsGroups

  End Function


  ''' <summary>
  ''' Delete Company group
  ''' </summary>
  Public Async Function CompanyGroupDeleteAsync(intCompanyGroupID As Integer) As Task

    Await PerformDeleteAsync("v3/supplier/companygroup/" & intCompanyGroupID)

  End Function

  Public Async Function CompanyGroupDeleteListAsync(lstCompanyIDs As List(Of Integer)) As Task

    Await PerformPostAsync("v3/supplier/companygroup/deletelist", lstCompanyIDs)

  End Function


#End Region

#Region "Product Group Company Constraints"

  Public Sub CompanyProductNotesUploadList(lstCompanyProductNote As List(Of Supplier_CompanyProductNote))

    PerformPost("v3/supplier/companyproductnote", lstCompanyProductNote)

  End Sub

  ''' <summary>
  ''' Paging parameters are sent only when given; for example Limit 100 and LastID 500 adds both,
  ''' while calling with no arguments sends none.
  ''' </summary>
  Public Function CompanyProductNotesGetList(Optional intLimit As Integer? = Nothing, Optional intLastID As Integer? = Nothing) As List(Of Supplier_CompanyProductNote)

    Dim lstParams As New List(Of Param)

    If intLimit.HasValue Then lstParams.Add(New Param("Limit", intLimit.Value))
    If intLastID.HasValue Then lstParams.Add(New Param("LastID", intLastID.Value))

    CompanyProductNotesGetList = PerformGet(Of List(Of Supplier_CompanyProductNote))("v3/supplier/companyproductnote/companyproductnotes", lstParams.ToArray)

  End Function

  Public Sub SaveCompanyProductNotes(sdsCompanies As SMSDataSource(Of Supplier_CompanyProductNote))

    'These are used as we will pass part or the whole list of companies for different API calls.
    Dim lstDeletedGroups As New List(Of Supplier_CompanyProductNote)
    Dim lstDirtyGroups As New List(Of Supplier_CompanyProductNote)
    Dim lstDeletePKs As New List(Of Guid)
    Dim lstLoopList As New List(Of Supplier_CompanyProductNote)
    Dim intUploadedTotal As Integer

    SessionCheck()

    ' Only deleted notes that already exist on the server are collected; a note added and removed
    ' before saving was never uploaded, so it needs no delete call.
    For Each deletedGroup In sdsCompanies.DeletedItems
      If deletedGroup.IsNew = False Then
        lstDeletedGroups.Add(deletedGroup)
      End If
    Next

    'SEND NEW GROUPS OR CHANGED GROUPS TO THE SERVER IN THEIR ENTIRETY.  
    For Each cgpGroup In sdsCompanies
      ' New notes and edited notes are both sent in full, so the server receives every field.
      If cgpGroup.IsNew Or cgpGroup.IsDirty Then
        lstDirtyGroups.Add(cgpGroup)
      End If
    Next

    If lstDeletedGroups.Count > 0 Then

      intUploadedTotal = 0

      ReportProgress("Deleting company groups", intUploadedTotal, lstDeletedGroups.Count)

      For Each cgpGroupToDelete In lstDeletedGroups

        lstDeletePKs.Add(cgpGroupToDelete.CompanyProductNoteID)

        ' Deletes are flushed whenever the batch fills; if BatchSizeCompanyGroupUpload were 50,
        ' 120 deletions would send two calls of 50 here and the remaining 20 after the loop.
        If lstDeletePKs.Count >= BatchSizeCompanyGroupUpload Then

          CompanyProductNotesDeleteList(lstDeletePKs)
          intUploadedTotal += lstDeletePKs.Count
          ' The same list is reused for the next batch, so it is cleared only after the call has
          ' returned.
          lstDeletePKs.Clear()

          ReportProgress("Deleting company groups", intUploadedTotal, lstDeletedGroups.Count)

        End If

      Next

      If lstDeletePKs.Count > 0 Then

        CompanyProductNotesDeleteList(lstDeletePKs)
        intUploadedTotal += lstDeletePKs.Count
        lstDeletePKs.Clear()

        ReportProgress("Deleting company groups", intUploadedTotal, lstDeletedGroups.Count)

      End If

      ' Reached only when every delete call returned; if one throws, the deleted items stay in
      ' place for another attempt.
      sdsCompanies.DeletedItems.Clear()

    End If

    ' Uploads run after all deletes, using their own batch size, BatchSizeCompanyUpload.
    If lstDirtyGroups.Count > 0 Then
      intUploadedTotal = 0

      ReportProgress("Uploading company groups", intUploadedTotal, lstDirtyGroups.Count)

      For Each cgpGroupToUpdate In lstDirtyGroups

        lstLoopList.Add(cgpGroupToUpdate)

        If lstLoopList.Count >= BatchSizeCompanyUpload Then

          CompanyProductNotesUploadList(lstLoopList)
          intUploadedTotal += lstLoopList.Count
          lstLoopList.Clear()

          ReportProgress("Uploading company groups", intUploadedTotal, lstDirtyGroups.Count)

        End If

      Next

      ' Sends the partial last batch that never reached the batch size inside the loop.
      If lstLoopList.Count > 0 Then

        CompanyProductNotesUploadList(lstLoopList)
        intUploadedTotal += lstLoopList.Count
        lstLoopList.Clear()

        ReportProgress("Uploading company groups", intUploadedTotal, lstDirtyGroups.Count)

      End If

    End If

  End Sub

#End Region

End Class
