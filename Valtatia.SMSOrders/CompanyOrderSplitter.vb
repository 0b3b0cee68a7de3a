' Splits one SMS order into one order per company by sending each order line to the company named
' by the first matching filter of the customer's active company order group. Construction loads
' the data once into dictionaries: active groups keyed by source company, active filters grouped
' by group and sorted by priority, all companies and all products. Process then works from those
' caches and the product resolver. It resolves products, stops early on failures unless
' IgnoreFailedItems is set, puts the remaining lines into buckets by company and clones the order
' for each bucket.
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports Valtatia.SMSOrders.Data

Public Class CompanyOrderSplitter
	''' <summary>
	''' Built with the same connections and transactions as the caches; Process uses it first to
	''' find the lines that cannot be resolved.
	''' </summary>
	Private m_prResolver As ProductResolver

	''' <summary>
	''' Keyed by SourceCompanyID, which Process matches against the order's CustomerID; if two
	''' active groups share a source company, the one loaded last replaces the other.
	''' </summary>
	Private m_dicCompanyOrderGroups As New Dictionary(Of Integer, DbSmsCompanyOrderGroup)
	''' <summary>
	''' Keyed by group ID, with each list sorted by ascending CompanyOrderGroupPriority, so
	''' ApplyFilter tries the lowest priority value first.
	''' </summary>
	Private m_dicCompanyOrderGroupFilters As New Dictionary(Of Guid, List(Of DbSmsCompanyOrderGroupFilter))
	Private m_dicCompany As New Dictionary(Of Integer, DbSmsCompany)

	''' <summary>
	''' Used to test products against the filters; a line whose ProductID is not here stays with the
	''' original customer.
	''' </summary>
	Private m_dicProduct As New Dictionary(Of Integer, DbSmsProduct)

	''' <summary>
	''' Passed straight to ProductResolver.ResolveProducts.
	''' </summary>
	Public Property IgnoreInactiveProducts As Boolean

	''' <summary>
	''' When False, any failed line aborts the split: the result carries the failed items and
	''' Nothing for the orders.
	''' </summary>
	Public Property IgnoreFailedItems As Boolean

	Public Shared Function Create(scIxrorioConnection As SqlConnection, scSmsConneciton As SqlConnection) As CompanyOrderSplitter
		Dim l_coc As New CompanyOrderSplitter()
		l_coc.Initialize(scIxrorioConnection, Nothing, scSmsConneciton, Nothing)
		Return l_coc
	End Function

	Public Shared Function Create(scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, scSmsConneciton As SqlConnection, stSmsTransaction As SqlTransaction) As CompanyOrderSplitter
		Dim l_coc As New CompanyOrderSplitter()
		l_coc.Initialize(scIxrorioConnection, stIxrorioTransaction, scSmsConneciton, stSmsTransaction)
		Return l_coc
	End Function

	''' <summary>
	''' Used only by the shared factories, which run Initialize or InitializeAsync themselves before
	''' returning the instance.
	''' </summary>
	Private Sub New()
	End Sub

	Public Sub New(scIxrorioConnection As SqlConnection, scSmsConneciton As SqlConnection)
		Initialize(scIxrorioConnection, Nothing, scSmsConneciton, Nothing)
	End Sub

	Public Sub New(scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, scSmsConneciton As SqlConnection, stSmsTransaction As SqlTransaction)
		Initialize(scIxrorioConnection, stIxrorioTransaction, scSmsConneciton, stSmsTransaction)
	End Sub

	''' <summary>
	''' Both transactions may be Nothing, as the two-connection overloads pass; each transaction is
	''' handed unchanged to the resolver and to the loads on its connection.
	''' </summary>
	Private Sub Initialize(scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, scSmsConneciton As SqlConnection, stSmsTransaction As SqlTransaction)
		m_prResolver = ProductResolver.Create(scIxrorioConnection, stIxrorioTransaction, scSmsConneciton, stSmsTransaction)

		For Each l_cog In DbSmsCompanyOrderGroup.LoadAllActive(scSmsConneciton, stSmsTransaction)
			m_dicCompanyOrderGroups(l_cog.SourceCompanyID) = l_cog
		Next

		For Each l_cogf In DbSmsCompanyOrderGroupFilter.LoadAllActive(scSmsConneciton, stSmsTransaction)
			If (m_dicCompanyOrderGroupFilters.ContainsKey(l_cogf.CompanyOrderGroupID)) Then
				m_dicCompanyOrderGroupFilters(l_cogf.CompanyOrderGroupID).Add(l_cogf)
			Else
				m_dicCompanyOrderGroupFilters(l_cogf.CompanyOrderGroupID) = New List(Of DbSmsCompanyOrderGroupFilter) From {
					l_cogf
				}
			End If
		Next

		For Each l_kvp In m_dicCompanyOrderGroupFilters
			' List.Sort is not stable, so filters with equal priority can be tried in either
			' order.
			l_kvp.Value.Sort(Function(l As DbSmsCompanyOrderGroupFilter, r As DbSmsCompanyOrderGroupFilter) l.CompanyOrderGroupPriority.CompareTo(r.CompanyOrderGroupPriority))
		Next

		For Each l_c In DbSmsCompany.LoadAll(scSmsConneciton, stSmsTransaction)
			m_dicCompany(l_c.CompanyID) = l_c
		Next

		For Each l_p In DbSmsProduct.LoadAll(scSmsConneciton, stSmsTransaction)
			m_dicProduct(l_p.ProductID) = l_p
		Next
	End Sub

	''' <summary>
	''' Three early exits return Nothing for the orders: failures that are not ignored, a customer
	''' with no active group, and a group with no active filters. Callers must handle Nothing as
	''' well as a list.
	''' </summary>
	Public Function Process(soOrder As Data.SMSOrder) As Data.SMSCompanyOrderSplitterResult
		Dim l_dicCompOrders As New Dictionary(Of Integer, List(Of Data.SMSOrderItem))()
		Dim l_lstOrders As New List(Of SMSOrder)()

		Dim l_lstFailedItems As List(Of SMSOrderFailedItem) = m_prResolver.ResolveProducts(soOrder, IgnoreInactiveProducts)
		If (Not IgnoreFailedItems AndAlso l_lstFailedItems.Count > 0) Then
			Return New SMSCompanyOrderSplitterResult(l_lstFailedItems, Nothing)
		End If

		Dim l_cogCompGroup As DbSmsCompanyOrderGroup
		If (m_dicCompanyOrderGroups.ContainsKey(soOrder.CustomerID)) Then
			l_cogCompGroup = m_dicCompanyOrderGroups(soOrder.CustomerID)
		Else
			Return New SMSCompanyOrderSplitterResult(l_lstFailedItems, Nothing)
		End If

		Dim l_lstFilters As List(Of DbSmsCompanyOrderGroupFilter)
		If (m_dicCompanyOrderGroupFilters.ContainsKey(l_cogCompGroup.CompanyOrderGroupID)) Then
			l_lstFilters = m_dicCompanyOrderGroupFilters(l_cogCompGroup.CompanyOrderGroupID)
		Else
			Return New SMSCompanyOrderSplitterResult(l_lstFailedItems, Nothing)
		End If

		For Each l_soi In soOrder.OrderItems
			' Failed lines, returned in the result, go into none of the split orders.
			If (l_lstFailedItems.Exists(Function(l_fi) l_fi.OrderLine Is l_soi)) Then Continue For
			If (m_dicProduct.ContainsKey(l_soi.ProductID)) Then
				Dim l_dspProduct As DbSmsProduct = m_dicProduct(l_soi.ProductID)
				' Example: filter priority 1 has category 5 and company 20, priority 2 sets no
				' criteria and has company 30. A category-5 product goes to 20 and every other
				' product to 30, because a filter with no criteria matches anything.
				Dim l_newCompID As Integer? = ApplyFilter(l_dspProduct, l_lstFilters)
				If (l_newCompID.HasValue) Then
					AddProductToOrder(l_dicCompOrders, l_newCompID.Value, l_soi)
				Else
					' No filter matched, so the line stays with the ordering customer.
					AddProductToOrder(l_dicCompOrders, soOrder.CustomerID, l_soi)
				End If
			Else
				'Data gap can be fixed once everyone deletes local db and loads most recent data from IXRORIO server.
				AddProductToOrder(l_dicCompOrders, soOrder.CustomerID, l_soi)
			End If
		Next

		' Each bucket becomes one order; if every line failed and failures are ignored, the list
		' is empty rather than Nothing.
		For Each l_kvp In l_dicCompOrders
			' CustomerID and OrderItems are replaced on the clone; all other order fields come
			' from Clone.
			Dim l_ord As SMSOrder = soOrder.Clone()
			l_ord.CustomerID = l_kvp.Key
			l_ord.OrderItems = l_kvp.Value
			l_lstOrders.Add(l_ord)
		Next

		Return New SMSCompanyOrderSplitterResult(l_lstFailedItems, l_lstOrders)
	End Function

	''' <summary>
	''' Each criterion the filter sets must equal the product's value; a criterion left unset in the
	''' filter matches anything. A filter that sets a criterion the product lacks does not match.
	''' Returns the CompanyID of the first match in list order, or Nothing.
	''' </summary>
	Private Function ApplyFilter(dspProduct As DbSmsProduct, lstFilters As List(Of DbSmsCompanyOrderGroupFilter)) As Integer?
		For Each l_cogf In lstFilters
			' The AndAlso chain carries a failure forward, so the result is True only if every
			' criterion up to that step passed.
			Dim l_bool1 As Boolean? = Not l_cogf.ProductCategoryID.HasValue OrElse (dspProduct.ProductCategoryID.HasValue AndAlso l_cogf.ProductCategoryID.Value = dspProduct.ProductCategoryID)
			Dim l_bool2 As Boolean? = l_bool1 AndAlso (Not l_cogf.ProductGroupID.HasValue OrElse (dspProduct.ProductGroupID.HasValue AndAlso l_cogf.ProductGroupID.Value = dspProduct.ProductGroupID.Value))
			Dim l_bool3 As Boolean? = l_bool2 AndAlso (Not l_cogf.SpecieCode.HasValue OrElse (dspProduct.SpecieCode.HasValue AndAlso l_cogf.SpecieCode.Value = dspProduct.SpecieCode.Value))
			Dim l_bool4 As Boolean? = l_bool3 AndAlso (l_cogf.CypherType Is Nothing OrElse (dspProduct.CyhperType IsNot Nothing AndAlso l_cogf.CypherType = dspProduct.CyhperType))
			Dim l_bool5 As Boolean? = l_bool4 AndAlso (Not l_cogf.ProductTypeID.HasValue OrElse l_cogf.ProductTypeID.Value = dspProduct.ProductTypeID)
			Dim l_bool6 As Boolean? = l_bool5 AndAlso (Not l_cogf.ProductPackagingID.HasValue OrElse l_cogf.ProductPackagingID.Value = dspProduct.ProductPackagingID)
			Dim l_bool7 As Boolean? = l_bool6 AndAlso (Not l_cogf.ProductLocationID.HasValue OrElse (dspProduct.ProductLocationID.HasValue AndAlso l_cogf.ProductLocationID.Value = dspProduct.ProductLocationID.Value))
			Dim l_bool8 As Boolean? = l_bool7 AndAlso (Not l_cogf.ProductAreaID.HasValue OrElse (dspProduct.ProductAreaID.HasValue AndAlso l_cogf.ProductAreaID.Value = dspProduct.ProductAreaID.Value))

			If (l_bool8.Value) Then
				Return l_cogf.CompanyID
			End If
		Next

		Return Nothing
	End Function

	''' <summary>
	''' Creates the company's list on its first line; later lines are appended, so lines keep their
	''' input order within each company.
	''' </summary>
	Private Sub AddProductToOrder(dicOrders As Dictionary(Of Integer, List(Of Data.SMSOrderItem)), intCompanyID As Integer, soiItem As Data.SMSOrderItem)
		If (dicOrders.ContainsKey(intCompanyID)) Then
			dicOrders(intCompanyID).Add(soiItem)
		Else
			dicOrders(intCompanyID) = New List(Of SMSOrderItem) From {
				soiItem
			}
		End If
	End Sub

	'BEGIN ASYNC METHODS

	Public Shared Async Function CreateAsync(scIxrorioConnection As SqlConnection, scSmsConneciton As SqlConnection) As Task(Of CompanyOrderSplitter)
		' The instance is returned only after every load has been awaited, so it is ready to use
		' once the task completes.
		Dim l_coc As New CompanyOrderSplitter()
		Await l_coc.InitializeAsync(scIxrorioConnection, Nothing, scSmsConneciton, Nothing)
		Return l_coc
	End Function

	Public Shared Async Function CreateAsync(scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, scSmsConneciton As SqlConnection, stSmsTransaction As SqlTransaction) As Task(Of CompanyOrderSplitter)
		Dim l_coc As New CompanyOrderSplitter()
		Await l_coc.InitializeAsync(scIxrorioConnection, stIxrorioTransaction, scSmsConneciton, stSmsTransaction)
		Return l_coc
	End Function

	''' <summary>
	''' Follows Initialize step for step; the resolver is still created synchronously, and the loads
	''' are awaited one after another.
	''' </summary>
	Private Async Function InitializeAsync(scIxrorioConnection As SqlConnection, stIxrorioTransaction As SqlTransaction, scSmsConneciton As SqlConnection, stSmsTransaction As SqlTransaction) As Task
		m_prResolver = ProductResolver.Create(scIxrorioConnection, stIxrorioTransaction, scSmsConneciton, stSmsTransaction)

		For Each l_cog In Await DbSmsCompanyOrderGroup.LoadAllActiveAsync(scSmsConneciton, stSmsTransaction)
			m_dicCompanyOrderGroups(l_cog.SourceCompanyID) = l_cog
		Next

		For Each l_cogf In Await DbSmsCompanyOrderGroupFilter.LoadAllActiveAsync(scSmsConneciton, stSmsTransaction)
			If (m_dicCompanyOrderGroupFilters.ContainsKey(l_cogf.CompanyOrderGroupID)) Then
				m_dicCompanyOrderGroupFilters(l_cogf.CompanyOrderGroupID).Add(l_cogf)
			Else
				m_dicCompanyOrderGroupFilters(l_cogf.CompanyOrderGroupID) = New List(Of DbSmsCompanyOrderGroupFilter) From {
					l_cogf
				}
			End If
		Next

		' Runs after every filter has been added to its group, so each list is complete when it is
		' sorted.
		For Each l_kvp In m_dicCompanyOrderGroupFilters
			l_kvp.Value.Sort(Function(l As DbSmsCompanyOrderGroupFilter, r As DbSmsCompanyOrderGroupFilter) l.CompanyOrderGroupPriority.CompareTo(r.CompanyOrderGroupPriority))
		Next

		For Each l_c In Await DbSmsCompany.LoadAllAsync(scSmsConneciton, stSmsTransaction)
			m_dicCompany(l_c.CompanyID) = l_c
		Next

		For Each l_p In Await DbSmsProduct.LoadAllAsync(scSmsConneciton, stSmsTransaction)
			m_dicProduct(l_p.ProductID) = l_p
		Next
	End Function

	'END ASYNC METHODS

End Class
