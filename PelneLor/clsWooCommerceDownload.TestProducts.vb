' Verifies that each WooCommerce product can be matched by its product code to an active row in
' both the IXRORIO and SMS product tables. The single method first loads both databases' product
' tables into in-memory lookups keyed by code. It then fetches the store's catalogue, plus the
' variations of variable products, through a WooDataCache built from the supplier. The supplier's
' WooProductPluSource decides where the code is read: the product's own code field, its metadata,
' or each variation's metadata with the parent's metadata as a fallback. Every failure becomes a
' WooProductResolveError that is both logged as a warning and returned.
Imports System.Data.SqlClient
Imports Valtatia.WooCommerce
Imports PelneLor.clsWooCommerceDownload.WooDataCache
Imports PelneLor.clsWooOrder
Imports PelneLor.clsWooProduct

Partial Public Class clsWooCommerceDownload
    Inherits clsTaskBase


    ''' <summary>
    ''' Checks every non-bundle WooCommerce product, and each variation of a variable product,
    ''' against the IXRORIO and SMS product tables by code. Returns the failures, or an empty list if
    ''' all resolve. Returns Nothing, not an empty list, when the SMS web order site is missing or
    ''' codes come from line item metadata, so callers must tell the two apart.
    ''' </summary>
    Public Async Function TestWooProducts(supplier As WooCommerceSupplier) _
            As Task(Of List(Of WooProductResolveError))
        Dim AbsentProductLines As New List(Of String)
        ' Holds the IDs of variable products, in catalogue order, so their variations can be
        ' fetched one parent at a time.
        Dim Variables As New List(Of Integer)
        ' Collects the failures for all products; a single product or variation can add up to two
        ' entries, one per database.
        Dim ErrorList As New List(Of WooProductResolveError)


        ' Lookups rather than dictionaries: a code missing from the table yields an empty sequence
        ' instead of throwing, and duplicate codes are kept, with only the first one ever examined
        ' below.
        Dim IxrorioProducts As ILookup(Of String, DbIxrorioProduct)
        Dim SmsProducts As ILookup(Of String, DbSmsProduct)
        Dim SmsWebOrderSite As DbSmsWebOrderSite

        ' Reset to Nothing at the top of each product, so a code from the previous product can't
        ' carry into the next one's checks.
        Dim NewWooProductCode As String

        ' The whole IXRORIO product table is loaded once, so each later check is an in-memory
        ' lookup rather than a query per product.
        Using IxrorioOnlineConnection As New SqlConnection(supplier.IXRORIOConnectionString)
            Await IxrorioOnlineConnection.OpenAsync()
            Dim products =
                Await DbIxrorioProduct.LoadAllAsync(IxrorioOnlineConnection)
            IxrorioProducts = products.ToLookup(Function(x) x.ProductCode)
            IxrorioOnlineConnection.Close()
        End Using

        Using SmsOnlineConnection As New SqlConnection(supplier.SMSConnectionString)
            Await SmsOnlineConnection.OpenAsync()
            ' The web order site is looked up by supplier name with type Woo; if it is absent, the
            ' test stops further down, after both tables have already been loaded.
            SmsWebOrderSite = Await DbSmsWebOrderSite.LoadByNameTypeAsync(supplier.Name, "Woo", SmsOnlineConnection)
            Dim products = Await DbSmsProduct.LoadAllAsync(SmsOnlineConnection)
            ' SMS products are keyed by ProductPLUCode while IXRORIO products are keyed by
            ' ProductCode, so the same Woo code is matched against a different column in each
            ' table.
            SmsProducts = products.ToLookup(Function(x) x.ProductPLUCode)
            SmsOnlineConnection.Close()
        End Using

        ' Checked only after both Using blocks have ended, so a missing site still costs two full
        ' table loads but leaves no connection open.
        If SmsWebOrderSite Is Nothing Then
            LogError(
                $"WooCommerce site name '{supplier.Name}' was not found in SMS database! Add it to the WebOrderSites table using IXRORIO Manager.")
            Return Nothing
        End If

        ' With codes held on order line items there is no product-level value to look up, so the
        ' test stops before anything is downloaded from WooCommerce.
        If supplier.WooProductPluSource = WooCommerceProductPluSource.LineItemMetadataField Then
            LogError("WooCommerce product code source is LineItemMetadataField; product resolvability cannot be tested")
            Return Nothing
        End If

        ' Products and variations below are both read through this one cache built from the
        ' supplier.
        Dim dataCache As New WooDataCache(supplier)

        LogDebug("Checking WooCommerce product resolvability...")

        LogDebug("Downloading all products...")
        Dim wooProducts = Await dataCache.GetProductsAsync()
        LogDebug($"Got {wooProducts.Count} products")


        LogDebug("Removing bundles...")
        ' Bundles are dropped before anything else, so they are neither listed as variable nor
        ' checked; the count logged next is the number of products actually tested.
        wooProducts.RemoveAll(Function(x) x.Type = "bundle")
        LogDebug($"{wooProducts.Count} valid products to test")

        'Create a list of the variable products for later use
        For Each product As WooCommerceProduct In wooProducts
            If product.Type = "variable" Then
                Variables.Add(product.ID)
            End If
        Next

        Dim variations As ILookup(Of Integer, WooCommerceProductVariation)
        If Variables.Count > 0 Then
            Dim allVariations As New List(Of WooCommerceProductVariation)
            For i As Integer = 0 To Variables.Count - 1
                ' Progress is logged every 50 parents: with 120 variable products, the messages
                ' read 1 of 120, 51 of 120 and 101 of 120.
                If i Mod 50 = 0 Then LogDebug($"Downloading product variations ({i + 1} of {Variables.Count})")
                ' One request per variable product, each awaited in turn; parents with no
                ' variations add nothing to the list.
                Dim v = Await dataCache.GetProductVariationsAsync(Variables(i))
                allVariations.AddRange(v)
            Next
            ' Grouping by ParentID lets the check loop fetch a parent's variations with
            ' variations(product.ID), which is empty rather than an error for a parent that has
            ' none.
            variations = allVariations.ToLookup(Function(x) x.ParentID)
            LogDebug($"Got {allVariations.Count} variations")
        Else
            ' Left as Nothing when there are no variable products; the only reader tests for that
            ' before indexing it.
            variations = Nothing
        End If

        LogDebug("Performing resolvability check...")
        For Each product In wooProducts
            NewWooProductCode = Nothing
            If product.Type <> "bundle" Then
                ' The PLU source picks where the code is read; LineItemMetadataField has already
                ' returned above, so only an unrecognised value reaches Case Else.
                Select Case supplier.WooProductPluSource
                    Case WooCommerceProductPluSource.RegularPLU
                        NewWooProductCode = product.Code
                        If String.IsNullOrEmpty(NewWooProductCode) Then
                            ErrorList.Add(New WooProductResolveError("PLU not set on WooCommerce product", Nothing,
                                                                      product))
                            ' Without a code nothing can be looked up, so the product gets one
                            ' error and the loop moves on to the next product.
                            Continue For
                        End If

                        ' The IXRORIO result is kept even when Nothing and passed into the SMS errors.
                        ' One product can therefore log both a IXRORIO and an SMS failure.
                        Dim ixrorioProduct As DbIxrorioProduct = IxrorioProducts(NewWooProductCode).FirstOrDefault()
                        ' An inactive IXRORIO product is reported but does not stop the SMS check
                        ' that follows.
                        If ixrorioProduct Is Nothing Then
                            ErrorList.Add(New WooProductResolveError("Product PLU not found in IXRORIO database",
                                                                      NewWooProductCode, product))
                        ElseIf Not ixrorioProduct.ProductActive Then
                            ErrorList.Add(New WooProductResolveError("Product in IXRORIO database is marked inactive",
                                                                      NewWooProductCode, product, , ixrorioProduct))
                        End If
                        Dim smsProduct As DbSmsProduct = SmsProducts(NewWooProductCode).FirstOrDefault()
                        If smsProduct Is Nothing Then
                            ErrorList.Add(New WooProductResolveError("Product PLU not found in SMS database",
                                                                      NewWooProductCode, product, , ixrorioProduct))
                        ElseIf smsProduct.ProductInactive Then
                            ErrorList.Add(New WooProductResolveError("Product in SMS database is marked inactive",
                                                                      NewWooProductCode, product, , ixrorioProduct,
                                                                      smsProduct))
                        End If

                    Case WooCommerceProductPluSource.ProductMetadataField
                        ' Reads the code from the product's metadata using the supplier's
                        ' configured field names; the checks that follow mirror the RegularPLU
                        ' branch.
                        NewWooProductCode = SearchMetaData(product, supplier.WooProductPluMetadataFields)
                        If String.IsNullOrEmpty(NewWooProductCode) Then
                            ErrorList.Add(New WooProductResolveError("PLU not set in WooCommerce product metadata",
                                                                      Nothing, product))
                            Continue For
                        End If

                        Dim ixrorioProduct As DbIxrorioProduct = IxrorioProducts(NewWooProductCode).FirstOrDefault()
                        If ixrorioProduct Is Nothing Then
                            ErrorList.Add(New WooProductResolveError("Product PLU not found in IXRORIO database",
                                                                      NewWooProductCode, product))
                        ElseIf Not ixrorioProduct.ProductActive Then
                            ErrorList.Add(New WooProductResolveError("Product in IXRORIO database is marked inactive",
                                                                      NewWooProductCode, product, , ixrorioProduct))
                        End If
                        Dim smsProduct As DbSmsProduct = SmsProducts(NewWooProductCode).FirstOrDefault()
                        If smsProduct Is Nothing Then
                            ErrorList.Add(New WooProductResolveError("Product PLU not found in SMS database",
                                                                      NewWooProductCode, product, , ixrorioProduct))
                        ElseIf smsProduct.ProductInactive Then
                            ErrorList.Add(New WooProductResolveError("Product in SMS database is marked inactive",
                                                                      NewWooProductCode, product, , ixrorioProduct, smsProduct))
                        End If

                    ' In this mode variable products are checked per variation, while other
                    ' products fall through to a product metadata check after the If block.
                    Case WooCommerceProductPluSource.VariationProductMetadataField
                        If product.Type = "variable" AndAlso variations IsNot Nothing Then
                            ' A variable product with no downloaded variations gets no entries at
                            ' all in this mode, since the loop body never runs.
                            For Each variation In variations(product.ID)
                                NewWooProductCode = SearchMetaData(variation,
                                                                   supplier.WooProductPluMetadataFields)
                                If String.IsNullOrEmpty(NewWooProductCode) AndAlso product IsNot Nothing Then
                                    NewWooProductCode = SearchMetaData(variation,
                                                                       supplier.WooProductPluMetadataFields)
                                    ' When the variation carries no code, the parent product's
                                    ' metadata is searched, so a code set once on the parent
                                    ' covers all of its variations.
                                    If String.IsNullOrEmpty(NewWooProductCode) Then _
                                        NewWooProductCode = SearchMetaData(product,
                                                                           supplier.WooProductPluMetadataFields)
                                    If String.IsNullOrEmpty(NewWooProductCode) Then
                                        ErrorList.Add(New WooProductResolveError(
                                                          "PLU not set in WooCommerce product nor variation metadata",
                                                          Nothing, product, variation))
                                        ' Continue For here continues the inner variation loop, so
                                        ' one variation lacking a code does not stop the rest of
                                        ' that parent's variations from being checked.
                                        Continue For
                                    End If
                                End If

                                ' Each error here also carries the variation, which the warning
                                ' output uses to print its ID.
                                Dim ixrorioProduct As DbIxrorioProduct = IxrorioProducts(NewWooProductCode).FirstOrDefault()
                                If ixrorioProduct Is Nothing Then
                                    ErrorList.Add(New WooProductResolveError("Product PLU not found in IXRORIO database",
                                                                              NewWooProductCode, product, variation))
                                ElseIf Not ixrorioProduct.ProductActive Then
                                    ErrorList.Add(New WooProductResolveError("Product in IXRORIO database is marked inactive",
                                                                              NewWooProductCode, product, variation,
                                                                              ixrorioProduct))
                                End If
                                Dim smsProduct As DbSmsProduct = SmsProducts(NewWooProductCode).FirstOrDefault()
                                If smsProduct Is Nothing Then
                                    ErrorList.Add(New WooProductResolveError("Product PLU not found in SMS database",
                                                                              NewWooProductCode, product, variation,
                                                                              ixrorioProduct))
                                ElseIf smsProduct.ProductInactive Then
                                    ErrorList.Add(New WooProductResolveError("Product in SMS database is marked inactive",
                                                                              NewWooProductCode, product, variation,
                                                                              ixrorioProduct, smsProduct))
                                End If
                            Next
                            ' Leaves the Select so the variable product is not also checked as a
                            ' plain product by the code below.
                            Exit Select
                        End If

                        ' Reached by non-variable products. The code must be present and is then
                        ' checked against the IXRORIO and SMS product tables.
                        NewWooProductCode = SearchMetaData(product, supplier.WooProductPluMetadataFields)
                        ' Unlike the other branches this uses Else rather than Continue For, with
                        ' the same effect of skipping the database checks.
                        If String.IsNullOrEmpty(NewWooProductCode) Then
                            ErrorList.Add(New WooProductResolveError("PLU not set in WooCommerce product metadata",
                                                                      Nothing, product))
                        Else
                            Dim ixrorioProduct As DbIxrorioProduct = IxrorioProducts(NewWooProductCode).FirstOrDefault()
                            If ixrorioProduct Is Nothing Then
                                ErrorList.Add(New WooProductResolveError("Product PLU not found in IXRORIO database",
                                                                          NewWooProductCode, product))
                            ElseIf Not ixrorioProduct.ProductActive Then
                                ErrorList.Add(New WooProductResolveError("Product in IXRORIO database is marked inactive",
                                                                          NewWooProductCode, product, , ixrorioProduct))
                            End If
                            Dim smsProduct As DbSmsProduct = SmsProducts(NewWooProductCode).FirstOrDefault()
                            If smsProduct Is Nothing Then
                                ErrorList.Add(New WooProductResolveError("Product PLU not found in SMS database",
                                                                          NewWooProductCode, product, , ixrorioProduct))
                            ElseIf smsProduct.ProductInactive Then
                                ErrorList.Add(New WooProductResolveError("Product in SMS database is marked inactive",
                                                                          NewWooProductCode, product, , ixrorioProduct, smsProduct))
                            End If
                        End If

                    Case Else
                        ' Throwing aborts the whole test, and any errors already collected are
                        ' discarded.
                        Throw New ApplicationException(
                            $"Invalid WooProductPluSource setting: {supplier.WooProductPluSource}")
                End Select
            End If
        Next

        If ErrorList.Count > 0 Then
            LogWarning($"{ErrorList.Count} products/variations failed to resolve:")
            For Each itm In ErrorList
                ' A variable product error without a variation arises from the RegularPLU and
                ' ProductMetadataField modes, which test variable products as a whole; the log
                ' then marks VariationID as NOT FOUND.
                If itm.WooProduct.Type = "variable" Then
                    If itm.WooVariation Is Nothing Then
                        ' Missing-code errors carry Nothing as the code, which the log shows as
                        ' <null>.
                        LogWarning(
                            $"    Resolve failure: ProductID={itm.WooProduct.ID}, PLU=""{If(itm.WooPLU, "<null>")}"", Name=""{itm.WooProduct.Name}"", Type={itm.WooProduct.Type}, VariationID=NOT FOUND!")
                    Else
                        LogWarning(
                            $"    Resolve failure: ProductID={itm.WooProduct.ID}, PLU=""{If(itm.WooPLU, "<null>")}"", Name=""{itm.WooProduct.Name}"", Type={itm.WooProduct.Type}, VariationID={itm.WooVariation.ID}")
                    End If
                Else
                    LogWarning(
                        $"    Resolve failure: ProductID={itm.WooProduct.ID}, PLU=""{If(itm.WooPLU, "<null>")}"", Name=""{itm.WooProduct.Name}"", Type={itm.WooProduct.Type}")
                End If
            Next
        Else
            LogInfo("All products resolved successfully")
        End If

        ' The same list that was logged is returned, so callers can act on each entry's product,
        ' variation and database rows.
        Return ErrorList
    End Function


End Class
