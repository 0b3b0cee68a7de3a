' Builds in-memory LocalCompany objects from the active rows of the SMS Company table and attaches
' each one's products, price exceptions, linked companies and group. Load and LoadAsync do the
' same steps in the same order. First they read the company rows into a dictionary keyed by
' CompanyID. Then they fetch direct product assignments, category assignments, price exceptions,
' company links and groups. Finally three passes over that dictionary attach the results. The
' caller supplies price lists, products and a category-to-product map already loaded, and only
' entries found in those are used, so the returned objects share references with them and with
' each other.
Imports System.Data.SqlClient

''' <summary>
''' The debugger shows the same text as ToString, for example "42: " followed by the company name.
''' </summary>
<DebuggerDisplay("{CompanyID}: {Name}")>
Public Class LocalCompany
    Public Property CompanyID As Integer
    Public Property Name As String
    Public Property Email As String
    ''' <summary>
    ''' Load leaves this Nothing unless the database level is positive and is a key of the caller's
    ''' price-list dictionary.
    ''' </summary>
    Public Property PriceLevel As Integer?
    Public Property PaymentMethod As Valtatia.SMSWebOrders.API.PaymentMethodEnum
    ''' <summary>
    ''' After Load this is Nothing both for a stored 0 and for a group that exists but is inactive;
    ''' an ID with no matching group row is kept as read.
    ''' </summary>
    Public Property CompanyGroupID As Integer?
    Public Property MinDeliveryDays As Integer?

    ''' <summary>
    ''' These lists start empty for every instance and only Load or LoadAsync fill them; entries are
    ''' the caller's LocalProduct and LocalPriceException objects, not copies.
    ''' </summary>
    Public ReadOnly Property AssignedProducts As New List(Of LocalProduct)
    Public ReadOnly Property PriceExceptions As New List(Of LocalPriceException)
    ''' <summary>
    ''' Holds other entries of the same result dictionary, one direction only, so two companies can
    ''' point at each other and a walk over links can loop.
    ''' </summary>
    Public ReadOnly Property LinkedCompanies As New List(Of LocalCompany)
    ''' <summary>
    ''' Company Code field in SMS (<see cref="Valtatia.SMSOrders.Core.DbSmsCompany.CompanyCode"/>)
    ''' </summary>
    Public ReadOnly Property Code As String


    Public Property CompanyStatus As Integer


    ''' <summary>
    ''' Copies every argument straight into its property with no checks; Load passes Nothing for
    ''' database nulls and 0 for a missing status.
    ''' </summary>
    Public Sub New(intCompanyID As Integer,
                   strName As String,
                   strEmail As String,
                   intPriceLevel As Integer?,
                   pmePaymentMethod As Valtatia.SMSWebOrders.API.PaymentMethodEnum,
                   intGroupID As Integer?,
                   intMinDeliveryDays As Integer?,
                   strCode As String,
                   intCompanyStatus As Integer)
        Me.CompanyID = intCompanyID
        Me.Name = strName
        Me.Email = strEmail
        Me.PriceLevel = intPriceLevel
        Me.PaymentMethod = pmePaymentMethod
        Me.CompanyGroupID = intGroupID
        Me.MinDeliveryDays = intMinDeliveryDays
        ' Code has no setter, so the constructor writes its backing field and nothing can change
        ' it afterwards.
        Me._Code = strCode
        Me.CompanyStatus = intCompanyStatus
    End Sub

    ''' <summary>
    ''' Loads <see cref="LocalCompany"/> objects from the SMS database
    ''' </summary>
    ''' <param name="scSmsConnection">SMS SQL connection</param>
    ''' <returns><see cref="Dictionary"/>, where key = Company ID, value = cached <see cref="LocalCompany"/> object</returns>
    Public Shared Function Load(scSmsConnection As SqlConnection,
                                decTaxRate As Decimal,
                                dicLocalPriceLists As Dictionary(Of Integer, LocalPriceListLevel),
                                dicLocalProducts As Dictionary(Of Integer, LocalProduct),
                                dicProductIDsByProductCategoryID As Dictionary(Of Guid, List(Of Integer))) As Dictionary(Of Integer, LocalCompany)
        ' Companies are collected first because the price-exception load and all three linking
        ' passes below need this finished dictionary.
        Dim dicCompaniesByID As New Dictionary(Of Integer, LocalCompany)
        ' Only rows with CompanyInactive = 0 are read, and the reads below use ordinals that
        ' follow this select list (0 = CompanyID through 8 = CompanyStatus), so reordering columns
        ' changes what each index means.
        Dim strQuery = "SELECT [CompanyID], [CompanyName], [CompanyPricingLevel], [CompanyEmailAddress], [CompanyCreditDays], [GroupID], [MinDeliveryDays], [CompanyCode], [CompanyStatus]
FROM [Company]
WHERE [CompanyInactive] = 0"
        Using scmCompanies As New SqlCommand(strQuery, scSmsConnection)
            Using drCompanies = scmCompanies.ExecuteReader()
                While (drCompanies.Read())
                    Dim pmePaymentMethod = Valtatia.SMSWebOrders.API.PaymentMethodEnum.Pay_Sups
                    ' CompanyCreditDays decides the method: null, empty or "0" after trimming
                    ' gives Pay_Sups; any text containing COD in any case gives COD; anything else
                    ' gives Pay_Days. For example " 0 " gives Pay_Sups, "cod 7" gives COD and "30"
                    ' gives Pay_Days.
                    If (drCompanies.IsDBNull(4) OrElse CStr(drCompanies(4)).Length = 0 OrElse CStr(drCompanies(4)).Trim().Equals("0")) Then
                        pmePaymentMethod = Valtatia.SMSWebOrders.API.PaymentMethodEnum.Pay_Sups
                    ElseIf (CStr(drCompanies(4)).ToUpper().Contains("COD")) Then
                        pmePaymentMethod = Valtatia.SMSWebOrders.API.PaymentMethodEnum.COD
                    Else
                        pmePaymentMethod = Valtatia.SMSWebOrders.API.PaymentMethodEnum.Pay_Days
                    End If

                    Dim intCompanyID As Integer = drCompanies(0)
                    Dim strCompanyName As String = drCompanies(1)
                    ' A null email becomes Nothing rather than DBNull.
                    Dim strCompanyEmail As String = If(drCompanies.IsDBNull(3), Nothing, drCompanies(3))

                    Dim intPriceListLevelID As Integer? = Nothing
                    ' A level is kept only when it is non-null, above zero and known to the
                    ' caller. Level 3 with no key 3 in dicLocalPriceLists gives Nothing, and so do
                    ' 0 and negative levels.
                    If (Not drCompanies.IsDBNull(2) AndAlso drCompanies(2) > 0 AndAlso dicLocalPriceLists.ContainsKey(drCompanies(2))) Then
                        intPriceListLevelID = CInt(drCompanies(2))
                    End If

                    ' Group, minimum delivery days and code map a database null to Nothing, and a
                    ' null status becomes 0.
                    Dim lcCompany = New LocalCompany(intCompanyID,
                                                     strCompanyName,
                                                     strCompanyEmail,
                                                     intPriceListLevelID,
                                                     pmePaymentMethod,
                                                     If(drCompanies.IsDBNull(5), Nothing, drCompanies(5)),
                                                     If(drCompanies.IsDBNull(6), Nothing, drCompanies(6)),
                                                     If(drCompanies.IsDBNull(7), Nothing, drCompanies(7)),
                                                     If(drCompanies.IsDBNull(8), CInt(0), CInt(drCompanies(8))))
                    ' Dictionary.Add throws if the query returns the same CompanyID twice.
                    dicCompaniesByID.Add(lcCompany.CompanyID, lcCompany)
                End While
            End Using
        End Using

        ' These dictionaries are keyed by Long; the Integer company IDs used to look them up below
        ' widen to Long.
        Dim dicAssignedProductIDsByCompanyID = LocalCompany.GetAssignedProductIDs(scSmsConnection)
        Dim dicAssignedProductCategoryIDsByCompanyID = LocalCompany.GetAssignedProductCategoryIDs(scSmsConnection)

        ' The company dictionary is passed in here, so this call must stay after the read loop
        ' above.
        Dim dicPriceExceptionsByCompanyID = LocalPriceException.Load(scSmsConnection, dicLocalProducts, dicCompaniesByID, decTaxRate)

        Dim dicLocalLinkingCompanyIDsBySourceCompanyID = GetLocalLinkedCompanyIDs(scSmsConnection)
        Dim dicCompanyGroupsByID = LocalCompanyGroup.Load(scSmsConnection)

        '' Link all products and exceptions
        For Each lcLocalCompany In dicCompaniesByID
            ' Direct assignments come first, already without duplicates, then products from the
            ' company's categories are appended only if not yet present, so order is direct
            ' products then category products.
            Dim lstAppliedProductIDs = New List(Of Integer)
            If (dicAssignedProductIDsByCompanyID.ContainsKey(lcLocalCompany.Key)) Then
                lstAppliedProductIDs.AddRange(dicAssignedProductIDsByCompanyID(lcLocalCompany.Key))
            End If
            '' Add assigned products by category
            If (dicAssignedProductCategoryIDsByCompanyID.ContainsKey(lcLocalCompany.Key)) Then
                ' A category with no entry in the caller's category-to-product map adds nothing.
                For Each productCategoryID In dicAssignedProductCategoryIDsByCompanyID(lcLocalCompany.Key)
                    If (dicProductIDsByProductCategoryID.ContainsKey(productCategoryID)) Then
                        For Each productID In dicProductIDsByProductCategoryID(productCategoryID)
                            If (Not lstAppliedProductIDs.Contains(productID)) Then lstAppliedProductIDs.Add(productID)
                        Next
                    End If
                Next
            End If
            ' IDs missing from dicLocalProducts are dropped. Direct {5, 7} plus category products
            ' {7, 9} gives IDs {5, 7, 9}; if 9 is not a loaded product, AssignedProducts gets the
            ' objects for 5 and 7.
            For Each intProductID In lstAppliedProductIDs
                If (dicLocalProducts.ContainsKey(intProductID)) Then
                    lcLocalCompany.Value.AssignedProducts.Add(dicLocalProducts(intProductID))
                End If
            Next

            ' Exceptions are appended as a whole list; a company with none keeps an empty list.
            If (dicPriceExceptionsByCompanyID.ContainsKey(lcLocalCompany.Key)) Then
                lcLocalCompany.Value.PriceExceptions.AddRange(dicPriceExceptionsByCompanyID(lcLocalCompany.Key))
            End If
        Next

        '' Link linked companies
        For Each kvpLocalCompany In dicCompaniesByID
            ' Links to companies not in this dictionary, such as inactive ones, are skipped; the
            ' added object is the same instance stored under that ID.
            If (dicLocalLinkingCompanyIDsBySourceCompanyID.ContainsKey(kvpLocalCompany.Key)) Then
                For Each intCompanyID In dicLocalLinkingCompanyIDsBySourceCompanyID(kvpLocalCompany.Key)
                    If (dicCompaniesByID.ContainsKey(intCompanyID)) Then
                        kvpLocalCompany.Value.LinkedCompanies.Add(dicCompaniesByID(intCompanyID))
                    End If
                Next
            End If
        Next

        ''Set companies with disabled groups to no group
        For Each lcLocalCompany In dicCompaniesByID
            ' A group ID of 0 always clears. A known group clears only when inactive, and a group
            ' ID with no row in dicCompanyGroupsByID is left as it is.
            If (lcLocalCompany.Value.CompanyGroupID IsNot Nothing AndAlso lcLocalCompany.Value.CompanyGroupID.Value = 0) Then
                lcLocalCompany.Value.CompanyGroupID = Nothing
            ElseIf (lcLocalCompany.Value.CompanyGroupID IsNot Nothing AndAlso dicCompanyGroupsByID.ContainsKey(lcLocalCompany.Value.CompanyGroupID.Value)) Then
                If (Not dicCompanyGroupsByID(lcLocalCompany.Value.CompanyGroupID.Value).GroupActive) Then
                    lcLocalCompany.Value.CompanyGroupID = Nothing
                End If
            End If
        Next

        ' Companies come back fully linked; nothing else fills their lists.
        Return dicCompaniesByID
    End Function

    ''' <summary>
    ''' Groups every company-product row's ProductID under its CompanyID, so a company with no rows
    ''' has no key at all.
    ''' </summary>
    Private Shared Function GetAssignedProductIDs(scSmsConnection As SqlConnection) As Dictionary(Of Long, List(Of Integer))
        Dim dicAssignedProductIDsByCompanyID As New Dictionary(Of Long, List(Of Integer))
        Dim lstAssignedProductIDs As List(Of Integer)
        For Each cpCompanyProduct In DbSmsCompanyProduct.LoadAllActive(scSmsConnection, Nothing)
            If (dicAssignedProductIDsByCompanyID.ContainsKey(cpCompanyProduct.CompanyID)) Then
                lstAssignedProductIDs = dicAssignedProductIDsByCompanyID(cpCompanyProduct.CompanyID)
            Else
                lstAssignedProductIDs = New List(Of Integer)
                dicAssignedProductIDsByCompanyID.Add(cpCompanyProduct.CompanyID, lstAssignedProductIDs)
            End If
            ' ProductID goes through CInt before both the duplicate check and the add, so a
            ' repeated pair is stored once.
            If (Not lstAssignedProductIDs.Contains(CInt(cpCompanyProduct.ProductID))) Then lstAssignedProductIDs.Add(CInt(cpCompanyProduct.ProductID))
        Next
        Return dicAssignedProductIDsByCompanyID
    End Function

    ''' <summary>
    ''' Company category rows carry a description, not an ID, so categories are joined by their
    ''' description text to find the product category GUID.
    ''' </summary>
    Private Shared Function GetAssignedProductCategoryIDs(scSmsConnection As SqlConnection) As Dictionary(Of Long, List(Of Guid))
        Dim dicProductCategoryByDescription As New Dictionary(Of String, DbSmsProductCategory)
        Dim lstCompanyCategoryIDs As List(Of Guid)
        Dim dicCompanyCategoryIDs As New Dictionary(Of Long, List(Of Guid))
        Dim procProductCategory As DbSmsProductCategory
        ' Only active categories with a description are indexed; if two share the same
        ' description, the one loaded later replaces the earlier. The match uses the dictionary's
        ' default string comparer.
        For Each procProductCategory In DbSmsProductCategory.LoadAll(scSmsConnection, Nothing)
            If (procProductCategory.ProductCategoryActive.GetValueOrDefault() AndAlso procProductCategory.ProductCategoryDescription IsNot Nothing) Then
                dicProductCategoryByDescription(procProductCategory.ProductCategoryDescription) = procProductCategory
            End If
        Next

        ' A company category is used only if it is active, has a company and a description, and
        ' that description matches an active product category.
        For Each cascCompanyCategories In DbSmsCompanyCategory.LoadAll(scSmsConnection, Nothing)
            If (cascCompanyCategories.CompanyCategoryActive.GetValueOrDefault()) Then
                If (cascCompanyCategories.CompanyID IsNot Nothing AndAlso
                    cascCompanyCategories.CategoryDescription IsNot Nothing AndAlso
                    dicProductCategoryByDescription.ContainsKey(cascCompanyCategories.CategoryDescription)) Then
                    procProductCategory = dicProductCategoryByDescription(cascCompanyCategories.CategoryDescription)

                    ' CompanyID is converted to Long so it matches the dictionary's key type.
                    If (dicCompanyCategoryIDs.ContainsKey(Convert.ToInt64(cascCompanyCategories.CompanyID.Value))) Then
                        lstCompanyCategoryIDs = dicCompanyCategoryIDs(Convert.ToInt64(cascCompanyCategories.CompanyID.Value))
                    Else
                        lstCompanyCategoryIDs = New List(Of Guid)
                        dicCompanyCategoryIDs.Add(Convert.ToInt64(cascCompanyCategories.CompanyID.Value), lstCompanyCategoryIDs)
                    End If

                    ' A company linked twice to the same description still gets that category GUID
                    ' once.
                    If (Not lstCompanyCategoryIDs.Contains(procProductCategory.ProductCategoryID)) Then
                        lstCompanyCategoryIDs.Add(procProductCategory.ProductCategoryID)
                    End If
                End If
            End If
        Next

        Return dicCompanyCategoryIDs
    End Function

    ''' <summary>
    ''' Builds a one-way map from each link's source company to its distinct destination companies;
    ''' reverse links appear only if stored as their own rows.
    ''' </summary>
    Private Shared Function GetLocalLinkedCompanyIDs(scSmsConnection As SqlConnection) As Dictionary(Of Integer, List(Of Integer))
        Dim dicLocalLinkedCompanyIDsBySourceCompanyID As New Dictionary(Of Integer, List(Of Integer))
        Dim lstLinkedCompanyIDs As List(Of Integer)
        For Each cpCompanyLink In DbSmsCompanyLink.LoadAll(scSmsConnection, Nothing)
            If (dicLocalLinkedCompanyIDsBySourceCompanyID.ContainsKey(cpCompanyLink.SourceCompanyID)) Then
                lstLinkedCompanyIDs = dicLocalLinkedCompanyIDsBySourceCompanyID(cpCompanyLink.SourceCompanyID)
            Else
                lstLinkedCompanyIDs = New List(Of Integer)
                dicLocalLinkedCompanyIDsBySourceCompanyID.Add(cpCompanyLink.SourceCompanyID, lstLinkedCompanyIDs)
            End If
            ' Duplicate source and destination pairs add the destination once.
            If (Not lstLinkedCompanyIDs.Contains(cpCompanyLink.DestCompanyID)) Then lstLinkedCompanyIDs.Add(cpCompanyLink.DestCompanyID)
        Next
        Return dicLocalLinkedCompanyIDsBySourceCompanyID
    End Function

    ''' <summary>
    ''' Same text as the DebuggerDisplay attribute, "CompanyID: Name".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0}: {1}", Me.CompanyID, Me.Name)
    End Function

    ''' <summary>
    ''' Asynchronously loads <see cref="LocalCompany"/> objects from the SMS database
    ''' </summary>
    ''' <param name="scSmsConnection">SMS SQL connection</param>
    ''' <returns><see cref="Dictionary"/>, where key = Company ID, value = cached <see cref="LocalCompany"/> object</returns>
    Public Shared Async Function LoadAsync(scSmsConnection As SqlConnection,
                                decTaxRate As Decimal,
                                dicLocalPriceLists As Dictionary(Of Integer, LocalPriceListLevel),
                                dicLocalProducts As Dictionary(Of Integer, LocalProduct),
                                dicProductIDsByProductCategoryID As Dictionary(Of Guid, List(Of Integer))) As Task(Of Dictionary(Of Integer, LocalCompany))
        ' Runs the same steps as Load with awaited database calls; any change to one should be
        ' matched in the other so both return the same graph.
        Dim dicCompaniesByID As New Dictionary(Of Integer, LocalCompany)
        Dim strQuery = "SELECT [CompanyID], [CompanyName], [CompanyPricingLevel], [CompanyEmailAddress], [CompanyCreditDays], [GroupID], [MinDeliveryDays], [CompanyCode], [CompanyStatus]
