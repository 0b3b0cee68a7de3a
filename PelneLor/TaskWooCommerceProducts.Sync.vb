' Synchronises a WooCommerce store's products with local product data read from two SQL Server
' databases, for one supplier configuration. The method configures the API client, loads lookups,
' the site record and the filtered local products, converts them to LocalProduct, then downloads
' the store's products, variations, categories and attributes. When variant grouping is on,
' products sharing a WooGrouping value are gathered so one parent product carries them all. An
' initial delete pass runs first, then a create/update pass in sorted PLU order, then a final
' delete of active remote products with no local match. Each per-product failure is logged and the
' loop moves on.
Imports System.Data.SqlClient
Imports Valtatia.WooCommerce

Partial Public Class TaskWooCommerceProducts
    Inherits clsTaskBase

    Public Async Function DoTaskAsync(wcsSupplier As WooCommerceSupplier) As Task

        ' Get WooCommerce API for call methods with it.
        ' --------------------------------------------------
        Dim tastWooCommerceApi As New WooCommerceApi(wcsSupplier.SiteUrl, wcsSupplier.ApiKey, wcsSupplier.ApiSecret, wcsSupplier.ApiAccessMethod, TimeSpan.FromMilliseconds(wcsSupplier.ApiRateLimit))
        ' Filled by LoadRemoteProductInformationAsync and read again by UpdateProductAsync.
        Dim dicWPMedia As New Dictionary(Of Int32, WPImage)
        Dim dicProductCategories As New Dictionary(Of String, WooCommerceProductCategory)
        Dim xslTranslatorProductHTMLText As XmlTranslator = Nothing
        Dim listSiteProducts As New List(Of WooCommerceProduct)
        Dim dicProductsWebOrderSiteProducts As New Dictionary(Of Int32, DbSmsWebOrderSiteProduct)
        ' Sorted by PLU code, so the create/update pass always visits products in key order. That
        ' order decides which member of a variant group creates the parent product.
        Dim dicLocalProducts As New SortedDictionary(Of String, LocalProduct)
        Dim dicSiteIXRORIOProducts As New Dictionary(Of String, WooCommerceProduct)
        Dim dicSiteIXRORIOProductVariations As New Dictionary(Of String, WooCommerceProductVariation)
        Dim dicProductAttributes As WooCommerceProductAttributeDefinition
        'Variant products
        Dim dicIxrorioProductFathers As New Dictionary(Of String, List(Of LocalProduct))
        Dim dicIxrorioProductVariants As New Dictionary(Of String, List(Of LocalProduct))
        Dim listRemoveProds As New List(Of WooCommerceProduct)
        Dim intProductCreate As Int32
        Dim intProductUpdate As Int32
        Dim intProductDelete As Int32

        'Set Web service timeout to the value of the ApiTimeout property
        tastWooCommerceApi.Timeout = wcsSupplier.ApiTimeout

        'Set WP Media credentials
        tastWooCommerceApi.WpMediaUsername = wcsSupplier.ApiWpUser
        tastWooCommerceApi.WpMediaPassword = wcsSupplier.ApiWpPass

        'Set object download chunk sizes
        tastWooCommerceApi.OrderDownloadChunkSize = wcsSupplier.ApiChunkSizeOrders
        tastWooCommerceApi.ProductDownloadChunkSize = wcsSupplier.ApiChunkSizeProducts
        tastWooCommerceApi.CategoryDownloadChunkSize = wcsSupplier.ApiChunkSizeCategories
        tastWooCommerceApi.AttributeDownloadChunkSize = wcsSupplier.ApiChunkSizeAttributes

        'Quit immediately if no operations enabled
        If Not (wcsSupplier.EnableProductCreate OrElse wcsSupplier.EnableProductUpdate OrElse wcsSupplier.EnableProductDelete) Then GoTo CloseAndExit

        'Load and compile the Product HTML Body stylesheet
        If Not String.IsNullOrEmpty(wcsSupplier.ProductHtmlBodyXsltPath) Then
            xslTranslatorProductHTMLText = XmlTranslator.FromFile(wcsSupplier.ProductHtmlBodyXsltPath)
        End If

        ' Using disposes both connections even when an exception escapes, such as the missing-site
        ' exception below.
        Using sqlIxrorioConnection As New SqlConnection(wcsSupplier.IXRORIOConnectionString), _
            sqlSMSConnection As New SqlConnection(wcsSupplier.SMSConnectionString)

            sqlIxrorioConnection.Open()
            sqlSMSConnection.Open()

            LogDebug("Loading lookups")

            Dim lookups = Await ProductLookupData.LoadAsync(sqlSMSConnection, sqlIxrorioConnection, Nothing, Nothing)

            Dim siteInfo As DbSmsWebOrderSite = DbSmsWebOrderSite.LoadByNameType( _
                wcsSupplier.Name, "Woo", sqlSMSConnection, Nothing)

            If siteInfo Is Nothing Then
                ' Not caught here, so the whole task stops before any product is touched.
                Throw New ApplicationException(String.Format("WooCommerce site name '{0}' was not found in SMS database! Add it to the WebOrderSites table using IXRORIO Manager. Product upload aborted.", wcsSupplier.Name))
            End If

            LogDebug("Loading local product information")

            Dim products As List(Of ProductPair) = _
                Await ProductPair.LoadAsync(sqlSMSConnection, sqlIxrorioConnection)

            Dim lstWebOrderSiteProducts As List(Of DbSmsWebOrderSiteProduct) = DbSmsWebOrderSiteProduct.LoadAllByWebOrderSiteID(siteInfo.WebOrderSiteID, sqlSMSConnection, Nothing)

            products = FilterProducts(wcsSupplier, siteInfo, products, lstWebOrderSiteProducts)

            ' Convert products into WooCommerce product format.
            Dim lstIxrorioProducts As List(Of LocalProduct) = _
                LocalProduct.LoadForWooCommerce( _
                sqlSMSConnection, _
                products, _
                lookups, _
                wcsSupplier, _
                If(wcsSupplier.CompanyID < 0, New Int32?, wcsSupplier.CompanyID))

            ' Create site -> ixrorio comparison lists.
            Dim dicSiteIXRORIOAllProducts As List(Of String) = _
                (From lpProduct As LocalProduct In lstIxrorioProducts _
                Where Not String.IsNullOrEmpty(lpProduct.WebsiteCategory) _
                Select lpProduct.WebsiteCategory _
                ).Distinct().ToList()

            Dim lstWPMedia As List(Of DbSmsWooProductImage) = DbSmsWooProductImage.LoadAll(sqlSMSConnection, Nothing)
            ToDictionary(Of Integer, DbSmsWooProductImage)(lstWPMedia, "WooProductImageMediaID")
            ' Image records keyed by PLU code, passed to create, update and delete so each can
            ' find or record a product's media.
            Dim idicIxrorioWooImages As Dictionary(Of String, DbSmsWooProductImage) = ToDictionary(Of String, DbSmsWooProductImage)(lstWPMedia, "ProductPLUCode")

            For Each lpLocalProduct As LocalProduct In lstIxrorioProducts
                ' Add throws on a duplicate PLU code, and nothing catches that here, so duplicates
                ' abort the task.
                dicLocalProducts.Add(lpLocalProduct.ProductPLUCode, lpLocalProduct)
            Next lpLocalProduct


            For Each wsopWebOrderSiteProduct As DbSmsWebOrderSiteProduct In lstWebOrderSiteProducts

                ' Indexer assignment, so a later row with the same ProductID replaces an earlier
                ' one instead of throwing.
                dicProductsWebOrderSiteProducts(wsopWebOrderSiteProduct.ProductID) = wsopWebOrderSiteProduct
            Next

            LogDebug("Authenticating to web API")
            ' Authentication must come before any remote load or write. All local data is loaded
            ' first, so a database failure never reaches the API.
            tastWooCommerceApi.JWTAuthenticate()

            ' Only items 3 to 7 of the returned tuple are used here.
            Dim returnLRPI = Await LoadRemoteProductInformationAsync(tastWooCommerceApi, dicWPMedia, dicSiteIXRORIOAllProducts, wcsSupplier)
            dicProductCategories = returnLRPI.Item3
            dicSiteIXRORIOProductVariations = returnLRPI.Item4
            listSiteProducts = returnLRPI.Item5
            dicSiteIXRORIOProducts = returnLRPI.Item6
            dicProductAttributes = returnLRPI.Item7

            ''Group Products by fields ProductPLUCode (WooGrouping)
            If (wcsSupplier.ProductVariantGroupingEnable) Then
                LogDebug("Grouping products by Woo grouping field")
                For Each productGroup As IGrouping(Of String, LocalProduct) In (From p As LocalProduct In lstIxrorioProducts Where Not String.IsNullOrWhiteSpace(p.WooGrouping)).GroupBy(Function(e) e.WooGrouping)
                    If (Not dicIxrorioProductFathers.ContainsKey(productGroup.Key)) Then
                        ' Each dictionary gets its own ToList copy, so removing a group from
                        ' Fathers leaves Variants intact.
                        dicIxrorioProductFathers.Add(productGroup.Key, productGroup.ToList())
                        dicIxrorioProductVariants.Add(productGroup.Key, productGroup.ToList())
                    End If
                Next
            End If

            LogDebug("Performing initial product delete")
            Dim returnPPFD = Await ProcessProductsForDeleteAsync(wcsSupplier, dicSiteIXRORIOProducts, dicIxrorioProductFathers, tastWooCommerceApi, sqlSMSConnection, idicIxrorioWooImages)

            LogDebug("Initial product delete complete. Deleted {0}", returnPPFD.Item2)

            ' Reload product variations after products are deleted.
            If returnPPFD.Item1 AndAlso wcsSupplier.ProductVariantGroupingEnable Then
                Dim returnLRPIDeleted = Await LoadRemoteProductInformationAsync(tastWooCommerceApi, dicWPMedia, dicSiteIXRORIOAllProducts, wcsSupplier)
                dicProductCategories = returnLRPIDeleted.Item3
                dicSiteIXRORIOProductVariations = returnLRPIDeleted.Item4
                listSiteProducts = returnLRPIDeleted.Item5
                dicSiteIXRORIOProducts = returnLRPIDeleted.Item6
                dicProductAttributes = returnLRPIDeleted.Item7
            End If

            Dim lstExistingWooProducts As New List(Of LocalProduct)
            Dim intActionCount As Int32 = 0
            For Each kvpLocalProduct As KeyValuePair(Of String, LocalProduct) In dicLocalProducts

                ' Progress is reported before each product is handled, so the first call reports 0
                ' of the total.
                OnOperationProgress("Creating/updating products", intActionCount, dicLocalProducts.Count)

                ' Create when the PLU code is neither a store product nor a store variation. A
                ' grouped product also needs IsAddVariantToExistingProduct to be false; every
                ' other case goes to the update branch.
                If (Not dicSiteIXRORIOProducts.ContainsKey(kvpLocalProduct.Key)) AndAlso _
                    (Not dicSiteIXRORIOProductVariations.ContainsKey(kvpLocalProduct.Key)) AndAlso _
                    (String.IsNullOrWhiteSpace(kvpLocalProduct.Value?.WooGrouping) OrElse Not IsAddVariantToExistingProduct(kvpLocalProduct.Value, dicIxrorioProductVariants, dicSiteIXRORIOProducts)) Then
                    If (wcsSupplier.EnableProductCreate) Then
                        Try
                            ' Only the first group member met in sorted order still finds its key
                            ' in Fathers. It takes the whole group, and later members pass an
                            ' empty list.
                            If (Not String.IsNullOrWhiteSpace(kvpLocalProduct.Value.WooGrouping) AndAlso dicIxrorioProductFathers.ContainsKey(kvpLocalProduct.Value.WooGrouping)) Then
                                lstExistingWooProducts = dicIxrorioProductFathers(kvpLocalProduct.Value.WooGrouping)
                                dicIxrorioProductFathers.Remove(kvpLocalProduct.Value.WooGrouping)
                            End If

                            Await CreateProductAsync(wcsSupplier, tastWooCommerceApi, sqlSMSConnection, kvpLocalProduct.Value, idicIxrorioWooImages, dicProductCategories, dicProductsWebOrderSiteProducts, xslTranslatorProductHTMLText, lstExistingWooProducts, dicProductAttributes)
                            ' Counted only when CreateProductAsync returns without throwing.
                            intProductCreate = intProductCreate + 1
                        Catch ex As Exception
                            ' The error is logged and the loop continues with the next product.
                            Me.LogError(ex)
                        Finally
                            ' Clear empties the list object itself. The group list has already
                            ' left dicIxrorioProductFathers and the variants dictionary holds its own
                            ' copy.
                            lstExistingWooProducts.Clear()
                        End Try
                    End If
                Else
                    If (wcsSupplier.EnableProductUpdate) Then
                        Try
                            Dim lpWooProduct As WooCommerceProduct = Nothing

                            ' if product is part of variants
                            If Not String.IsNullOrWhiteSpace(kvpLocalProduct.Value.WooGrouping) Then

                                ' For grouped products the store product is found by the grouping
                                ' key, not the PLU code. If none exists, lpWooProduct stays
                                ' Nothing when passed on.
                                If (dicSiteIXRORIOProducts.ContainsKey(kvpLocalProduct.Value.WooGrouping)) Then
                                    lpWooProduct = dicSiteIXRORIOProducts(kvpLocalProduct.Value.WooGrouping)

                                    If (dicIxrorioProductFathers.ContainsKey(lpWooProduct.Code)) Then
                                        lstExistingWooProducts = dicIxrorioProductFathers(lpWooProduct.Code)
                                        dicIxrorioProductFathers.Remove(lpWooProduct.Code)
                                    End If
                                End If
                            Else
                                ' An ungrouped code that exists only as a store variation is
                                ' skipped. The Finally block still runs, but the intActionCount
                                ' increment below does not.
                                If (Not dicSiteIXRORIOProducts.ContainsKey(kvpLocalProduct.Key) AndAlso dicSiteIXRORIOProductVariations.ContainsKey(kvpLocalProduct.Key)) Then
                                    Continue For
                                End If
                                lpWooProduct = dicSiteIXRORIOProducts(kvpLocalProduct.Key)
                            End If

                            ' The update counter rises only when UpdateProductAsync returns True.
                            If (Await UpdateProductAsync(wcsSupplier, tastWooCommerceApi, sqlSMSConnection, kvpLocalProduct.Value, lpWooProduct, dicProductsWebOrderSiteProducts, idicIxrorioWooImages, dicWPMedia, dicProductCategories, xslTranslatorProductHTMLText, lstExistingWooProducts, dicProductAttributes)) Then
                                intProductUpdate = intProductUpdate + 1
                            End If
                        Catch ex As Exception
                            Me.LogError(ex)
                        Finally
                            ' Runs on success, failure and Continue For alike, so each iteration
                            ' starts with an emptied list.
                            lstExistingWooProducts.Clear()

                        End Try
                    End If
                End If

                intActionCount = intActionCount + 1
            Next kvpLocalProduct

            If wcsSupplier.EnableProductDelete Then
                For Each lpWooProduct As WooCommerceProduct In listSiteProducts
                    ' Removes active simple products whose code is not local, and active variable
                    ' products (weight variants aside) whose code is not a current grouping key.
                    If (lpWooProduct.Status = PRODUCT_STATUS_ACTIVE) AndAlso
                        (((Not dicLocalProducts.ContainsKey(lpWooProduct.Code)) AndAlso
                        (lpWooProduct.VariationIDs.Count.Equals(0))) OrElse
                        ((lpWooProduct.VariationIDs.Count > 0) AndAlso (Not dicLocalProducts.ContainsKey(lpWooProduct.Code)) AndAlso
                        (Not dicIxrorioProductVariants.ContainsKey(lpWooProduct.Code)))) Then
                        ' Candidates are collected first and deleted afterwards, so
                        ' listSiteProducts is not changed while it is being enumerated.
                        listRemoveProds.Add(lpWooProduct)
                    End If
                Next lpWooProduct

                If (listRemoveProds.Count > 0) Then
                    LogDebug($"Deleting {listRemoveProds.Count} product(s)")

                    ' The progress counter restarts so the delete phase reports its own 0-to-total
                    ' range.
                    intActionCount = 0

                    For Each lpWooProduct As WooCommerceProduct In listRemoveProds
                        OnOperationProgress("Deleting products", intActionCount, listRemoveProds.Count)

                        Try
                            ' Each product is deleted separately, so one failure does not stop the
                            ' rest.
                            Await DeleteProductAsync(tastWooCommerceApi, sqlSMSConnection, lpWooProduct, idicIxrorioWooImages)
                            intProductDelete = intProductDelete + 1

                        Catch ex As Exception
                            Me.LogError(ex)
                        End Try

                        intActionCount = intActionCount + 1
                    Next lpWooProduct

                End If
            End If

            ' The counts include only successful operations; failures appear only in the error
            ' log.
            LogInfo("Product sync complete. Created={0}, Updated={1}, Deleted={2}", intProductCreate, intProductUpdate, intProductDelete)
            ' Explicit closes happen only on the success path; otherwise the Using block's
            ' disposal closes the connections.
            sqlSMSConnection.Close()
            sqlIxrorioConnection.Close()

        End Using

' Jump target for the early exit when no create, update or delete operation is enabled.
CloseAndExit:
    End Function

End Class
