' Maps each company operation to a path under v2/supplier/company and hands it to the base class's
' PerformGet, PerformPost or PerformDelete, along with any body or named parameters. The
' asynchronous section repeats the record methods, awaiting the Async forms of the same requests.
' A single-record path is built by appending the ID, so ID 42 gives v2/supplier/company/42.
' CompanyGetList takes optional Limit and LastID values, which LoadCompanies uses to page through
' all companies. The links methods read, replace or remove either the IDs linked to one company or
' the whole link set.
Partial Public Class SupplierApiV2

#Region "Company"
  Public Function CompanyGetCount() As Integer
    Return PerformGet(Of Integer)("v2/supplier/company/count")
  End Function
  ''' <summary>
  ''' Only parameters that have a value are sent. With intLimit 1000 and no intLastID, the array
  ''' holds just Limit=1000, and with neither an empty array is passed.
  ''' </summary>
  Public Function CompanyGetList(Optional ByVal intLimit As Integer? = Nothing, Optional ByVal intLastID As Integer? = Nothing) As List(Of Supplier_Company)
    Dim lstParamList As New List(Of Param)
    If intLimit.HasValue Then lstParamList.Add(New Param("Limit", intLimit.Value))
    If intLastID.HasValue Then lstParamList.Add(New Param("LastID", intLastID.Value))
    Return PerformGet(Of List(Of Supplier_Company))("v2/supplier/company", lstParamList.ToArray)
  End Function
  Public Function CompanyGet(ByVal intCompanyID As Integer) As Supplier_Company
    Return PerformGet(Of Supplier_Company)("v2/supplier/company/" & intCompanyID)
  End Function
  ''' <summary>
  ''' The ID in the path is read from the company object itself, so CompanyID must be set before the
  ''' call; the whole object goes as the body.
  ''' </summary>
  Public Sub CompanyUpload(ByVal scCompany As Supplier_Company)
    PerformPost("v2/supplier/company/" & scCompany.CompanyID, scCompany)
  End Sub
  ''' <summary>
  ''' Posts all IDs to the deletelist path in one request; SaveCompanies calls this with batches of
  ''' at most BatchSizeCompanyUpload IDs.
  ''' </summary>
  Public Sub CompanyDeleteList(ByVal lstCompanyIDs As List(Of Integer))
    PerformPost("v2/supplier/company/deletelist", lstCompanyIDs)
  End Sub
  Public Sub CompanyDelete(ByVal intCompanyID As Integer)
    MyBase.PerformDelete("v2/supplier/company/" & intCompanyID)
  End Sub

  Public Function CompanyLinksGetForCompany(ByVal intCompanyID As Integer) As List(Of Integer)
    Return MyBase.PerformGet(Of List(Of Integer))("v2/supplier/company/" & intCompanyID & "/links")
  End Function
  ''' <summary>
  ''' The list is sent as the body for one company's links path, the same path that
  ''' CompanyLinksGetForCompany reads and CompanyLinksDeleteForCompany removes.
  ''' </summary>
  Public Sub CompanyLinksSetForCompany(ByVal intCompanyID As Integer, ByVal lstLinkedCompanyIDs As List(Of Integer))
    PerformPost("v2/supplier/company/" & intCompanyID & "/links", lstLinkedCompanyIDs)
  End Sub
  Public Sub CompanyLinksDeleteForCompany(ByVal intCompanyID As Integer)
    MyBase.PerformDelete("v2/supplier/company/" & intCompanyID & "/links")
  End Sub

  Public Function CompanyLinksGetAll() As List(Of Supplier_CompanyLinks)
    Return MyBase.PerformGet(Of List(Of Supplier_CompanyLinks))("v2/supplier/company/links")
  End Function
  ''' <summary>
  ''' blnFullSync is sent as a FullSync named parameter next to the list body.
  ''' </summary>
  Public Sub CompanyLinksSetAll(ByVal lstCompanyLinks As List(Of Supplier_CompanyLinks), ByVal blnFullSync As Boolean)
    PerformPost("v2/supplier/company/links", lstCompanyLinks, New Param("FullSync", blnFullSync))
  End Sub
#End Region

#Region "Company Async"
  Public Async Function CompanyGetCountAsync() As Task(Of Integer)
    Return Await PerformGetAsync(Of Integer)("v2/supplier/company/count")
  End Function
  ''' <summary>
  ''' Builds the same optional Limit and LastID parameters as CompanyGetList, then awaits the
  ''' request, so LoadCompaniesAsync gets one page per await.
  ''' </summary>
  Public Async Function CompanyGetListAsync(Optional ByVal intLimit As Integer? = Nothing, Optional ByVal intLastID As Integer? = Nothing) As Task(Of List(Of Supplier_Company))
    Dim lstParamList As New List(Of Param)
    If intLimit.HasValue Then lstParamList.Add(New Param("Limit", intLimit.Value))
    If intLastID.HasValue Then lstParamList.Add(New Param("LastID", intLastID.Value))
    Return Await PerformGetAsync(Of List(Of Supplier_Company))("v2/supplier/company", lstParamList.ToArray)
  End Function
  Public Async Function CompanyGetAsync(ByVal intCompanyID As Integer) As Task(Of Supplier_Company)
    Return Await PerformGetAsync(Of Supplier_Company)("v2/supplier/company/" & intCompanyID)
  End Function
  ''' <summary>
  ''' As in CompanyUpload, the path takes its ID from scCompany.CompanyID.
  ''' </summary>
  Public Async Function CompanyUploadAsync(ByVal scCompany As Supplier_Company) As Task
    Await PerformPostAsync("v2/supplier/company/" & scCompany.CompanyID, scCompany)
  End Function
  Public Async Function CompanyDeleteListAsync(ByVal lstCompanyIDs As List(Of Integer)) As Task
    Await PerformPostAsync("v2/supplier/company/deletelist", lstCompanyIDs)
  End Function
  Public Async Function CompanyDeleteAsync(ByVal intCompanyID As Integer) As Task
    Await PerformDeleteAsync("v2/supplier/company/" & intCompanyID)
  End Function
#End Region

End Class