FROM [Company]
WHERE [CompanyInactive] = 0"
        Using scmCompanies As New SqlCommand(strQuery, scSmsConnection)
            ' The reader is disposed at the end of this block, before any helper query below
            ' starts.
            Using drCompanies = Await scmCompanies.ExecuteReaderAsync()
                While (Await drCompanies.ReadAsync())
                    Dim pmePaymentMethod = Valtatia.SMSWebOrders.API.PaymentMethodEnum.Pay_Sups
                    ' Same mapping as Load: null, empty or trimmed "0" gives Pay_Sups, text
                    ' containing COD in any case gives COD, anything else Pay_Days.
                    If (drCompanies.IsDBNull(4) OrElse CStr(drCompanies(4)).Length = 0 OrElse CStr(drCompanies(4)).Trim().Equals("0")) Then
                        pmePaymentMethod = Valtatia.SMSWebOrders.API.PaymentMethodEnum.Pay_Sups
                    ElseIf (CStr(drCompanies(4)).ToUpper().Contains("COD")) Then
                        pmePaymentMethod = Valtatia.SMSWebOrders.API.PaymentMethodEnum.COD
                    Else
                        pmePaymentMethod = Valtatia.SMSWebOrders.API.PaymentMethodEnum.Pay_Days
                    End If

                    Dim intCompanyID As Integer = drCompanies(0)
                    Dim strCompanyName As String = drCompanies(1)
                    Dim strCompanyEmail As String = If(drCompanies.IsDBNull(3), Nothing, drCompanies(3))

                    Dim intPriceListLevelID As Integer? = Nothing
                    ' As in Load, a level is kept only when positive and present in
                    ' dicLocalPriceLists.
                    If (Not drCompanies.IsDBNull(2) AndAlso drCompanies(2) > 0 AndAlso dicLocalPriceLists.ContainsKey(drCompanies(2))) Then
                        intPriceListLevelID = CInt(drCompanies(2))
                    End If

                    ' Status is converted after choosing between 0 and the column, giving the same
                    ' value Load produces.
                    Dim lcCompany = New LocalCompany(intCompanyID,
                                                     strCompanyName,
                                                     strCompanyEmail,
                                                     intPriceListLevelID,
                                                     pmePaymentMethod,
                                                     If(drCompanies.IsDBNull(5), Nothing, drCompanies(5)),
                                                     If(drCompanies.IsDBNull(6), Nothing, drCompanies(6)),
                                                     If(drCompanies.IsDBNull(7), Nothing, drCompanies(7)),
                                                     CInt(If(drCompanies.IsDBNull(8), 0, drCompanies(8))))
                    dicCompaniesByID.Add(lcCompany.CompanyID, lcCompany)
                End While
            End Using
        End Using

        ' Each helper query is awaited before the next begins, so these calls run one after
        ' another on the shared connection.
        Dim dicAssignedProductIDsByCompanyID = Await LocalCompany.GetAssignedProductIDsAsync(scSmsConnection)
        Dim dicAssignedProductCategoryIDsByCompanyID = Await LocalCompany.GetAssignedProductCategoryIDsAsync(scSmsConnection)

        ' The finished company dictionary is passed in, so this await must come after the read
        ' loop.
        Dim dicPriceExceptionsByCompanyID = Await LocalPriceException.LoadAsync(scSmsConnection, dicLocalProducts, dicCompaniesByID, decTaxRate)

        Dim dicLocalLinkingCompanyIDsBySourceCompanyID = Await GetLocalLinkedCompanyIDsAsync(scSmsConnection)
        Dim dicCompanyGroupsByID = Await LocalCompanyGroup.LoadAsync(scSmsConnection)

        '' Link all products and exceptions
        For Each lcLocalCompany In dicCompaniesByID
            ' Direct product IDs first, then category products not already listed; only IDs
            ' present in dicLocalProducts end up in AssignedProducts.
            Dim lstAppliedProductIDs = New List(Of Integer)
            If (dicAssignedProductIDsByCompanyID.ContainsKey(lcLocalCompany.Key)) Then
                lstAppliedProductIDs.AddRange(dicAssignedProductIDsByCompanyID(lcLocalCompany.Key))
            End If
            '' Add assigned products by category
            If (dicAssignedProductCategoryIDsByCompanyID.ContainsKey(lcLocalCompany.Key)) Then
                For Each productCategoryID In dicAssignedProductCategoryIDsByCompanyID(lcLocalCompany.Key)
                    If (dicProductIDsByProductCategoryID.ContainsKey(productCategoryID)) Then
                        For Each productID In dicProductIDsByProductCategoryID(productCategoryID)
                            If (Not lstAppliedProductIDs.Contains(productID)) Then lstAppliedProductIDs.Add(productID)
                        Next
                    End If
                Next
            End If
            For Each intProductID In lstAppliedProductIDs
                If (dicLocalProducts.ContainsKey(intProductID)) Then
                    lcLocalCompany.Value.AssignedProducts.Add(dicLocalProducts(intProductID))
                End If
            Next

            If (dicPriceExceptionsByCompanyID.ContainsKey(lcLocalCompany.Key)) Then
                lcLocalCompany.Value.PriceExceptions.AddRange(dicPriceExceptionsByCompanyID(lcLocalCompany.Key))
            End If
        Next

        '' Link linked companies
        For Each kvpLocalCompany In dicCompaniesByID
            ' Only destinations that are themselves loaded companies are linked, by shared
            ' instance.
            If (dicLocalLinkingCompanyIDsBySourceCompanyID.ContainsKey(kvpLocalCompany.Key)) Then
                For Each intCompanyID In dicLocalLinkingCompanyIDsBySourceCompanyID(kvpLocalCompany.Key)
                    If (dicCompaniesByID.ContainsKey(intCompanyID)) Then
                        kvpLocalCompany.Value.LinkedCompanies.Add(dicCompaniesByID(intCompanyID))
                    End If
                Next
            End If
        Next

        ''Set companies with disabled groups to no group
        For Each lcLocalCompany In dicCompaniesByID
            ' Group 0 clears, an inactive known group clears, and an unknown group ID stays.
            If (lcLocalCompany.Value.CompanyGroupID IsNot Nothing AndAlso lcLocalCompany.Value.CompanyGroupID.Value = 0) Then
                lcLocalCompany.Value.CompanyGroupID = Nothing
            ElseIf (lcLocalCompany.Value.CompanyGroupID IsNot Nothing AndAlso dicCompanyGroupsByID.ContainsKey(lcLocalCompany.Value.CompanyGroupID.Value)) Then
                If (Not dicCompanyGroupsByID(lcLocalCompany.Value.CompanyGroupID.Value).GroupActive) Then
                    lcLocalCompany.Value.CompanyGroupID = Nothing
                End If
            End If
        Next

        ' Same result shape as Load: key = CompanyID, value = the linked LocalCompany.
        Return dicCompaniesByID
    End Function

    ''' <summary>
    ''' Async form of GetAssignedProductIDs: distinct product IDs per company, keyed by Long.
    ''' </summary>
    Private Shared Async Function GetAssignedProductIDsAsync(scSmsConnection As SqlConnection) As Task(Of Dictionary(Of Long, List(Of Integer)))
        Dim dicAssignedProductIDsByCompanyID As New Dictionary(Of Long, List(Of Integer))
        Dim lstAssignedProductIDs As List(Of Integer)
        For Each cpCompanyProduct In Await DbSmsCompanyProduct.LoadAllActiveAsync(scSmsConnection, Nothing)
            If (dicAssignedProductIDsByCompanyID.ContainsKey(cpCompanyProduct.CompanyID)) Then
                lstAssignedProductIDs = dicAssignedProductIDsByCompanyID(cpCompanyProduct.CompanyID)
            Else
                lstAssignedProductIDs = New List(Of Integer)
                dicAssignedProductIDsByCompanyID.Add(cpCompanyProduct.CompanyID, lstAssignedProductIDs)
            End If
            If (Not lstAssignedProductIDs.Contains(CInt(cpCompanyProduct.ProductID))) Then lstAssignedProductIDs.Add(CInt(cpCompanyProduct.ProductID))
        Next
        Return dicAssignedProductIDsByCompanyID
    End Function

    ''' <summary>
    ''' Async form of GetAssignedProductCategoryIDs; categories are matched to company rows by
    ''' description text.
    ''' </summary>
    Private Shared Async Function GetAssignedProductCategoryIDsAsync(scSmsConnection As SqlConnection) As Task(Of Dictionary(Of Long, List(Of Guid)))
        Dim dicProductCategoryByDescription As New Dictionary(Of String, DbSmsProductCategory)
        Dim dicCompanyCategoryIDs As New Dictionary(Of Long, List(Of Guid))
        Dim lstCompanyCategoryIDs As List(Of Guid)
        Dim procProductCategory As DbSmsProductCategory
        ' Only active categories with a description are indexed, and a later duplicate description
        ' replaces an earlier one.
        For Each procProductCategory In Await DbSmsProductCategory.LoadAllAsync(scSmsConnection, Nothing)
            If (procProductCategory.ProductCategoryActive.GetValueOrDefault() AndAlso procProductCategory.ProductCategoryDescription IsNot Nothing) Then
                dicProductCategoryByDescription(procProductCategory.ProductCategoryDescription) = procProductCategory
            End If
        Next

        For Each cascCompanyCategories In Await DbSmsCompanyCategory.LoadAllAsync(scSmsConnection, Nothing)
            If (cascCompanyCategories.CompanyCategoryActive.GetValueOrDefault()) Then
                If (cascCompanyCategories.CompanyID IsNot Nothing AndAlso
                    cascCompanyCategories.CategoryDescription IsNot Nothing AndAlso
                    dicProductCategoryByDescription.ContainsKey(cascCompanyCategories.CategoryDescription)) Then
                    procProductCategory = dicProductCategoryByDescription(cascCompanyCategories.CategoryDescription)

                    ' CompanyID becomes Long to match the key type, and each category GUID is
                    ' stored once per company.
                    If (dicCompanyCategoryIDs.ContainsKey(Convert.ToInt64(cascCompanyCategories.CompanyID.Value))) Then
                        lstCompanyCategoryIDs = dicCompanyCategoryIDs(Convert.ToInt64(cascCompanyCategories.CompanyID.Value))
                    Else
                        lstCompanyCategoryIDs = New List(Of Guid)
                        dicCompanyCategoryIDs.Add(Convert.ToInt64(cascCompanyCategories.CompanyID.Value), lstCompanyCategoryIDs)
                    End If

                    If (Not lstCompanyCategoryIDs.Contains(procProductCategory.ProductCategoryID)) Then
                        lstCompanyCategoryIDs.Add(procProductCategory.ProductCategoryID)
                    End If
                End If
            End If
        Next

        Return dicCompanyCategoryIDs
    End Function

    ''' <summary>
    ''' Async form of GetLocalLinkedCompanyIDs: distinct destinations grouped by source company, one
    ''' direction only.
    ''' </summary>
    Private Shared Async Function GetLocalLinkedCompanyIDsAsync(scSmsConnection As SqlConnection) As Task(Of Dictionary(Of Integer, List(Of Integer)))
        Dim dicLocalLinkedCompanyIDsBySourceCompanyID As New Dictionary(Of Integer, List(Of Integer))
        Dim lstLinkedCompanyIDs As List(Of Integer)
        For Each cpCompanyLink In (Await DbSmsCompanyLink.LoadAllAsync(scSmsConnection, Nothing))
            If (dicLocalLinkedCompanyIDsBySourceCompanyID.ContainsKey(cpCompanyLink.SourceCompanyID)) Then
                lstLinkedCompanyIDs = dicLocalLinkedCompanyIDsBySourceCompanyID(cpCompanyLink.SourceCompanyID)
            Else
                lstLinkedCompanyIDs = New List(Of Integer)
                dicLocalLinkedCompanyIDsBySourceCompanyID.Add(cpCompanyLink.SourceCompanyID, lstLinkedCompanyIDs)
            End If
            ' A repeated source and destination pair is stored once.
            If (Not lstLinkedCompanyIDs.Contains(cpCompanyLink.DestCompanyID)) Then lstLinkedCompanyIDs.Add(cpCompanyLink.DestCompanyID)
        Next
        Return dicLocalLinkedCompanyIDsBySourceCompanyID
    End Function
End Class
