Imports System.Data.SqlClient
Imports System.Net.Mail
Imports Valtatia.EmailTemplate
Imports Valtatia.SMSOrders
Imports Valtatia.WooCommerce
Imports Valtatia.WooCommerce.ApiWrapper
Imports Markdig

Partial Public Class TaskWooCommerceDownload
    Inherits clsTaskBase

    Private Enum OrderLineItemTypeEnum
        Product
        Freight
        Deposit
    End Enum

    ''' <summary>
    ''' Compares every WooCommerce product, and each variation when the source is
    ''' VariationProductMetadataField, against active products in the IXRORIO and SMS databases.
    ''' Both databases are read in full before anything is downloaded from the shop.
    ''' </summary>
    Public Async Function TestWooProducts(supplier As WooCommerceSupplier) As Task(Of List(Of WooProductResolveError))
        ' Vars
        Dim pluCodes As New List(Of String)
        ' This holds the IDs of every product of type "variable"; their variations are fetched
        ' separately.
        Dim bundleIds As New List(Of Integer)
        Dim wooProductResolveErrors As New List(Of WooProductResolveError)
        Dim dbIxrorioProductsByPlu As ILookup(Of String, DbIxrorioProduct)
        Dim dbSmsProductsByPlu As ILookup(Of String, DbSmsProduct)
        Dim dbWebOrderSite As DbSmsWebOrderSite
        Dim dataCache As WooDataCache
        Dim wooProducts As List(Of WooCommerceProduct)
        Dim wooVariations As List(Of WooCommerceProductVariation)
        Dim wooVariationsByParentId As ILookup(Of Integer, WooCommerceProductVariation)

        ' === Create SQL connection to IXRORIO database === '
        Using dbConnIxrorio As New SqlConnection(supplier.IXRORIOConnectionString)
            ' Open connection
            Await dbConnIxrorio.OpenAsync()

            ' Get all products
            Dim ixrorioProducts As List(Of DbIxrorioProduct) = Await DbIxrorioProduct.LoadAllAsync(dbConnIxrorio, Nothing)
            ' When several rows share a product code, the lookup keeps them all, but the
            ' checks below use only the first. A code with no rows gives an empty sequence,
            ' not an exception.
            dbIxrorioProductsByPlu = ixrorioProducts.ToLookup(Function(x) x.ProductCode)

            ' Close connection
            dbConnIxrorio.Close()
        End Using

        ' === Create SQL connection to SMS database === '
        Using dbConnSms As New SqlConnection(supplier.SMSConnectionString)
            ' Open connection
            Await dbConnSms.OpenAsync()

            ' Get the current supplier to build the Dictionary
            dbWebOrderSite = Await DbSmsWebOrderSite.LoadByNameTypeAsync(supplier.Name, "Woo", dbConnSms, Nothing)

            ' Get all inventory products
            Dim smsProducts As List(Of DbSmsProduct) = Await DbSmsProduct.LoadAllAsync(dbConnSms, Nothing)
            ' SMS products are keyed on ProductPLUCode, so a match needs the same code string
            ' in both databases.
            dbSmsProductsByPlu = smsProducts.ToLookup(Function(x) x.ProductPLUCode)

            ' Close connection
            dbConnSms.Close()
        End Using

        ' Make sure the WebOrderSite was found in the SMS database, otherwise logging a message to the SMS database will fail
        If (dbWebOrderSite Is Nothing) Then
            LogError($"WooCommerce site name '{supplier.Name}' was not found in SMS database! Add it to the WebOrderSites table using IXRORIO Manager.")
            ' Nothing means the check was not run. An empty list means every product resolved,
            ' so callers must tell the two apart.
            Return Nothing
        End If

        ' Check the product code source, unsupported source settings will result in no PLU codes being found
        If (supplier.WooProductPluSource = WooCommerceProductPluSource.LineItemMetadataField) Then
            ' With this source the code is read from order line items, so there is nothing on
            ' the catalogue product to test.
            LogError("WooCommerce product code source is LineItemMetadataField; product resolvability cannot be tested")
            Return Nothing
        End If

        ' Build data cache
        dataCache = New WooDataCache(supplier)

        ' Download all woo products
        LogDebug("Checking WooCommerce product resolvability...")
        LogDebug("Downloading all products...")
        wooProducts = Await dataCache.GetProductsAsync
        LogDebug($"Got {wooProducts.Count} products")

        ' Remove all BUNDLE product types
        LogDebug("Removing bundles...")
        ' Bundles are removed before the variable products are collected, so they are never
        ' counted, downloaded or reported.
        wooProducts.RemoveAll(Function(x) x.Type = "bundle")
        LogDebug($"{wooProducts.Count} valid products to test")

        ' Find all variable products and collect their IDs
        For Each itemProduct In wooProducts
            If (itemProduct.Type = "variable") Then bundleIds.Add(itemProduct.ID)
        Next

        ' For each variable type root product, get its variations
        If (bundleIds.Count > 0) Then
            wooVariations = New List(Of WooCommerceProductVariation)

            ' This makes one download per variable product. Progress is logged every 50
            ' products, e.g. "1 of 120", "51 of 120", "101 of 120".
            For idxBundle As Integer = 0 To bundleIds.Count - 1
                ' Log progress
                If (idxBundle Mod 50 = 0) Then LogDebug($"Downloading product variations ({idxBundle + 1} of {bundleIds.Count})")

                ' Download and add to list
                wooVariations.AddRange(Await dataCache.GetProductVariationsAsync(bundleIds(idxBundle)))
            Next

            ' Indexing this lookup with a parent ID that has no variations returns an empty
            ' sequence. Under VariationProductMetadataField, such a variable product is not
            ' checked and adds no error.
            wooVariationsByParentId = wooVariations.ToLookup(Function(x) x.ParentID)
            LogDebug($"Got {wooVariations.Count} variations")
        Else
            ' A Nothing lookup is only possible when there are no variable products. The
            ' variation branch checks for it before indexing.
            wooVariationsByParentId = Nothing
        End If

        LogDebug("Performing resolvability check...")

        For Each wooProduct As WooCommerceProduct In wooProducts
            Dim productPlu As String = Nothing

            ' Skip bundles
            If (wooProduct.Type = "bundle") Then Continue For

            Select Case supplier.WooProductPluSource
                Case WooCommerceProductPluSource.RegularPLU
                    productPlu = wooProduct.Code

                    ' Check empty
                    If (String.IsNullOrEmpty(productPlu)) Then
                        ' A missing code is stored as Nothing and logged as "<null>". No
                        ' database lookup is attempted.
                        wooProductResolveErrors.Add(New WooProductResolveError("PLU not set on WooCommerce product", Nothing, wooProduct, Nothing, Nothing, Nothing))
                        Continue For
                    End If

                    ' Find IXRORIO product
                    Dim matchesIxrorioProduct As DbIxrorioProduct = dbIxrorioProductsByPlu(productPlu).FirstOrDefault
                    ' The IXRORIO and SMS checks run independently of each other. One product or
                    ' variation can therefore add two errors, one for each database.
                    Dim matchesSmsProduct As DbSmsProduct = dbSmsProductsByPlu(productPlu).FirstOrDefault

                    ' Check product active
                    If (matchesIxrorioProduct Is Nothing) Then
                        wooProductResolveErrors.Add(New WooProductResolveError("Product PLU not found in IXRORIO database", productPlu, wooProduct, Nothing, Nothing, Nothing))
                    ElseIf (Not matchesIxrorioProduct.ProductActive) Then
                        ' The flags have opposite sense: IXRORIO marks a usable product with
                        ' ProductActive, SMS marks an unusable one with ProductInactive.
                        wooProductResolveErrors.Add(New WooProductResolveError("Product in IXRORIO database is marked inactive", productPlu, wooProduct, Nothing, matchesIxrorioProduct, Nothing))
                    End If

                    ' Check SMS product
                    If (matchesSmsProduct Is Nothing) Then
                        wooProductResolveErrors.Add(New WooProductResolveError("Product PLU not found in SMS database", productPlu, wooProduct, Nothing, matchesIxrorioProduct, Nothing))
                    ElseIf (matchesSmsProduct.ProductInactive) Then
                        wooProductResolveErrors.Add(New WooProductResolveError("Product in SMS database is marked inactive", productPlu, wooProduct, Nothing, matchesIxrorioProduct, matchesSmsProduct))
                    End If

                ' These are the same checks as for RegularPLU, but the code is read from the
                ' configured metadata fields instead of the product's code.
                Case WooCommerceProductPluSource.ProductMetadataField
                    ' Search woo product metadata
                    productPlu = SearchMetaData(wooProduct, supplier.WooProductPluMetadataFields)

                    ' Check empty
                    If (String.IsNullOrEmpty(productPlu)) Then
                        wooProductResolveErrors.Add(New WooProductResolveError("PLU not set in WooCommerce product metadata", Nothing, wooProduct, Nothing, Nothing, Nothing))
                        Continue For
                    End If

                    ' Find IXRORIO product
                    Dim matchesIxrorioProduct As DbIxrorioProduct = dbIxrorioProductsByPlu(productPlu).FirstOrDefault
                    Dim matchesSmsProduct As DbSmsProduct = dbSmsProductsByPlu(productPlu).FirstOrDefault

                    ' Check product active
                    If (matchesIxrorioProduct Is Nothing) Then
                        wooProductResolveErrors.Add(New WooProductResolveError("Product PLU not found in IXRORIO database", productPlu, wooProduct, Nothing, Nothing, Nothing))
                    ElseIf (Not matchesIxrorioProduct.ProductActive) Then
                        wooProductResolveErrors.Add(New WooProductResolveError("Product in IXRORIO database is marked inactive", productPlu, wooProduct, Nothing, matchesIxrorioProduct, Nothing))
                    End If

                    ' Check SMS product
                    If (matchesSmsProduct Is Nothing) Then
                        wooProductResolveErrors.Add(New WooProductResolveError("Product PLU not found in SMS database", productPlu, wooProduct, Nothing, matchesIxrorioProduct, Nothing))
                    ElseIf (matchesSmsProduct.ProductInactive) Then
                        wooProductResolveErrors.Add(New WooProductResolveError("Product in SMS database is marked inactive", productPlu, wooProduct, Nothing, matchesIxrorioProduct, matchesSmsProduct))
                    End If

                Case WooCommerceProductPluSource.VariationProductMetadataField
                    ' If variable product then get variation
                    If (wooProduct.Type = "variable") AndAlso (wooVariationsByParentId IsNot Nothing) Then
                        ' Get variations
                        For Each itemWooVariation In wooVariationsByParentId(wooProduct.ID)
                            ' Search woo product metadata
                            productPlu = SearchMetaData(itemWooVariation, supplier.WooProductPluMetadataFields)

                            ' If variation metadata empty, then try again and then on parent product
                            If (String.IsNullOrEmpty(productPlu)) AndAlso (wooProduct IsNot Nothing) Then
                                ' Search woo product metadata
                                productPlu = SearchMetaData(itemWooVariation, supplier.WooProductPluMetadataFields)

                                ' Second variation metadata empty, then try on parent product
                                If (String.IsNullOrEmpty(productPlu)) Then
                                    ' When the variation has no code of its own, it falls back
                                    ' to the parent product's code. In that case the IXRORIO and
                                    ' SMS lookups below use the parent's code.
                                    productPlu = SearchMetaData(wooProduct, supplier.WooProductPluMetadataFields)
                                End If

                                ' Second check parent product
                                If (String.IsNullOrEmpty(productPlu)) Then
                                    ' Set parent error
                                    wooProductResolveErrors.Add(New WooProductResolveError("PLU not set in WooCommerce product nor variation metadata", Nothing, wooProduct, itemWooVariation, Nothing, Nothing))
                                    ' Inside the variation loop, Continue For moves on to the
                                    ' next variation of the same product, not to the next
                                    ' product. The remaining variations are still checked.
                                    Continue For
                                End If
                            End If

                            ' Find IXRORIO product
                            Dim matchesIxrorioProduct As DbIxrorioProduct = dbIxrorioProductsByPlu(productPlu).FirstOrDefault
                            Dim matchesSmsProduct As DbSmsProduct = dbSmsProductsByPlu(productPlu).FirstOrDefault

                            ' Check product active
                            If (matchesIxrorioProduct Is Nothing) Then
                                wooProductResolveErrors.Add(New WooProductResolveError("Product PLU not found in IXRORIO database", productPlu, wooProduct, itemWooVariation, Nothing, Nothing))
                            ElseIf (Not matchesIxrorioProduct.ProductActive) Then
                                wooProductResolveErrors.Add(New WooProductResolveError("Product in IXRORIO database is marked inactive", productPlu, wooProduct, itemWooVariation, matchesIxrorioProduct, Nothing))
                            End If

                            ' Check SMS product
                            If (matchesSmsProduct Is Nothing) Then
                                wooProductResolveErrors.Add(New WooProductResolveError("Product PLU not found in SMS database", productPlu, wooProduct, itemWooVariation, matchesIxrorioProduct, Nothing))
                            ElseIf (matchesSmsProduct.ProductInactive) Then
                                wooProductResolveErrors.Add(New WooProductResolveError("Product in SMS database is marked inactive", productPlu, wooProduct, itemWooVariation, matchesIxrorioProduct, matchesSmsProduct))
                            End If
                        Next
                    Else
                        ' Search woo product metadata
                        productPlu = SearchMetaData(wooProduct, supplier.WooProductPluMetadataFields)

                        ' Check empty
                        If (String.IsNullOrEmpty(productPlu)) Then
                            wooProductResolveErrors.Add(New WooProductResolveError("PLU not set in WooCommerce product metadata", Nothing, wooProduct, Nothing, Nothing, Nothing))
                            Continue For
                        End If

                        ' Find IXRORIO product
                        Dim matchesIxrorioProduct As DbIxrorioProduct = dbIxrorioProductsByPlu(productPlu).FirstOrDefault
                        Dim matchesSmsProduct As DbSmsProduct = dbSmsProductsByPlu(productPlu).FirstOrDefault

                        ' Check product active
                        If (matchesIxrorioProduct Is Nothing) Then
                            wooProductResolveErrors.Add(New WooProductResolveError("Product PLU not found in IXRORIO database", productPlu, wooProduct, Nothing, Nothing, Nothing))
                        ElseIf (Not matchesIxrorioProduct.ProductActive) Then
                            wooProductResolveErrors.Add(New WooProductResolveError("Product in IXRORIO database is marked inactive", productPlu, wooProduct, Nothing, matchesIxrorioProduct, Nothing))
                        End If

                        ' Check SMS product
                        If (matchesSmsProduct Is Nothing) Then
                            wooProductResolveErrors.Add(New WooProductResolveError("Product PLU not found in SMS database", productPlu, wooProduct, Nothing, matchesIxrorioProduct, Nothing))
                        ElseIf (matchesSmsProduct.ProductInactive) Then
                            wooProductResolveErrors.Add(New WooProductResolveError("Product in SMS database is marked inactive", productPlu, wooProduct, Nothing, matchesIxrorioProduct, matchesSmsProduct))
                        End If
                    End If

                ' LineItemMetadataField has already returned above. Any other new enum value
                ' throws here, after both databases and all products have been loaded.
                Case Else
                    ' Unrecognized enum
                    Throw New ApplicationException($"Invalid WooProductPluSource setting: {supplier.WooProductPluSource}")
            End Select

            ' Check for empty
            If (String.IsNullOrEmpty(productPlu)) Then
                Continue For
            End If
        Next

        ' Show results
        If (wooProductResolveErrors.Count > 0) Then
            ' The count is of errors, not products. Each variation and each failing database
            ' adds its own entry.
            LogWarning($"{wooProductResolveErrors.Count} products/variations failed to resolve:")
            For Each itemError In wooProductResolveErrors
                ' Variable products reach here without a variation under the RegularPLU and
                ' ProductMetadataField sources, because those check only the parent product.
                If (itemError.WooProduct.Type = "variable") Then
                    If (itemError.WooVariation Is Nothing) Then
                        LogWarning($"    Resolve failure: ProductID={itemError.WooProduct.ID}, PLU=""{If(itemError.WooPLU, "<null>")}"", Name=""{itemError.WooProduct.Name}"", Type={itemError.WooProduct.Type}, VariationID=NOT FOUND!")
                    Else
                        LogWarning($"    Resolve failure: ProductID={itemError.WooProduct.ID}, PLU=""{If(itemError.WooPLU, "<null>")}"", Name=""{itemError.WooProduct.Name}"", Type={itemError.WooProduct.Type}, VariationID={itemError.WooVariation.ID}")
                    End If
                Else
                    LogWarning($"    Resolve failure: ProductID={itemError.WooProduct.ID}, PLU=""{If(itemError.WooPLU, "<null>")}"", Name=""{itemError.WooProduct.Name}"", Type={itemError.WooProduct.Type}")
                End If
            Next
        Else
            LogInfo("All products resolved successfully")
        End If

        ' An empty list means every product was checked and resolved.
        Return wooProductResolveErrors
    End Function

End Class
