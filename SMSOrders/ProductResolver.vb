''' <summary>
''' Loads the full SMS and IXRORIO product lists once, at construction, and answers every lookup
''' from those in-memory lists, so an existing instance does not see later database changes. Each
''' lookup prefers an active row and falls back to an inactive one unless told not to.
''' ResolveProducts walks an order's items and finds each one in SMS by ID or PLU code. It writes
''' the corrected ID or code back onto the item, checks the resulting code in IXRORIO, and returns
''' one failure entry for each item it could not resolve.
''' </summary>
Public Class ProductResolver
	Private m_lstSmsProducts As List(Of DbSmsProduct)
	Private m_lstIxrorioProducts As List(Of DbIxrorioProduct)
	''' <summary>
	''' Reads both lists outside any transaction; the overload below passes transactions through so
	''' the reads join them.
	''' </summary>
	Public Sub New(scIxrorioConnection As SqlClient.SqlConnection, scSmsConnection As SqlClient.SqlConnection)
		m_lstIxrorioProducts = DbIxrorioProduct.LoadAll(scIxrorioConnection, Nothing)
		m_lstSmsProducts = DbSmsProduct.LoadAll(scSmsConnection, Nothing)
	End Sub
	Public Sub New(scIxrorioConnection As SqlClient.SqlConnection, stIxrorioTransaction As SqlClient.SqlTransaction, scSmsConnection As SqlClient.SqlConnection, stSmsTransaction As SqlClient.SqlTransaction)
		m_lstIxrorioProducts = DbIxrorioProduct.LoadAll(scIxrorioConnection, stIxrorioTransaction)
		m_lstSmsProducts = DbSmsProduct.LoadAll(scSmsConnection, stSmsTransaction)
	End Sub
	Public Shared Function Create(scIxrorioConnection As SqlClient.SqlConnection, stIxrorioTransaction As SqlClient.SqlTransaction, scSmsConnection As SqlClient.SqlConnection, stSmsTransaction As SqlClient.SqlTransaction) As ProductResolver
		Return New ProductResolver(scIxrorioConnection, stIxrorioTransaction, scSmsConnection, stSmsTransaction)
	End Function
	''' <summary>
	''' Matches the PLU case-insensitively and returns the first active match. When none is active
	''' and blnIgnoreInactiveProducts is False, it returns the first inactive match instead, so True
	''' hides inactive rows and Nothing means no usable row.
	''' </summary>
	Friend Function GetIxrorioProduct(strProductPLU As String, Optional blnIgnoreInactiveProducts As Boolean = False) As DbIxrorioProduct
		Dim ppReturn As DbIxrorioProduct = m_lstIxrorioProducts.Where(Function(pp) String.Equals(pp.fldProductCode, strProductPLU, StringComparison.OrdinalIgnoreCase) AndAlso pp.fldProductActive = True).FirstOrDefault
		If ppReturn Is Nothing AndAlso blnIgnoreInactiveProducts = False Then
			ppReturn = m_lstIxrorioProducts.Where(Function(pp) String.Equals(pp.fldProductCode, strProductPLU, StringComparison.OrdinalIgnoreCase) AndAlso pp.fldProductActive = False).FirstOrDefault()
		End If
		Return ppReturn
	End Function
	''' <summary>
	''' Same active-first, inactive-fallback rule as GetIxrorioProduct, keyed on the SMS ID; the SMS
	''' flag is ProductInactive, the inverse sense of IXRORIO's fldProductActive.
	''' </summary>
	Friend Function GetSmsProductByID(intSmsProductID As Integer, Optional blnIgnoreInactiveProducts As Boolean = False) As DbSmsProduct
		Dim spReturn As DbSmsProduct = m_lstSmsProducts.Where(Function(sp) sp.ProductID = intSmsProductID AndAlso sp.ProductInactive = False).FirstOrDefault
		If spReturn Is Nothing AndAlso blnIgnoreInactiveProducts = False Then
			spReturn = m_lstSmsProducts.Where(Function(sp) sp.ProductID = intSmsProductID AndAlso sp.ProductInactive = True).FirstOrDefault
		End If
		Return spReturn
	End Function
	''' <summary>
	''' Same lookup as GetSmsProductByID, but by PLU code compared case-insensitively.
	''' </summary>
	Friend Function GetSmsProductByCode(strSmsProductCode As String, Optional blnIgnoreInactiveProducts As Boolean = False) As DbSmsProduct
		Dim spReturn As DbSmsProduct = m_lstSmsProducts.Where(Function(sp) String.Equals(sp.ProductPLUCode, strSmsProductCode, StringComparison.OrdinalIgnoreCase) AndAlso sp.ProductInactive = False).FirstOrDefault
		If spReturn Is Nothing AndAlso blnIgnoreInactiveProducts = False Then
			spReturn = m_lstSmsProducts.Where(Function(sp) String.Equals(sp.ProductPLUCode, strSmsProductCode, StringComparison.OrdinalIgnoreCase) AndAlso sp.ProductInactive = True).FirstOrDefault
		End If
		Return spReturn
	End Function
	''' <summary>
	''' Changes the items of soOrder in place: a good ID overwrites ProductCode, and a code match
	''' overwrites ProductID. Here blnIgnoreInactiveProducts True accepts inactive products and
	''' False reports them as failures. An order with no items returns an empty list.
	''' </summary>
	Public Function ResolveProducts(soOrder As Data.SMSOrder, blnIgnoreInactiveProducts As Boolean) As List(Of Data.SMSOrderFailedItem)
		Dim lstFailedItems As New List(Of Data.SMSOrderFailedItem)
		For Each oiItem As Data.SMSOrderItem In soOrder.OrderItems
			Dim strFailedReason As String = Nothing
			'First, resolve the product in SMS
			Dim sp As DbSmsProduct
			If oiItem.ProductID > 0 Then
				' Called with the default flag, so inactive rows are still found and the branches
				' below decide whether inactivity is a failure.
				sp = GetSmsProductByID(oiItem.ProductID)
				If sp Is Nothing Then
					'If the product ID is invalid, check the PLU code
					If String.IsNullOrEmpty(oiItem.ProductCode) = False Then
						sp = GetSmsProductByCode(oiItem.ProductCode)
						If sp Is Nothing Then
							'If the PLU code is also invalid, it's back to no product information at all
							strFailedReason = "Neither ProductID " & oiItem.ProductID & " nor ProductCode """ & oiItem.ProductCode & """ were found in SMS"
						ElseIf blnIgnoreInactiveProducts = False AndAlso sp.ProductInactive = True Then
							strFailedReason = "ProductID " & oiItem.ProductID & " was not found in SMS, but ProductCode """ & oiItem.ProductCode & """ was found, but is marked inactive"
						Else
							'The item code is good, but the ID was wrong. Correct the ID.
							oiItem.ProductID = sp.ProductID
						End If
					Else
						strFailedReason = "Product ID " & oiItem.ProductID & " was not found in SMS"
					End If
				ElseIf blnIgnoreInactiveProducts = False AndAlso sp.ProductInactive = True Then
					strFailedReason = "Product ID " & oiItem.ProductID & " was found in SMS, but is marked inactive"
				Else
					'Found the product by ID. Correct the PLU
					oiItem.ProductCode = sp.ProductPLUCode
				End If
			Else
				' A ProductID of zero or below counts as not supplied, so the PLU code alone
				' decides the product.
				If String.IsNullOrEmpty(oiItem.ProductCode) = False Then
					sp = GetSmsProductByCode(oiItem.ProductCode)
					If sp Is Nothing Then
						strFailedReason = "ProductCode """ & oiItem.ProductCode & """ was not found in SMS"
					ElseIf blnIgnoreInactiveProducts = False AndAlso sp.ProductInactive = True Then
						strFailedReason = "ProductCode """ & oiItem.ProductCode & """ was found in SMS, but is marked inactive"
					Else
						oiItem.ProductID = sp.ProductID
					End If
				Else
					strFailedReason = "Neither ProductID nor ProductCode were supplied"
				End If
			End If
			If strFailedReason Is Nothing Then
				'Next, resolve the product in IXRORIO
				Dim pp As DbIxrorioProduct = GetIxrorioProduct(oiItem.ProductCode)
				' The code looked up is the item's, already overwritten from SMS when matched by
				' ID; the default flag lets an inactive IXRORIO row be found and judged on the
				' next branch.
				If pp Is Nothing Then
					strFailedReason = "Product code """ & oiItem.ProductCode & """ was not found in IXRORIO"
				ElseIf blnIgnoreInactiveProducts = False AndAlso pp.fldProductActive = False Then
					strFailedReason = "Product code """ & oiItem.ProductCode & """ was found in IXRORIO, but is marked inactive"
				End If
			End If
			' A line is recorded at most once, and an SMS failure skips the IXRORIO check.
			If strFailedReason Is Nothing = False Then
				lstFailedItems.Add(New Data.SMSOrderFailedItem(oiItem, strFailedReason))
			End If
		Next
		Return lstFailedItems
	End Function
End Class
